' Grade-capture helpers for a partial class: small checks that classify grade strings as passing,
' scale them by a weighting, and scan kardex or capture tables, plus wrappers that run SQL Server
' stored procedures or a text query and return a DataSet or DataTable. Each database wrapper
' builds its own SqlConnection from the connection string it is given, fills the result, closes
' the connection and disposes the adapter before returning, and returns Nothing on empty results
' or errors, reporting through a ByRef message where it has one. The scanning methods take tables
' that the query methods produced and read columns by name, so those tables must contain the named
' columns.
Imports System.Data.SqlClient

Partial Public Class Comunes

    ''' <summary>
    ''' Treats a grade as passing unless it is blank, NP, SD, or a number below 6. Text that CDbl
    ''' cannot parse, and a Nothing argument (Trim throws), land in the Catch and count as failing.
    ''' Example: "7.5" passes, "5.9" fails, and "np" fails because the comparison uses ToUpper.
    ''' </summary>
    Private Function Valida_Calificacion_Aprobatoria(ByVal calificacion As String) As Boolean
        Dim aprobo As Boolean = True

        Try
            ' Both tests reduce to "not blank after trimming"; a blank grade returns False
            ' directly instead of going through aprobo.
            If calificacion.Trim() <> "" AndAlso calificacion.Trim().Length > 0 Then
                If calificacion.Trim().ToUpper() <> "NP" AndAlso _
                calificacion.Trim().ToUpper() <> "SD" Then
                    ' Six is the threshold: exactly 6 passes and 5.99 fails. CDbl parses with the
                    ' current culture's decimal separator.
                    If CDbl(calificacion.Trim()) < 6 Then
                        aprobo = False
                    End If
                ElseIf calificacion.Trim().ToUpper() = "NP" OrElse _
                  calificacion.Trim().ToUpper() = "SD" Then
                    aprobo = False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            aprobo = False
        End Try

        Return aprobo
    End Function

    ''' <summary>
    ''' Scales a passing grade onto the weighting as calificacion × calificacion_ponderacion ÷
    ''' calificacion_mayor, formatted to two decimals with the current culture. Example: grade 8,
    ''' weighting 30 and maximum 10 give "24.00". Failing, NP, SD or blank grades come back
    ''' unchanged, so callers receive either a formatted number or the original text. The division
    ''' is on Doubles, so a zero maximum yields infinity instead of throwing.
    ''' </summary>
    Public Function Aplicar_Ponderacion(ByVal calificacion_mayor As String, ByVal calificacion As String, ByVal calificacion_ponderacion As String) As String
        If Valida_Calificacion_Aprobatoria(calificacion) Then
            Return String.Format("{0:n2}", CDbl(calificacion) * CDbl(calificacion_ponderacion) / CDbl(calificacion_mayor))
        End If

        Return calificacion
    End Function

    ''' <summary>
    ''' Scans a student's kardex rows and reports whether the subject was already passed
    ''' (estado_materia "A") in a cycle-period earlier than the one given. calificacionAnterior ends
    ''' up with the trimmed grade of the last row with clave_tipo_examen 1 seen before the loop
    ''' stops, so on an early True it reflects only rows up to the match, and it stays "" when no
    ''' such row was seen.
    ''' </summary>
    Public Function Verificar_Aprobada(ByVal DT_Kardex As DataTable,
                                       ByVal clave_ciclo_escolar As String,
                                       ByVal periodo As String,
                                       ByRef calificacionAnterior As String) As Boolean
        ' Reset first so the caller never sees a value from a previous call, even when the table
        ' is empty.
        calificacionAnterior = ""
        If Not DT_Kardex Is Nothing AndAlso DT_Kardex.Rows.Count > 0 Then
            For i As Int16 = 0 To DT_Kardex.Rows.Count - 1
                ' The type code is compared as a number, so "01" and "1" both match; a non-numeric
                ' value throws out of the method because there is no Try.
                If CDbl(CStr(DT_Kardex.Rows(i)("clave_tipo_examen"))) = 1 Then
                    calificacionAnterior = CStr(DT_Kardex.Rows(i)("calificacion")).Trim()
                End If
                If CStr(DT_Kardex.Rows(i)("estado_materia")).Trim() = "A" Then
                    ' Both sides are joined as "cycle-period" keys. An equal key means the subject
                    ' was passed in the very cycle being captured, which does not count; an
                    ' earlier key, compared as text character by character, makes the method
                    ' return True at once.
                    If CStr(DT_Kardex.Rows(i)("clave_ciclo_escolar")) & "-" & CStr(DT_Kardex.Rows(i)("periodo")) = _
                     clave_ciclo_escolar & "-" & periodo Then  'aqui no debo buscar
                    ElseIf DT_Kardex.Rows(i)("clave_ciclo_escolar") & "-" & DT_Kardex.Rows(i)("periodo") < _
                     clave_ciclo_escolar & "-" & periodo Then
                        Return True
                    End If
                End If
            Next
        End If
        ' Reached when the table is Nothing, empty, or holds no passing row from an earlier
        ' cycle-period.
        Return False
    End Function

#Region "Consulta_Capturas_BD"
    Public Function Consulta_Capturas_BD(ByVal ciclo As String,
                                         ByVal periodo As String,
                                         ByVal grupo As String,
                                         ByVal clave_materia As String,
                                         ByRef mensaje As String,
                                         ByVal ordinario As Int16,
                                         ByVal cadena As String) As DataSet
        Dim cnn As New SqlConnection(cadena)
        Dim cms As New SqlDataAdapter("Consulta_Capturas7", cnn)
        Dim datos As DataSet = Nothing

        cms.SelectCommand.CommandType = CommandType.StoredProcedure

        cms.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        cms.SelectCommand.Parameters("@ciclo").Value = ciclo
        cms.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        cms.SelectCommand.Parameters("@periodo").Value = periodo
        cms.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        cms.SelectCommand.Parameters("@clave_grupo").Value = grupo
        ' clave_materia arrives as a String but feeds an Int parameter, so conversion happens when
        ' the command executes; a non-numeric value fails there and is reported through the Catch.
        cms.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        cms.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        cms.SelectCommand.Parameters.Add("@examen_regu", SqlDbType.Int, 1)
        cms.SelectCommand.Parameters("@examen_regu").Value = 0
        cms.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Int, 1)
        cms.SelectCommand.Parameters("@ordinario").Value = ordinario
        ' 3000 seconds, longer than the 2000 used by the other wrappers in this file.
        cms.SelectCommand.CommandTimeout = 3000

        Try
            cnn.Open()
            datos = New DataSet

            ' The connection is already open, so Fill leaves it open; the explicit Close below is
            ' what releases it.
            cms.Fill(datos)

            cms.Dispose()
            cnn.Close()

            ' A successful Fill always leaves a DataSet, so only a procedure that returns no
            ' result set reaches the message branch.
            If Not datos Is Nothing AndAlso datos.Tables.Count > 0 Then
                Return datos
            Else
                mensaje = "NO fueron encontrados Datos"
            End If

        Catch ex As Exception
            mensaje = "Ocurrió un error al consultar los Datos"
        End Try


        ' Cleanup shared by the empty and error paths: the connection may still be open if Fill
        ' threw.
        If cnn.State = ConnectionState.Open Then
            cnn.Close()
        End If
        cms.Dispose()
        Return Nothing
    End Function
#End Region

#Region "ActualizaCalificacionesParcialesBloqueadas_BD"
    ''' <summary>
    ''' Same connection pattern as Consulta_Capturas_BD, running ActualizaCalificacionesBloqueadas
    ''' through the adapter's SelectCommand and returning whatever result sets it produces. There is
    ''' no message parameter: exceptions are swallowed, and both failure and a reply without tables
    ''' return Nothing, so callers cannot tell them apart.
    ''' </summary>
    Public Function ActualizaCalificacionesParcialesBloqueadas_BD(ByVal ciclo As String,
                                                                  ByVal periodo As String,
                                                                  ByVal grupo As String,
                                                                  ByVal clave_materia As String,
                                                                  ByVal ordinario As Boolean,
                                                                  ByVal cadena As String) As DataSet
        Dim cnn As New SqlConnection(cadena)
        Dim cms As New SqlDataAdapter("ActualizaCalificacionesBloqueadas", cnn)
        Dim datos As DataSet = Nothing

        cms.SelectCommand.CommandType = CommandType.StoredProcedure
        cms.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        cms.SelectCommand.Parameters("@ciclo").Value = ciclo
        cms.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        cms.SelectCommand.Parameters("@periodo").Value = periodo
        cms.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        cms.SelectCommand.Parameters("@clave_grupo").Value = grupo
        cms.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        ' CInt runs before the Try, so a non-numeric clave_materia throws to the caller instead of
        ' producing Nothing.
        cms.SelectCommand.Parameters("@clave_materia").Value = CInt(clave_materia)
        cms.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Bit)
        ' IIf yields an Object holding 1 or 0 for the Bit parameter.
        cms.SelectCommand.Parameters("@ordinario").Value = IIf(ordinario, 1, 0)

        Try
            cnn.Open()
            datos = New DataSet
            cms.Fill(datos)
            cms.Dispose()
            cnn.Close()

            If Not datos Is Nothing AndAlso datos.Tables.Count > 0 Then
                Return datos
            End If
        Catch ex As Exception
        End Try

        If cnn.State = ConnectionState.Open Then
            cnn.Close()
        End If
        cms.Dispose()
        Return Nothing
    End Function
#End Region

#Region "ActualizaCalificacionesOrdinarioBloqueadas_BD"
    Public Function ActualizaCalificacionesOrdinarioBloqueadas_BD(ByVal ciclo As String,
                                                                  ByVal periodo As String,
                                                                  ByVal grupo As String,
                                                                  ByVal clave_materia As String,
                                                                  ByVal ordinario As Boolean,
                                                                  ByVal rpe As String,
                                                                  ByVal cadena As String) As DataSet
        Dim cnn As New SqlConnection(cadena)
        Dim cms As New SqlDataAdapter("ActualizaCalificacionesOrdinarioBloqueadas", cnn)
        Dim datos As DataSet = Nothing

        cms.SelectCommand.CommandType = CommandType.StoredProcedure
        cms.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        cms.SelectCommand.Parameters("@ciclo").Value = ciclo
        cms.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        cms.SelectCommand.Parameters("@periodo").Value = periodo
        cms.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        cms.SelectCommand.Parameters("@clave_grupo").Value = grupo
        cms.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        cms.SelectCommand.Parameters("@clave_materia").Value = CInt(clave_materia)
        cms.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
        ' Like clave_materia, rpe is converted with CInt before the Try, so a blank or non-numeric
        ' value throws to the caller.
        cms.SelectCommand.Parameters("@rpe_profesor").Value = CInt(rpe)
        cms.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Bit)
        cms.SelectCommand.Parameters("@ordinario").Value = IIf(ordinario, 1, 0)

        Try
            cnn.Open()
            datos = New DataSet
            cms.Fill(datos)
            cms.Dispose()
            cnn.Close()

            If Not datos Is Nothing AndAlso datos.Tables.Count > 0 Then
                Return datos
            End If
        Catch ex As Exception
        End Try

        If cnn.State = ConnectionState.Open Then
            cnn.Close()
        End If
        cms.Dispose()
        Return Nothing
    End Function
#End Region

#Region "Consulta_MateriasxPlaneEstudioxCarreraxPlan_TE"
    Public Function Consulta_MateriasxPlaneEstudioxCarreraxPlan_TE(ByVal carrera As String,
                                                                 ByVal plan As Int16,
                                                                 ByVal cadena As String,
                                                                 ByRef [error] As String) As DataTable
        Dim cnn As New SqlConnection(cadena)
        Dim query As String = "" & _
        "Select * from MateriasxPlanEstudio " & _
        " where clave_carrera = @carrera " & _
          "and clave_plan_estudios = " & plan
        Dim cms As New SqlDataAdapter(query, cnn)
        Dim datos As DataTable = Nothing

        cms.SelectCommand.CommandType = CommandType.Text
        ' No size is given, so SqlClient takes the length from the assigned value.
        cms.SelectCommand.Parameters.Add("@carrera", SqlDbType.VarChar)
        cms.SelectCommand.Parameters("@carrera").Value = If(carrera, "")
        cms.SelectCommand.CommandTimeout = 2000
        Try
            cnn.Open()
            datos = New DataTable
            cms.Fill(datos)
            cms.Dispose()
            cnn.Close()

            If Not datos Is Nothing AndAlso datos.Rows.Count > 0 Then
                Return datos
            End If
        Catch ex As Exception
            [error] = "Ocurrió un error"
        End Try
        If cnn.State = ConnectionState.Open Then
            cnn.Close()
        End If
        cms.Dispose()
        Return Nothing
    End Function
#End Region

#Region "Regresa_HayParciales"
    ''' <summary>
    ''' Checks, student by student, whether partial grades are captured: table 0 lists students by
    ''' clave_unica and table 1 holds grade rows. For each student it counts rows with
    ''' numero_parcial above 0 and the partial exam type, and returns INCOMPLETOS as soon as a count
    ''' differs from parcialesxmateria. Example with parcialesxmateria 3: counts 3, 3, 2 return
    ''' INCOMPLETOS at the third student, while 3, 3, 3 return COMPLETOS.
    ''' </summary>
    Public Function Regresa_HayParciales(ByVal DS_Datos As DataSet, ByVal parcialesxmateria As Int16) As HAY_PARCIALES
        Dim num_parciales As Int16 = 0
        Dim existen_parciales As Int16 = 0
        For i As Int16 = 0 To DS_Datos.Tables(0).Rows.Count - 1
            For j As Int16 = 0 To DS_Datos.Tables(1).Rows.Count - 1
                ' Nested scan whose cost is rows of table 0 times rows of table 1; the cells are
                ' compared late-bound as Objects.
                If DS_Datos.Tables(0).Rows(i)("clave_unica") = DS_Datos.Tables(1).Rows(j)("clave_unica") Then
                    If DS_Datos.Tables(1).Rows(j)("numero_parcial") > 0 AndAlso _
                     DS_Datos.Tables(1).Rows(j)("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL Then 'AQUI ES PARCIAL
                        num_parciales = num_parciales + 1
                        existen_parciales = 1
                    End If
                End If
            Next
            ' existen_parciales is set once and never cleared, so NO_HAY can come only from the
            ' first student. After a partial row has been found, a later student with none has
            ' count 0 and yields INCOMPLETOS unless parcialesxmateria is 0.
            If existen_parciales = 0 Then
                Return HAY_PARCIALES.NO_HAY
            Else
                If num_parciales <> parcialesxmateria Then
                    Return HAY_PARCIALES.INCOMPLETOS
                End If
                ' Reset so the next student's count starts at zero.
                num_parciales = 0
            End If
        Next
        ' Only reachable with existen_parciales 0 when table 0 has no rows, because the first
        ' student otherwise returns NO_HAY or sets the flag.
        If existen_parciales = 0 Then
            Return HAY_PARCIALES.NO_HAY
        End If
        Return HAY_PARCIALES.COMPLETOS
    End Function
#End Region

#Region "Regresa_NivelServicioSocial"
    ''' <summary>
    ''' Takes nivel from the first row only and returns True; a Nothing or empty table sets -1 and
    ''' returns False, so callers can test either the result or the sentinel. CShort throws on
    ''' DBNull or a value outside Int16.
    ''' </summary>
    Public Function Regresa_NivelServicioSocial(ByVal DT_NivelServicio As DataTable, ByRef nivel_servicio_social As Int16) As Boolean
        If Not DT_NivelServicio Is Nothing AndAlso DT_NivelServicio.Rows.Count > 0 Then
            nivel_servicio_social = CShort(DT_NivelServicio.Rows(0)("nivel"))
            Return True
        Else
            nivel_servicio_social = -1
        End If
        Return False
    End Function
#End Region

#Region "Regresa_Ponderaciones"
    ''' <summary>
    ''' Returns True when both of the first two tables have rows and the first cell of table 0 is
    ''' non-zero; the While returns on entry because tam is at least 0 whenever it is reached. A
    ''' DataSet with fewer than two tables makes the Tables indexer throw, since there is no Try.
    ''' </summary>
    Public Function Hay_Ponderaciones(ByVal DS_Ponderaciones As DataSet) As Boolean
        If Not DS_Ponderaciones.Tables(0) Is Nothing AndAlso Not DS_Ponderaciones.Tables(1) Is Nothing AndAlso _
           DS_Ponderaciones.Tables(0).Rows.Count > 0 AndAlso DS_Ponderaciones.Tables(1).Rows.Count > 0 AndAlso _
           DS_Ponderaciones.Tables(0).Rows(0)(0) <> 0 Then

            Dim tam As Int16 = DS_Ponderaciones.Tables(0).Rows.Count - 1
            Dim i As Int16 = 0
            While i <= tam
                Return True
            End While
        End If
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Copies dates from one row into the two ByRef strings. The acta date comes from fecha_acta
    ''' for kardex rows and from fecha_aplicacion_examen otherwise; the entrega date comes from
    ''' fecha_entrega_calificaciones except for CALIF_NO_PUB, where it is set to "". A missing
    ''' column or a DBNull value makes CStr or the row indexer throw, and each Catch turns that into
    ''' "", so callers get "" rather than an exception.
    ''' </summary>
    Private Sub Regresa_Fecha_CDate(ByVal row As DataRow, _
                                    ByRef fecha_return_acta As String, _
                                    ByRef fecha_return_entrega As String, _
                                    ByVal esta_kardex As Boolean, _
                                    ByVal indice_tabla As TABLAS) ' 0:Kardex Acta 1:CalificacionNO publicada Entrega 2:Parcial publicada
        Try
            If esta_kardex Then
                fecha_return_acta = CStr(row("fecha_acta"))
            Else
                fecha_return_acta = CStr(row("fecha_aplicacion_examen"))
            End If
            If fecha_return_acta Is Nothing OrElse fecha_return_acta Is DBNull.Value OrElse fecha_return_acta = "" Then
                fecha_return_acta = ""
            End If
        Catch
            fecha_return_acta = ""
        End Try
        If indice_tabla <> TABLAS.CALIF_NO_PUB Then
            Try
                fecha_return_entrega = CStr(row("fecha_entrega_calificaciones"))
                If fecha_return_entrega Is Nothing OrElse fecha_return_entrega Is DBNull.Value OrElse fecha_return_entrega = "" Then
                    fecha_return_entrega = ""
                End If
            Catch
                fecha_return_entrega = ""
            End Try
        Else
            fecha_return_entrega = ""
        End If
    End Sub

    ''' <summary>
    ''' Finds the acta and entrega dates for one exam, choosing the source by indice_tabla. KARDEX
    ''' delegates to Regresa_Lista_Materias_Revalidadas2 and then checks [error]; CALIF_NO_PUB and
    ''' PARCIAL_PUB scan DT_Fecha for the first row matching the exam number and hand it to
    ''' Regresa_Fecha_CDate. If no row matches, the ByRef dates keep what the caller passed in, and
    ''' any exception is swallowed with outputs left as set so far.
    ''' </summary>
    Public Sub Regresa_FechaxIndice_tabla(ByVal indice_tabla As TABLAS,
                                          ByVal DT_Fecha As DataTable,
                                          ByVal clave_materia As String,
                                          ByVal obj_tipo_examen As Int16,
                                          ByVal ordinario As Boolean,
                                          ByVal publicada As Boolean,
                                          ByRef fecha_return_acta As String,
                                          ByRef fecha_return_entrega As String,
                                          ByVal mes As Int16,
                                          ByVal claveGrupo As String,
                                          ByVal cadena As String,
                                          ByVal cicloEscolar As String,
                                          ByVal periodo As String,
                                          ByVal plan As Int16,
                                          ByVal carrera As String,
                                          ByVal rpeProfesor As String,
                                          ByRef acta As String,
                                          ByRef [error] As String,
                                          ByRef cerrarWin As Boolean, ByRef salirrWin As Int16)
        ' Rows store ordinario as a number, so the flag becomes 1 or 0 for comparison.
        Dim b_ordinario As Int16 = IIf(ordinario, 1, 0)

        Try
            If indice_tabla = TABLAS.KARDEX Then 'Kardex
                ' For a published kardex lookup, type 9 is looked up as 1 and type 11 as 2;
                ' obj_tipo_examen is ByVal, so the change stays inside this call.
                If publicada AndAlso obj_tipo_examen = 9 Then
                    obj_tipo_examen = 1
                ElseIf publicada AndAlso obj_tipo_examen = 11 Then
                    obj_tipo_examen = 2
                End If
                ' The next-to-last argument is True only for types 3 or 4 in an ordinario capture,
                ' and it is evaluated after the remapping above.
                Regresa_Lista_Materias_Revalidadas2(clave_materia, claveGrupo, cadena, [error], cicloEscolar,
                                                   periodo, plan, carrera, rpeProfesor, obj_tipo_examen,
                                                   fecha_return_acta, fecha_return_entrega, acta, _
                                                   IIf((obj_tipo_examen = 3 OrElse _
                                                       obj_tipo_examen = 4) AndAlso ordinario, True, False), mes)
                ' A non-empty [error] after the lookup asks the caller to close the window,
                ' through salirrWin 1 and cerrarWin True.
                If [error] <> "" Then
                    salirrWin = 1
                    cerrarWin = True
                    Return
                End If
            ElseIf indice_tabla = TABLAS.CALIF_NO_PUB Then
                For i As Int16 = 0 To DT_Fecha.Rows.Count - 1
                    ' In ordinario mode a row matches by exam number and its ordinario flag,
                    ' whatever the subject; otherwise it must also be the same subject and a
                    ' non-ordinario row.
                    If ordinario Then
                        If CShort(DT_Fecha.Rows(i)("numero_parcial")) = obj_tipo_examen AndAlso
                        CShort(DT_Fecha.Rows(i)("ordinario")) = b_ordinario Then
                            Regresa_Fecha_CDate(DT_Fecha.Rows(i), fecha_return_acta, fecha_return_entrega, False, indice_tabla)
                            Exit For
                        End If
                    Else
                        If DT_Fecha.Rows(i)("numero_parcial") = obj_tipo_examen AndAlso _
                        DT_Fecha.Rows(i)("clave_materia").ToString() = clave_materia AndAlso _
                        DT_Fecha.Rows(i)("ordinario") = 0 Then
                            Regresa_Fecha_CDate(DT_Fecha.Rows(i), fecha_return_acta, fecha_return_entrega, False, indice_tabla)
                            Exit For
                        End If
                    End If
                Next
            ElseIf indice_tabla = TABLAS.PARCIAL_PUB Then
                For i As Int16 = 0 To DT_Fecha.Rows.Count - 1
                    ' Ordinario mode accepts any exam type except 8 with the matching number; the
                    ' other mode requires the partial exam type and the same subject.
                    If ordinario Then
                        If CShort(DT_Fecha.Rows(i)("numero_parcial")) = obj_tipo_examen AndAlso _
                         CShort(DT_Fecha.Rows(i)("clave_tipo_examen")) <> 8 Then
                            Regresa_Fecha_CDate(DT_Fecha.Rows(i), fecha_return_acta, fecha_return_entrega, False, indice_tabla)
                            Exit For
                        End If
                    Else '' para este caso no debo preguntar las oportunidades
                        If CShort(DT_Fecha.Rows(i)("numero_parcial")) = obj_tipo_examen AndAlso _
                          CShort(DT_Fecha.Rows(i)("clave_tipo_examen")) = TEXAMENPARCIAL.PARCIAL AndAlso _
                          DT_Fecha.Rows(i)("clave_materia").ToString() = clave_materia Then
                            Regresa_Fecha_CDate(DT_Fecha.Rows(i), fecha_return_acta, fecha_return_entrega, False, indice_tabla)
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a student's career, plan and generation in DT_Datos by clave_unica. The loop does
    ''' not stop at a match, so with duplicate rows the last one wins. With no match carrera is
    ''' "000" and plan 1900, while generacion keeps the caller's value because it is never given a
    ''' default.
    ''' </summary>
    Public Sub Regresa_Carrera_Plan_Generacion(ByVal DT_Datos As DataTable, ByVal clave_unica As String, ByRef carrera As String, ByRef plan As Short, ByRef generacion As Short)
        carrera = "000"
        plan = 1900
        If Not DT_Datos Is Nothing AndAlso DT_Datos.Rows.Count > 0 Then
            For i As Int16 = 0 To DT_Datos.Rows.Count - 1
                If DT_Datos.Rows(i)("clave_unica") = clave_unica Then
                    carrera = CStr(DT_Datos.Rows(i)("cve_carrera"))
                    plan = CShort(DT_Datos.Rows(i)("cve_plan_estudios"))
                    generacion = CShort(DT_Datos.Rows(i)("generacion"))
                End If
            Next
        End If
    End Sub

#Region "Consulta_No_Recibo_BD"
    ''' <summary>
    ''' Runs the Consulta_No_Recibo procedure for one subject, month, exam type and teacher and
    ''' returns the first result set as a DataTable. Unlike the DataSet wrappers, an empty table
    ''' counts as no data: mensaje gets the not-found text and Nothing is returned. Errors set the
    ''' error text and also return Nothing.
    ''' </summary>
    Public Function Consulta_No_Recibo_BD(ByVal ciclo As String,
                                         ByVal periodo As String,
                                         ByVal clave_materia As String,
                                         ByRef mensaje As String,
                                         ByVal mes As Int16,
                                         ByVal tipo_examen As Int16,
                                         ByVal rpe_profesor As Integer,
                                         ByVal cadena As String) As DataTable
        Dim cnn As New SqlConnection(cadena)
        Dim cms As New SqlDataAdapter("Consulta_No_Recibo", cnn)
        Dim datos As DataTable = Nothing

        cms.SelectCommand.CommandType = CommandType.StoredProcedure
        cms.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        cms.SelectCommand.Parameters("@ciclo").Value = ciclo
        cms.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        cms.SelectCommand.Parameters("@periodo").Value = periodo
        cms.SelectCommand.Parameters.Add("@materia", SqlDbType.Int, 5)
        cms.SelectCommand.Parameters("@materia").Value = clave_materia
        cms.SelectCommand.Parameters.Add("@mes", SqlDbType.Int, 2)
        cms.SelectCommand.Parameters("@mes").Value = mes
        cms.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 2)
        cms.SelectCommand.Parameters("@tipo_examen").Value = tipo_examen
        cms.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
        cms.SelectCommand.Parameters("@rpe_profesor").Value = rpe_profesor
        cms.SelectCommand.CommandTimeout = 2000

        Try
            cnn.Open()
            datos = New DataTable
            cms.Fill(datos)
            cms.Dispose()
            cnn.Close()

            If Not datos Is Nothing AndAlso datos.Rows.Count > 0 Then
                Return datos
            Else
                mensaje = "NO fueron encontrados Datos"
            End If

        Catch ex As Exception
            mensaje = "Ocurrió un error al consultar los Datos"
        End Try


        If cnn.State = ConnectionState.Open Then
            cnn.Close()
        End If
        cms.Dispose()
        Return Nothing
    End Function
