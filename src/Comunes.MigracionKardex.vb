' Supports moving students' subject results into the kardex: it builds duplicate-free lists of
' revalidated subjects, checks subjects against a study-plan table, and reads kardex rows, exam
' publication state and weightings through stored procedures. It also computes weighted partial
' grades, absence totals and attendance. Most data methods open their own connection from a
' connection string, fill a DataTable or DataSet with a 2000-second timeout, swallow exceptions
' and return Nothing, sometimes reporting through a ByRef message. Regresa_Datos_Necesarios_Kardex
' runs three steps in a fixed order: opportunity, then absences, then attendance, because
' attendance is derived from the absence total.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Windows.Forms


Partial Public Class Comunes

#Region "Metodos y Funciones Miscelaneos"

#Region "Listas Mismo Plan"

#Region "Funciones Privadas"
    ''' <summary>
    ''' Appends to lista, which may already hold items, every distinct campoT1 value from
    ''' DS.Tables(0). If lista then holds anything, it also appends each campoT2 value from
    ''' DS.Tables(1) that is neither already in lista nor listed in DS.Tables(2); these extras also
    ''' go into lista_rev_tmp. Example: Tables(0) rows A, B, A give [A, B]. Tables(1) rows B, C, D,
    ''' with D in Tables(2), then add only C to both lists. DS must hold at least two tables, and a
    ''' third once the second phase reaches EsMateriaOpcion.
    ''' </summary>
    Private Function Regresa_Lista_Mismo_Plan(ByVal lista As ArrayList, ByVal DS As DataSet, ByVal campoT1 As String, ByVal campoT2 As String, ByVal clave_materia As String, ByRef lista_rev_tmp As ArrayList) As ArrayList

        'Materias fueron revalidas para el MISMO PLAN
        If DS.Tables(0).Rows.Count > 0 Then
            For i As Int16 = 0 To DS.Tables(0).Rows.Count - 1
                ' The first row is added without a lookup. Every later row is compared as a string
                ' against everything collected so far, so repeated keys are kept once.
                If i = 0 Then
                    lista.Add(DS.Tables(0).Rows(i).Item(campoT1))
                Else
                    Dim encontrada As Boolean = False
                    For j As Int16 = 0 To lista.Count - 1
                        If CStr(lista(j)) = CStr(DS.Tables(0).Rows(i).Item(campoT1)) Then
                            encontrada = True
                            Exit For
                        End If
                    Next
                    If Not encontrada Then
                        lista.Add(DS.Tables(0).Rows(i).Item(campoT1))
                    End If
                End If
            Next
        End If

        ' The other-plan table is consulted only when the same-plan pass produced at least one
        ' key. With an empty lista, Tables(1) is ignored entirely.
        If Not lista Is Nothing AndAlso lista.Count > 0 Then
            'Materias fueron revalidas para OTRO PLAN
            If Not DS.Tables(1) Is Nothing AndAlso DS.Tables(1).Rows.Count > 0 Then
                Dim cve_materia_mp As String = ""
                For i As Int16 = 0 To DS.Tables(1).Rows.Count - 1
                    ' The cell is assigned to a String, so it is converted implicitly before being
                    ' compared with the collected keys.
                    cve_materia_mp = DS.Tables(1).Rows(i).Item(campoT2)
                    For j As Int16 = 0 To lista.Count - 1
                        If CStr(lista(j)) = cve_materia_mp Then
                            ' Jumps to the label at the end of the outer loop body, which acts as
                            ' a continue: keys already present are neither re-added nor checked as
                            ' optional subjects.
                            GoTo siguienteI
                        End If
                    Next

                    'Preguntar si la materia inscrita es una materia opcional y fue seleccionada 
                    If Not EsMateriaOpcion(cve_materia_mp, DS.Tables(2)) Then
                        lista.Add(cve_materia_mp)
                        lista_rev_tmp.Add(cve_materia_mp)
                    End If
siguienteI:
                Next
            End If
        End If

        Return lista
    End Function
    ''' <summary>
    ''' Scans column 0 of DT for the key and stops at the first match. It returns False when the
    ''' table is Nothing or has no rows, so in that case no key is treated as optional.
    ''' </summary>
    Private Function EsMateriaOpcion(ByVal clave_materia As String, ByVal DT As DataTable) As Boolean
        If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
            For i As Int16 = 0 To DT.Rows.Count - 1
                If DT.Rows(i).Item(0) = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Merges lista_revalidadas into lista_revalidadas_total and returns the same total list,
    ''' changed in place. When the total already has items, each new item is checked against the
    ''' whole total, including items added earlier in this call. Example: total [A] with [B, A, B]
    ''' becomes [A, B]. When the total is empty, every item is copied without checks, so [B, B]
    ''' stays [B, B].
    ''' </summary>
    Public Function Inserta_ListaRevalidadasFinal(ByVal lista_revalidadas_total As ArrayList, ByVal lista_revalidadas As ArrayList) As ArrayList

        ' The flag is declared outside the loop, so it must be reset after each match; the Else
        ' branch below does that.
        Dim encontrada As Boolean = False
        If Not lista_revalidadas_total Is Nothing AndAlso lista_revalidadas_total.Count > 0 Then
            If Not lista_revalidadas Is Nothing AndAlso lista_revalidadas.Count > 0 Then
                For i As Int16 = 0 To lista_revalidadas.Count - 1
                    For j As Int16 = 0 To lista_revalidadas_total.Count - 1
                        ' Items are compared with a late-bound equality, so the comparison follows
                        ' the runtime types of the stored values.
                        If lista_revalidadas_total.Item(j) = lista_revalidadas.Item(i) Then
                            encontrada = True
                            Exit For
                        End If
                    Next
                    If Not encontrada Then
                        lista_revalidadas_total.Add(lista_revalidadas.Item(i))
                    Else
                        ' Clears the match flag so the next item starts its search as not found.
                        encontrada = False
                    End If
                Next
            End If
        Else
            If Not lista_revalidadas Is Nothing AndAlso lista_revalidadas.Count > 0 Then
                For i As Int16 = 0 To lista_revalidadas.Count - 1
                    lista_revalidadas_total.Add(lista_revalidadas.Item(i))
                Next
            End If
        End If

        Return lista_revalidadas_total
    End Function
    ''' <summary>
    ''' Reads every row of MateriasxPlanEstudio; the carrera and plan arguments do not filter the
    ''' query. It returns the table only when it has rows. It returns Nothing both when the table is
    ''' empty and when any exception occurs, with no message, so callers must test for Nothing.
    ''' </summary>
    Public Function Consulta_MateriasxPlaneEstudio_TE(ByVal carrera As String, ByVal plan As Int16, ByVal cadena As String) As DataTable
        Dim conn_ As New SqlConnection(cadena)

        Dim sql As String = "Select * from MateriasxPlanEstudio "

        Dim da As New SqlDataAdapter(sql, conn_)
        Dim dt As DataTable = Nothing
        da.SelectCommand.CommandType = CommandType.Text
        ' The timeout is in seconds, so a slow read is allowed roughly half an hour before
        ' failing.
        da.SelectCommand.CommandTimeout = 2000

        Try
            conn_.Open()
            dt = New DataTable()
            da.Fill(dt)
            da.Dispose()
            conn_.Close()

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If

        Catch ex As Exception

        End Try

        ' Reached only after an exception or an empty result. It closes the connection if Open
        ' succeeded and Close did not run.
        If conn_.State = ConnectionState.Open Then
            conn_.Close()
        End If
        da.Dispose()

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the key unchanged when the plan table contains it for the row's cve_carrera and
    ''' cve_plan_estudios columns, and an empty string otherwise.
    ''' </summary>
    Public Function RegresaMateriaPlanEstudios(ByVal clave_materia_revalida As String, ByVal obj_dt_inscripciones As DataRow, ByVal DT_plan_estudios As DataTable) As String

        If Esta_Materia_PlanEstudios(DT_plan_estudios, clave_materia_revalida, obj_dt_inscripciones("cve_carrera"), obj_dt_inscripciones("cve_plan_estudios")) Then
            Return clave_materia_revalida
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Linear search for a row that matches the subject, career and plan. DT_plan_estudios must not
    ''' be Nothing, since it is used without a check. The subject is trimmed on both sides, but the
    ''' career is trimmed only on the table side. The plan column is trimmed text compared by late
    ''' binding with the Int16 argument.
    ''' </summary>
    Public Function Esta_Materia_PlanEstudios(ByVal DT_plan_estudios As DataTable, ByVal clave_materia_insertar As String, ByVal clave_carrera As String, ByVal clave_plan_estudios As Int16) As Boolean

        For k As Int16 = 0 To DT_plan_estudios.Rows.Count - 1
            If CStr(DT_plan_estudios.Rows(k).Item("clave_materia")).Trim = clave_materia_insertar.Trim AndAlso CStr(DT_plan_estudios.Rows(k).Item("clave_carrera")).Trim = clave_carrera AndAlso CStr(DT_plan_estudios.Rows(k).Item("clave_plan_estudios")).Trim = clave_plan_estudios Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