#End Region

#Region "Consulta_Capturas_BD_Regularizacion_Pasantia"
    ''' <summary>
    ''' Only REGULAR and PASANTIA choose a procedure. Any other type leaves cms as Nothing, and
    ''' setting CommandType then throws outside the Try.
    ''' </summary>
    Public Function Consulta_Capturas_Regu_Pasantia_BD(ByVal ciclo As String,
                                         ByVal periodo As String,
                                         ByVal grupo As String,
                                         ByVal clave_materia As String,
                                         ByVal mes As Int16,
                                         ByVal cadena As String,
                                         ByVal obj_tipo_examen As TIPOSEXAMEN_MEDICINA,
                                         ByRef mensaje As String) As DataSet
        Dim cnn As New SqlConnection(cadena)
        Dim cms As SqlDataAdapter = Nothing
        ' The exam type only picks the procedure; both receive the same five parameters, including
        ' @mes.
        If obj_tipo_examen = TIPOSEXAMEN_MEDICINA.REGULAR Then
            cms = New SqlDataAdapter("Consulta_Capturas_Regu", cnn)
        ElseIf obj_tipo_examen = TIPOSEXAMEN_MEDICINA.PASANTIA Then
            cms = New SqlDataAdapter("Consulta_Capturas_Pasantia", cnn)
        End If
        Dim datos As DataSet = Nothing

        cms.SelectCommand.CommandType = CommandType.StoredProcedure
        cms.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        cms.SelectCommand.Parameters("@ciclo").Value = ciclo
        cms.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        cms.SelectCommand.Parameters("@periodo").Value = periodo
        cms.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        cms.SelectCommand.Parameters("@clave_grupo").Value = grupo
        cms.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        cms.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        cms.SelectCommand.Parameters.Add("@mes", SqlDbType.Int, 2)
        cms.SelectCommand.Parameters("@mes").Value = mes
        cms.SelectCommand.CommandTimeout = 2000

        Try
            cnn.Open()
            datos = New DataSet

            cms.Fill(datos)

            cms.Dispose()
            cnn.Close()

            If Not datos Is Nothing AndAlso datos.Tables.Count > 0 Then
                Return datos
            Else
                mensaje = "NO fueron encontrados Datos"
            End If

        Catch ex As Exception
            mensaje = "Ocurrió un error al consultar los datos"
        End Try


        If cnn.State = ConnectionState.Open Then
            cnn.Close()
        End If
        cms.Dispose()
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Replaces the modality with 16 when the subject key appears in lista_rev_tmp, and otherwise
    ''' returns id_tipo_modalidad unchanged. The comparison is late-bound, so a list entry stored as
    ''' the string "123", as InsertaLista stores entries, matches the Int32 123 by numeric
    ''' conversion.
    ''' </summary>
    Public Function Valida_Tipo_Modalidad(ByVal clave_materia_tmp As Int32,
                                          ByVal id_tipo_modalidad As Int16,
                                          ByVal lista_rev_tmp As ArrayList) As Int16
        If Not lista_rev_tmp Is Nothing AndAlso lista_rev_tmp.Count > 0 Then
            For i As Int16 = 0 To lista_rev_tmp.Count - 1
                If lista_rev_tmp(i) = clave_materia_tmp Then 'Modalidad - Revalidada
                    Return 16
                End If
            Next
        End If
        Return id_tipo_modalidad
    End Function

    ''' <summary>
    ''' Adds clave_materia only if an equal string is not already present, so the list holds no
    ''' duplicates; the empty-list branch adds without scanning. Callers must pass an existing
    ''' ArrayList, because a Nothing list makes Add throw.
    ''' </summary>
    Public Sub InsertaLista(ByRef lista_revalidadas As ArrayList, ByVal clave_materia As String)
        If Not lista_revalidadas Is Nothing AndAlso lista_revalidadas.Count > 0 Then
            Dim esta As Boolean = False
            For i As Int16 = 0 To lista_revalidadas.Count - 1
                ' CStr on each entry makes this a text comparison, so "0123" and "123" are kept as
                ' different entries.
                If clave_materia = CStr(lista_revalidadas(i)) Then
                    esta = True
                    Exit For
                End If
            Next
            If esta = False Then
                lista_revalidadas.Add(clave_materia)
            End If
        Else
            lista_revalidadas.Add(clave_materia)
        End If
    End Sub

    ''' <summary>
    ''' The rules depend on the faculty. Derecho or Huasteca with TITULO passes only when RA is
    ''' "ET". Faculties other than Derecho and Medicina go to CalificacionesTitulo. The rest check
    ''' SD, then NP, then the number. A blank grade returns False.
    ''' </summary>
    Public Function Valida_Calificacion_Ordinario_para_Titulo(ByVal calificacion As String,
                                              ByVal contador_calif As Int16,
                                              ByVal num_examenes As Int16,
                                              ByVal contador_lit As Int16,
                                              ByVal calificaciones As Double,
                                              ByVal modalidad_sd As Int16,
                                              ByVal facultad As String,
                                              ByVal RA As String,
                                              ByVal tipo_examen As TIPOSEXAMEN_MEDICINA,
                                              ByVal clavePlanEstudios As Int16,
                                              ByVal claveCarrera As String) As Boolean
        Try
            If calificacion.Trim() <> "" AndAlso calificacion.Trim().Length > 0 Then
                ' In this branch the grade text itself is never parsed; any RA other than "ET"
                ' falls out of the If chain to the final False.
                If (tipo_examen = TIPOSEXAMEN_MEDICINA.TITULO AndAlso facultad = DERECHO) OrElse _
                   (tipo_examen = TIPOSEXAMEN_MEDICINA.TITULO AndAlso facultad = HUASTECA) Then
                    If RA = "ET" Then
                        Return True
                    End If
                ElseIf facultad <> DERECHO AndAlso facultad <> MEDICINA Then
                    ' Every faculty outside Derecho and Medicina is decided here whatever the exam
                    ' type, so the SD, NP and numeric branches below apply only to non-titulo
                    ' Derecho exams and to Medicina.
                    Return CalificacionesTitulo(calificacion, facultad)
                ElseIf calificacion.Trim().ToUpper() = "SD" Then
                    If facultad <> MEDICINA Then
                        ' For Derecho, SD counts only once contador_calif equals num_examenes, and
                        ' then Valida_Tipo_Examen_Derecho2 must return TIT; any other result falls
                        ' to the final False.
                        If contador_calif = num_examenes Then
                            If Valida_Tipo_Examen_Derecho2(contador_lit, calificaciones, clavePlanEstudios) = TIPO_EXAM.TIT Then
                                Return True
                            End If
                        Else
                            Return False
                        End If
                    Else
                        ' For Medicina, modalidad_sd RM rejects and ET requires the TIT result. Any
                        ' other value falls through to the final False.
                        If modalidad_sd = TIPO_SD.RM Then
                            Return False
                        ElseIf modalidad_sd = TIPO_SD.ET Then
                            If Valida_Tipo_Examen_Derecho2(contador_lit, calificaciones, clavePlanEstudios) = TIPO_EXAM.TIT Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                ElseIf calificacion.Trim().ToUpper() = "NP" Then
                    Return False
                ElseIf CDbl(calificacion.Trim()) >= 5 Then
                    Return False
                Else
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try
        ' Reached from the Catch, from a blank grade, or from any branch that did not return a
        ' value itself.
        Return False
    End Function
End Class