#Region "Consulta Numero de Oportunidad y Tipo de Examen para Migrar a KArdex"

#Region "Funciones Privadas"
    ''' <summary>
    ''' Builds a CCalcularNoOportunidad from the student, subject, cycle, career and plan values,
    ''' then calls Calcula_Oportunidad_Nueva with oportunidad_insertar and esta_kardex as arguments.
    ''' The value returned is whatever esta_kardex holds after that call. insertar_kardex is not
    ''' passed on, and tipo_examen_insertar only receives the reset.
    ''' </summary>
    Private Function Cacular_Numero_Oportunidad_Nueva(ByVal clave_unica As String, ByVal clave_materia As String, ByVal ciclo As String, ByVal periodo As String, ByVal cadena_conexion As String, ByVal clave_tipo_examen As Int16, ByVal carrera As String, ByVal plan As Int16, ByRef oportunidad_insertar As Int16, ByRef tipo_examen_insertar As Int16, ByVal insertar_kardex As Boolean, ByVal parcialesxmateria As Int16, ByVal generacion As Int16) As Int16
        Dim mensaje_calculo As String = ""
        Dim esta_kardex As Int16 = Nothing
        ' Assigning Nothing to an Int16 stores 0, so both outputs start at 0 before the
        ' calculation runs.
        oportunidad_insertar = Nothing : tipo_examen_insertar = Nothing
        Dim obj_cno As New Calcular_No_Oportunidad.CCalcularNoOportunidad(clave_unica, _
                                                                          clave_materia, _
                                                                          ciclo, _
                                                                          periodo, _
                                                                          cadena_conexion, _
                                                                          clave_tipo_examen, _
                                                                          carrera, _
                                                                          plan, _
                                                                          parcialesxmateria)
        obj_cno.Calcula_Oportunidad_Nueva(mensaje_calculo, oportunidad_insertar, esta_kardex, "", generacion)
        obj_cno = Nothing

        Return esta_kardex

    End Function

#End Region

    ''' <summary>
    ''' Runs RegresaMateriaKardex_x_ClaveUnica3 for one student, subject, career, plan and
    ''' generation. A first cell of -1 is read as an error signal from the procedure. An empty
    ''' result returns Nothing and leaves [error] untouched, so callers can tell "no rows" (error
    ''' unchanged) from a failure (error set).
    ''' </summary>
    Public Function RegresaMateriaKardex_x_ClaveUnica_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal cadena As String, ByRef [error] As String) As DataTable
        Dim conn_ As New SqlConnection(cadena)

        Dim da As New SqlDataAdapter("RegresaMateriaKardex_x_ClaveUnica3", conn_)
        Dim dt As DataTable = Nothing
        da.SelectCommand.CommandType = CommandType.StoredProcedure

        da.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        ' clave_unica arrives as a string but the parameter is SqlDbType.Int. A non-numeric value
        ' fails during Fill, and that failure ends in the Catch below.
        da.SelectCommand.Parameters("@clave_unica").Value = clave_unica

        da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia").Value = clave_materia


        da.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@carrera").Value = carrera

        da.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@plan").Value = plan

        da.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@generacion").Value = generacion

        da.SelectCommand.CommandTimeout = 2000

        Try
            conn_.Open()
            dt = New DataTable()
            da.Fill(dt)
            da.Dispose()
            conn_.Close()

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' Checks only the first column of the first row. A genuine first value of -1 would
                ' be treated the same as the procedure's error signal.
                If dt.Rows(0).Item(0) = -1 Then
                    [error] = "Ocurrió un error. favor de volver a intentar el hacer la consulta"
                    Return Nothing
                Else
                    Return dt
                End If
            End If

        Catch ex As Exception
            [error] = "Ocurrió un error. favor de volver a intentar"
        End Try

        If conn_.State = ConnectionState.Open Then
            conn_.Close()
        End If
        da.Dispose()

        Return Nothing
    End Function
    Public Function RegresaMateriaKardex_x_ClaveUnica_Reg_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal mes As Int16, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal cadena As String, ByRef [error] As String) As DataTable
        Dim conn_ As New SqlConnection(cadena)

        Dim da As New SqlDataAdapter("RegresaMateriaKardex_x_ClaveUnica_Regu2", conn_)
        Dim dt As DataTable = Nothing
        da.SelectCommand.CommandType = CommandType.StoredProcedure

        da.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        da.SelectCommand.Parameters("@clave_unica").Value = clave_unica

        da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        da.SelectCommand.Parameters.Add("@mes", SqlDbType.Int, 2)
        da.SelectCommand.Parameters("@mes").Value = mes

        da.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@carrera").Value = carrera

        da.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@plan").Value = plan

        da.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@generacion").Value = generacion

        da.SelectCommand.CommandTimeout = 2000

        Try
            conn_.Open()
            dt = New DataTable()
            da.Fill(dt)
            da.Dispose()
            conn_.Close()

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                If dt.Rows(0).Item(0) = -1 Then
                    [error] = "Ocurrió un error. favor de volver a intentarlo"
                    Return Nothing
                Else
                    Return dt
                End If
            End If

        Catch ex As Exception
            [error] = "Ocurrió un error. favor de volver a intentar."
        End Try

        If conn_.State = ConnectionState.Open Then
            conn_.Close()
        End If
        da.Dispose()

        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the kardex grade of the laboratory linked to a subject. It joins
    ''' MateriasDetalleLaboratorio to Kardex on plan and career, and matches the kardex subject to
    ''' clave_laboratorio. It returns the first row's calificacion as text, an empty string when
    ''' there is no row, and Nothing after an error that has already been shown to the user. With
    ''' several matching rows, the first one returned by the server wins, because the query has no
    ''' ORDER BY.
    ''' </summary>
    Public Function BuscaCalificacionLaboratorio(ByVal plan As String, ByVal clave_carrera As String, ByVal clave_materia As String, ByVal clave_unica As String, ByVal cadena As String) As String
        Dim calificacion As String = ""

        Dim conexionSQL As New SqlConnection(cadena)
        Dim comando As String
        comando = " Select dbo.Kardex.calificacion " & _
                  " From dbo.MateriasDetalleLaboratorio INNER Join dbo.Kardex ON dbo.MateriasDetalleLaboratorio.clave_plan_estudios = dbo.Kardex.cve_plan_estudios " & _
                  " And dbo.MateriasDetalleLaboratorio.clave_carrera = dbo.Kardex.cve_carrera And dbo.MateriasDetalleLaboratorio.clave_laboratorio = dbo.Kardex.clave_materia " & _
                  " WHERE(dbo.MateriasDetalleLaboratorio.clave_materia = @clave_materia) AND (dbo.MateriasDetalleLaboratorio.clave_plan_estudios = @plan) " & _
                  " AND (dbo.MateriasDetalleLaboratorio.clave_carrera = @clave_carrera) AND (dbo.Kardex.clave_unica = @clave_unica) "

        Dim dataadapter As SqlClient.SqlDataAdapter = _
            New SqlClient.SqlDataAdapter(comando, conexionSQL)

        Dim datatable As New DataTable
        dataadapter.SelectCommand.CommandType = CommandType.Text
        ' AddWithValue infers each parameter's SQL type from the .NET String values passed in, so
        ' all four are sent as text.
        dataadapter.SelectCommand.Parameters.AddWithValue("@clave_materia", clave_materia)
        dataadapter.SelectCommand.Parameters.AddWithValue("@plan", plan)
        dataadapter.SelectCommand.Parameters.AddWithValue("@clave_carrera", clave_carrera)
        dataadapter.SelectCommand.Parameters.AddWithValue("@clave_unica", clave_unica)
        Try
            conexionSQL.Open()
            dataadapter.Fill(datatable)
            dataadapter.Dispose()
            conexionSQL.Close()

            If (Not datatable Is Nothing AndAlso datatable.Rows.Count > 0) Then
                calificacion = datatable.Rows(0).Item("calificacion").ToString()
                Return calificacion
            Else
                calificacion = ""
                Return calificacion
            End If

        Catch ex As Exception
            ' Shows a modal dialog from inside a data method, so this call needs a UI thread.
            ' Execution then falls through to return Nothing.
            MessageBox.Show("Ocurrió un Error al buscar los datos", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If conexionSQL.State = ConnectionState.Open Then
            conexionSQL.Close()
        End If
        Return Nothing

    End Function

#End Region

#Region "Ajustar Oportunidad Examen Final"

#Region "Funciones Privadas"
    ''' <summary>
    ''' Unless the exam type equals 4 plus the index offset, attendance is set to classes minus
    ''' absences, floored at 0. For that type, numero_asistencias keeps whatever the caller passed
    ''' in. The exam type is always copied into obj_tipo_examen_tmp. Examples with offset 0: 30
    ''' classes and 5 absences give 25. With 35 absences the result is 0. With type 4 the value
    ''' stays unchanged.
    ''' </summary>
    Private Sub Ajusta_Oportunidad_TipoExamen_Final(ByVal numero_clases As Int16, _
                                                    ByVal numero_faltas As Int16, _
                                                    ByVal sumar_indice_examenes As Int16, _
                                                    ByVal obj_tipo_examen As Int16, _
                                                    ByRef obj_tipo_examen_tmp As Int16, _
                                                    ByRef numero_asistencias As Int16)

        'Calcular el número de Asistencias
        If obj_tipo_examen <> 4 + sumar_indice_examenes Then
            If numero_clases - numero_faltas < 0 Then
                numero_asistencias = 0
            Else
                numero_asistencias = numero_clases - numero_faltas
            End If
        End If

        'Guardar el tipo de Examen 
        obj_tipo_examen_tmp = obj_tipo_examen

    End Sub
#End Region

    ''' <summary>
    ''' Gathers the kardex inputs for one student and subject in three steps. First it fills
    ''' oportunidad_insertar and tipo_examen_insertar through the opportunity calculation, whose
    ''' return value is not kept here. Next it totals the student's absences from DT_Faltas. Last it
    ''' derives attendance from numero_clases and that total. The absence step must run before the
    ''' attendance step, because the attendance step reads numero_faltas.
    ''' </summary>
    Public Sub Regresa_Datos_Necesarios_Kardex(ByVal clave_unica As String, _
                                               ByVal clave_materia As String, _
                                               ByVal clave_ciclo_escolar As String, _
                                               ByVal periodo As String, _
                                               ByVal conexion As String, _
                                               ByVal clave_tipo_examen As Int16, _
                                               ByVal carrera As String, _
                                               ByVal plan As Int16, _
                                               ByRef oportunidad_insertar As Int16, _
                                               ByRef tipo_examen_insertar As Int16, _
                                               ByVal insertar_kardex As Boolean, _
                                               ByVal parcialesxmateria As Int16, _
                                               ByVal generacion As Int16, _
                                               ByRef numero_faltas As Int16, _
                                               ByVal DT_Faltas As DataTable, _
                                               ByVal numero_clases As Int16, _
                                               ByVal sumar_indice_examenes As Int16, _
                                               ByVal obj_tipo_examen As Int16, _
                                               ByRef obj_tipo_examen_tmp As Int16, _
                                               ByRef numero_asistencias As Int16)


        'Calcular el Numero de Oportunidad del Alumno 
        Cacular_Numero_Oportunidad_Nueva(clave_unica, _
                                         clave_materia, _
                                         clave_ciclo_escolar, _
                                         periodo, _
                                         conexion, _
                                         clave_tipo_examen, _
                                         carrera, _
                                         plan, _
                                         oportunidad_insertar, _
                                         tipo_examen_insertar, _
                                         insertar_kardex, _
                                         parcialesxmateria, _
                                         generacion)

        'Contar el total de Faltas en Cada una de los parciales
        numero_faltas = Regresa_Numero_Faltas(DT_Faltas, clave_unica)

        'Ajustar el valor del Tipo de Examen para el Parcial 

        Ajusta_Oportunidad_TipoExamen_Final(numero_clases, _
                                            numero_faltas, _
                                            sumar_indice_examenes, _
                                            obj_tipo_examen, _
                                            obj_tipo_examen_tmp, _
                                            numero_asistencias)
    End Sub

#Region "Funciones Privadas"
    ''' <summary>
    ''' Adds up numero_faltas over every row whose clave_unica equals the student key, since a
    ''' student can have one row per partial. Example: rows (123, 2), (123, 3), (456, 1) give 5 for
    ''' student 123. It returns 0 for a Nothing or empty table.
    ''' </summary>
    Private Function Regresa_Numero_Faltas(ByVal DT_Faltas As DataTable, _
                                           ByVal clave_unica As String) As Int16
        Dim num_faltas As Int16 = 0

        If Not DT_Faltas Is Nothing AndAlso DT_Faltas.Rows.Count > 0 Then
            For i As Int16 = 0 To DT_Faltas.Rows.Count - 1
                If DT_Faltas.Rows(i).Item("clave_unica") = clave_unica Then
                    ' The sum is held in an Int16, so the total must stay within that type's
                    ' range.
                    num_faltas += DT_Faltas.Rows(i).Item("numero_faltas")
                End If
            Next
        End If

        Return num_faltas
    End Function
    ''' <summary>
    ''' Finds the weighting row whose numero_parcial matches the grade row, and returns the weighted
    ''' grade as a String. A fractional weighting (es_fraccion = 1) divides the grade by the
    ''' ponderacion value; both branches below pick that same divisor. Any other weighting gives
    ''' ponderacion × grade / 100. It returns 0 when the first cell of Tables(0) is 0, when no
    ''' partial matches, or when a fractional weighting is 0. Tables(0) must have at least one row,
    ''' because Rows(0) is read first.
    ''' </summary>
    Private Function Regresa_PonderacionxParcial(ByVal row As DataRow, ByVal DS_Ponderaciones As DataSet, ByVal parcialesxmateria As Int16) As String
        'Checar todos los ponderaciones de los profesores 
        If Not DS_Ponderaciones Is Nothing AndAlso Not DS_Ponderaciones.Tables(0) Is Nothing AndAlso DS_Ponderaciones.Tables(0).Rows(0).Item(0) <> 0 Then
            For i As Int16 = 0 To DS_Ponderaciones.Tables(0).Rows.Count - 1
                'Primero Buscar cuál es la ponderación que tiene el profesor
                If DS_Ponderaciones.Tables(0).Rows(i).Item("numero_parcial") = row.Item("numero_parcial") Then

                    If DS_Ponderaciones.Tables(0).Rows(i).Item("es_fraccion") = 1 Then
                        If CShort(DS_Ponderaciones.Tables(0).Rows(i).Item("ponderacion")) <> 0 Then
                            'En caso de ser Fraccionada entra a esta validación
                            Dim agrupar_entre As Int16 = Nothing
                            'Verificar si la ponderacion es total o es= parcialesxmateria
                            If CShort(DS_Ponderaciones.Tables(0).Rows(i).Item("ponderacion")) = parcialesxmateria Then
                                agrupar_entre = parcialesxmateria
                            Else
                                agrupar_entre = CShort(DS_Ponderaciones.Tables(0).Rows(i).Item("ponderacion"))
                            End If
                            ' Example: ponderacion 3 and a grade of 9 give 1/3 × 9 = 3.
                            Dim fraccion As Double = 1 / agrupar_entre
                            Return fraccion * row.Item("calificacion")
                        End If
                    Else
                        'En caso de no ser fraccionada, entonces entra por esta validación
                        Dim ponderacion_actualizada As Object = (DS_Ponderaciones.Tables(0).Rows(i).Item("ponderacion") * row.Item("calificacion"))
                        If ponderacion_actualizada <> 0 Then
                            ' Example: ponderacion 30 and a grade of 8 give 30 × 8 / 100 = 2.4. A
                            ' zero product returns 0 directly.
                            Return (DS_Ponderaciones.Tables(0).Rows(i).Item("ponderacion") * row.Item("calificacion")) / 100
                        Else
                            Return 0
                        End If
                    End If
                    ' Reached only when a matching fractional row has ponderacion 0. It leaves the
                    ' loop so the final Return 0 applies.
                    Exit For

                End If
            Next

        End If

        Return 0
    End Function


#End Region

#End Region

#Region "Verificar Tipo Examen y Materias Publicadas"
    ''' <summary>
    ''' Asks Consulta_ExamenPublicado3 which exam type is published for a subject, group and
    ''' teacher. The subject list goes in as a table-valued parameter. The result is 0 when nothing
    ''' is published and 1 when it is published. In ordinary mode, it is published only when the
    ''' returned type equals tipo_examen. It returns -1 on the procedure's -1, on an unknown value,
    ''' on an empty first table, or on any exception. The passed connection is opened and closed
    ''' here, so it must be closed on entry.
    ''' </summary>
    Public Function Consulta_ExamenPublicado_BD(ByVal clave_materia As String, _
                                                   ByVal lclave_materias As ArrayList, _
                                                   ByVal grupo As String, _
                                                   ByVal rpe_profesor As String, _
                                                   ByVal ciclo As String, _
                                                   ByVal periodo As String, _
                                                   ByVal tipo_examen As Int16, _
                                                   ByVal ordinario As Boolean, _
                                                   ByRef mensaje As String, _
                                                   ByVal sqlconexion As SqlConnection) As Int16

        Dim obj_examen As Int16 = 0
        Dim dtse_materias As DataSet = Nothing
        Dim dttb_param As New DataTable

        'Obtener el datatable con los datos para el SP 
        dttb_param = RegresaTablaParam(lclave_materias)

        Dim da As New SqlDataAdapter("Consulta_ExamenPublicado3", sqlconexion)
        da.SelectCommand.CommandType = CommandType.StoredProcedure

        ' AddWithValue with a DataTable sends it as a structured, table-valued parameter.
        da.SelectCommand.Parameters.AddWithValue("@param", dttb_param)

        da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        da.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@clave_grupo").Value = grupo

        da.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@rpe_profesor").Value = rpe_profesor

        da.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        da.SelectCommand.Parameters("@ciclo").Value = ciclo

        da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        da.SelectCommand.Parameters("@periodo").Value = periodo

        da.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 2)
        da.SelectCommand.Parameters("@tipo_examen").Value = tipo_examen

        da.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Int, 1)
        ' The Boolean is sent as the integer 1 or 0.
        da.SelectCommand.Parameters("@ordinario").Value = IIf(ordinario, 1, 0)

        da.SelectCommand.CommandTimeout = 2000

        Try
            'Conectarse con la BD
            sqlconexion.Open()

            dtse_materias = New DataSet()
            da.Fill(dtse_materias)
            da.Dispose()
            sqlconexion.Close()

            If Not dtse_materias Is Nothing AndAlso dtse_materias.Tables.Count > 0 Then
                ' Reads the first cell of the first result set. If that table has no rows, this
                ' throws and the Catch turns the call into -1 with an error message.
                obj_examen = dtse_materias.Tables(0).Rows(0).Item(0)
                Select Case obj_examen
                    'No esta publicado
                    Case EXAMEN_PUBLICADO.NADA
                        Return 0

                        'El examen está publicado (regresar valor de arreglo, 0=no, 1=si)
                    Case EXAMEN_PUBLICADO.ORD, EXAMEN_PUBLICADO.PAR, EXAMEN_PUBLICADO.PP, EXAMEN_PUBLICADO.PO
                        If ordinario Then
                            ' Example: in ordinary mode with tipo_examen 2, a procedure result of
                            ' 2 gives 1. Any other published type gives 0.
                            If obj_examen = tipo_examen Then
                                Return 1
                            Else
                                Return 0
                            End If
                        Else
                            Return 1
                        End If

                    Case -1
                        Return -1

                    Case Else
                        ' An unexpected value sets the message and then falls through to the
                        ' cleanup and the final -1.
                        mensaje = "NO fueron encontrados Datos"
                End Select
            End If

        Catch ex As Exception
            mensaje = "Ocurrió un error al consultar los Datos"
        End Try

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        da.Dispose()
        ' Every path that does not return earlier ends here with -1, the same value used for the
        ' procedure's error signal.
        Return -1

    End Function

#End Region

#Region "Consulta Ponderaciones x Parcial para Calcular Promedio"

    ''' <summary>
    ''' Runs Consulta_PonderacionesxParcial2 and returns every result set in one DataSet. The check
    ''' only requires at least one table, so the tables returned may have no rows. On no tables or
    ''' on an exception, mensaje is set and Nothing is returned.
    ''' </summary>
    Public Function Consulta_PonderacionesxParcial_BD(ByVal ciclo As String, _
                                                      ByVal periodo As String, _
                                                      ByVal grupo As String, _
                                                      ByVal clave_materia As String, _
                                                      ByVal rpe_profesor As String, _
                                                      ByRef mensaje As String, _
                                                      ByVal clave_materia_kardex As String, _
                                                      ByVal cadena As String) As DataSet

        Dim conn_ As New SqlClient.SqlConnection(cadena)

        Dim da As New SqlClient.SqlDataAdapter("Consulta_PonderacionesxParcial2", conn_)
        Dim ds As DataSet = Nothing
        da.SelectCommand.CommandType = CommandType.StoredProcedure

        da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        da.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@clave_grupo").Value = grupo

        da.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@rpe_profesor").Value = rpe_profesor

        da.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        da.SelectCommand.Parameters("@ciclo").Value = ciclo

        da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        da.SelectCommand.Parameters("@periodo").Value = periodo

        da.SelectCommand.Parameters.Add("@clave_materia_kardex", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia_kardex").Value = clave_materia_kardex

        da.SelectCommand.CommandTimeout = 2000

        Try
            conn_.Open()
            ds = New DataSet()
            da.Fill(ds)
            da.Dispose()
            conn_.Close()

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds
            Else
                mensaje = "NO fueron encontrados Datos"
            End If


        Catch ex As Exception
            mensaje = "Ocurrió un error al consultar los Datos"
        End Try

        If conn_.State = ConnectionState.Open Then
            conn_.Close()
        End If
        da.Dispose()

        Return Nothing
    End Function

#End Region

#Region "Calcular Promedio Ponderaciones"
    ''' <summary>
    ''' lista_correcciones is expected to hold at least two entries, and entry 1 must be an
    ''' ArrayList of CORRECIONES. A single-entry list makes Item(1) throw. The first correction
    ''' whose clave_unica matches wins, and its grade is returned untrimmed. "-1" is returned when
    ''' nothing matches.
    ''' </summary>
    Public Function Regresa_Calificacion_AnteriorLCorrecciones(ByVal lista_correcciones As ArrayList, _
                                                               ByVal clave_unica As String) As String
        Dim calificacion As String = "-1"
        'Buscar si hay Correcciones
        If Not lista_correcciones Is Nothing AndAlso lista_correcciones.Count > 0 AndAlso Not CType(lista_correcciones.Item(1), ArrayList) Is Nothing AndAlso CType(lista_correcciones.Item(1), ArrayList).Count > 0 Then

            Dim correcciones As ArrayList = CType(lista_correcciones.Item(1), ArrayList)
            Dim obj As CORRECIONES

            For i As Int16 = 0 To correcciones.Count - 1
                obj = correcciones.Item(i)

                If obj.clave_unica = clave_unica Then

                    Return obj.calificacion
                End If
            Next

        End If

        Return calificacion
    End Function

    ''' <summary>
    ''' Same search as Regresa_Calificacion_AnteriorLCorrecciones, but over entry 0 of
    ''' lista_correcciones, and the grade is returned trimmed. indice receives the position of the
    ''' match, so the caller can address that correction later. It receives -1 when there is no
    ''' match, in which case "-1" is returned.
    ''' </summary>
    Public Function Regresa_Calificacion_AnteriorLCorreccionesDerecho(ByVal lista_correcciones As ArrayList, _
                                                                      ByVal clave_unica As String, _
                                                                      ByRef indice As Int16) As String
        Dim calificacion As String = "-1"
        'Buscar si hay Correcciones
        If Not lista_correcciones Is Nothing AndAlso lista_correcciones.Count > 0 AndAlso Not CType(lista_correcciones.Item(0), ArrayList) Is Nothing AndAlso CType(lista_correcciones.Item(0), ArrayList).Count > 0 Then

            Dim correcciones As ArrayList = CType(lista_correcciones.Item(0), ArrayList)
            Dim obj As CORRECIONES

            For i As Int16 = 0 To correcciones.Count - 1
                obj = correcciones.Item(i)

                If obj.clave_unica = clave_unica Then
                    indice = i
                    Return obj.calificacion.Trim
                End If
            Next

        End If

        indice = -1
        Return calificacion
    End Function

    ''' <summary>
    ''' Returns id_casosponderacion from the first row, unless the first cell reads "0" or there is
    ''' no row. In those cases the value passed in is returned unchanged. Example: passing 2 with a
    ''' first cell of "0" returns 2.
    ''' </summary>
    Public Function Regresa_CasoPonderacion_Actual(ByVal DS As DataSet, ByVal obj_caso_ponderacion As Int16) As Int16

        If Not DS Is Nothing AndAlso DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count > 0 Then
            If DS.Tables(0).Rows(0).Item(0).ToString <> "0" Then
                obj_caso_ponderacion = DS.Tables(0).Rows(0).Item("id_casosponderacion")
            End If
        End If

        Return obj_caso_ponderacion
    End Function

#End Region

#Region "Verificar si ESTA PUBLICADO POR EL TIPO DE EXAMEN"

    ''' <summary>
    ''' Returns True as soon as any row's numero_parcial equals tipo_examen. It returns False for a
    ''' Nothing or empty table.
    ''' </summary>
    Public Function EstaPublicadoxExamen(ByVal DT As DataTable, ByVal tipo_examen As Int16) As Boolean
        If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
            For i As Int16 = 0 To DT.Rows.Count - 1
                If DT.Rows(i).Item("numero_parcial") = tipo_examen Then
                    Return True
                End If
            Next

        End If
        Return False
    End Function

#End Region


#End Region

End Class
