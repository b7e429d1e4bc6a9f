' Validates and stores partial and exam grades, then supplies the counting and classification
' steps used when grades are averaged. The two insert functions first pass the typed grade through
' Regresa_CalificacionxParcial_Final2. Only if that call accepts it do they send it, with student,
' group, subject, cycle and dates, to a stored procedure, and they turn the first cell of its
' result into an INSERCION value. The counter routines are called once per grade row and build up
' counts and sums in ByRef arguments that the caller carries between calls.
' Regresa_Modalidad_SD_DERECHO maps a final grade to a two-letter code, and the Checar functions
' compare each student's number of captured partials with the expected number.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Drawing.Color
Imports System.Data

Partial Public Class Comunes

#Region "Inserta Parciales3"

    ''' <summary>
    ''' Returns BIEN when the procedure's first result cell is 1 and MAL when it is -1 or when
    ''' validation rejects the grade. Every other outcome returns EXTRAMAL with errorr filled.
    ''' insertoCalifNoVacia is only ever increased, once per non-empty grade actually sent, so a
    ''' caller looping over a group can pass the same variable to learn how many real grades were
    ''' written.
    ''' </summary>
    Public Function Inserta_Parciales_BD(ByVal clave_ciclo_escolar As String, ByVal periodo As String, _
                                          ByVal clave_materia As String, ByVal clave_grupo As String, _
                                           ByVal obj_tipo_examen As Short, ByVal modifico As String, ByRef errorr As String, _
                                           ByVal ordinario As Boolean, ByVal reg_adm As String, _
                                           ByVal fecha_aplicacion_examen As String, _
                                           ByVal fecha_entrega_calificaciones As String, ByVal nivel_materia As Short, _
                                           ByVal nivel_servicio_social As Short, ByVal area_materia As Short, _
                                           ByVal facultad As String, ByVal col_modificando As COLUMNAS, _
                                           ByVal calif As String, ByVal claveUnica As String, _
                                           ByVal no_parcial As Short, ByVal faltas As Short, _
                                           ByVal no_clases As Short, ByVal esParcial As Boolean, _
                                           ByVal carrera As String, ByVal plan As Short, _
                                           ByVal generacion As Short, ByVal cadena As String, _
                                           ByRef insertoCalifNoVacia As Short) _
                                           As Comunes.INSERCION

        ' The adapter's select command carries the procedure name as its text; it is run as a
        ' procedure only once CommandType is set inside the Try.
        Dim conexion As New SqlConnection(cadena)
        Dim miComando As New SqlDataAdapter("Inserta_parciales6", conexion)
        Dim tabla As DataTable = Nothing

        ' es_valida and insertar start False and are read right after the validation call, which
        ' receives both alongside the grade.
        Dim calif_validada_no_promediar As String = ""
        Dim es_valida As Boolean = False
        Dim insertar As Boolean = False

        'En la tabla ALUMNOS_CALIFICACIONES.
        '"calif" se mete en el campo de CALIF.
        calif_validada_no_promediar = _
            Regresa_CalificacionxParcial_Final2( _
                no_parcial, calif, es_valida, insertar, _
                    nivel_materia, nivel_servicio_social, area_materia, _
                        obj_tipo_examen, ordinario, facultad, False, col_modificando, plan, carrera)

        ' The database is touched only when the validation call leaves es_valida or
        ' insertar True. Otherwise the grade is rejected with MAL and nothing is sent.
        If es_valida = True OrElse insertar = True Then

            Try

                ' Must be set before Fill, otherwise "Inserta_parciales6" would be sent as plain
                ' SQL text rather than as a procedure call with these parameters.
                miComando.SelectCommand.CommandType = CommandType.StoredProcedure

                miComando.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
                ' CLng throws on non-numeric or empty text; the Catch below turns that into
                ' EXTRAMAL with the exception text in errorr. The size argument has no effect on
                ' fixed-length types such as Int and DateTime.
                miComando.SelectCommand.Parameters("@clave_unica").Value = CLng(claveUnica)

                miComando.SelectCommand.Parameters.Add("@no_parcial", SqlDbType.Int, 2)
                miComando.SelectCommand.Parameters("@no_parcial").Value = no_parcial

                miComando.SelectCommand.Parameters.Add("@faltas", SqlDbType.Int, 3)
                miComando.SelectCommand.Parameters("@faltas").Value = faltas

                ' A non-empty validated grade is uppercased and trimmed, so "np " is sent as "NP",
                ' and is counted. An empty result, which can pass when insertar is True, is still
                ' sent as an empty string.
                If calif_validada_no_promediar <> "" Then
                    calif_validada_no_promediar = calif_validada_no_promediar.ToUpper().Trim()
                    insertoCalifNoVacia += 1
                Else
                    calif_validada_no_promediar = calif_validada_no_promediar.Trim()
                End If

                miComando.SelectCommand.Parameters.Add("@calif", SqlDbType.Char, 4)
                miComando.SelectCommand.Parameters("@calif").Value = calif_validada_no_promediar

                miComando.SelectCommand.Parameters.Add("@modifico", SqlDbType.VarChar, 50)
                miComando.SelectCommand.Parameters("@modifico").Value = modifico

                miComando.SelectCommand.Parameters.Add("@fecha_modificacion", SqlDbType.DateTime)
                ' The modification time is the local clock of the machine running this code, not
                ' the database server's clock.
                miComando.SelectCommand.Parameters("@fecha_modificacion").Value = Date.Now

                miComando.SelectCommand.Parameters.Add("@no_clases", SqlDbType.Int, 3)
                miComando.SelectCommand.Parameters("@no_clases").Value = no_clases

                miComando.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
                miComando.SelectCommand.Parameters("@ciclo").Value = clave_ciclo_escolar

                miComando.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
                miComando.SelectCommand.Parameters("@periodo").Value = periodo

                miComando.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
                miComando.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo

                miComando.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
                ' clave_materia arrives as text but goes into an Int parameter; it is converted
                ' when Fill runs, so a non-numeric key fails there and ends as EXTRAMAL.
                miComando.SelectCommand.Parameters("@clave_materia").Value = clave_materia

                miComando.SelectCommand.Parameters.Add("@clave_tipo_examen", SqlDbType.Int, 2)
                'La clave_tipo_examen es 8 cuando quieren insertar en el campo NUMERO.
                miComando.SelectCommand.Parameters("@clave_tipo_examen").Value = _
                    IIf(esParcial = True, 8, obj_tipo_examen)

                ' IIf evaluates both branches, so Regresa_TipoSD(reg_adm) runs even when esParcial
                ' is True and its value is discarded. For esParcial False with obj_tipo_examen 3,
                ' the procedure gets type 3 and the modality Regresa_TipoSD returns.
                miComando.SelectCommand.Parameters.Add("@id_modalidad_sd", SqlDbType.Int, 1)
                miComando.SelectCommand.Parameters("@id_modalidad_sd").Value = _
                    IIf(esParcial = True, 0, Regresa_TipoSD(reg_adm))


                miComando.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
                miComando.SelectCommand.Parameters("@carrera").Value = carrera

                miComando.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
                miComando.SelectCommand.Parameters("@plan").Value = plan


                miComando.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
                miComando.SelectCommand.Parameters("@generacion").Value = generacion


                miComando.SelectCommand.Parameters.Add("@fecha_aplicacion_examen", SqlDbType.DateTime)
                ' CDate parses with the current culture; empty or unparsable date text throws,
                ' which is caught and ends as EXTRAMAL.
                miComando.SelectCommand.Parameters("@fecha_aplicacion_examen").Value = _
                            CDate(fecha_aplicacion_examen)


                miComando.SelectCommand.Parameters.Add("@fecha_entrega_calificaciones", SqlDbType.DateTime)
                miComando.SelectCommand.Parameters("@fecha_entrega_calificaciones").Value = _
                           CDate(fecha_entrega_calificaciones)


                ' The timeout is in seconds, so a slow procedure may block the caller for a little
                ' over half an hour before failing.
                miComando.SelectCommand.CommandTimeout = 2000
                conexion.Open()

                tabla = New DataTable()
                ' Fill leaves the connection in the state it found it, so because it was opened
                ' explicitly it has to be closed explicitly on the next lines.
                miComando.Fill(tabla)

                miComando.Dispose()
                conexion.Close()

                'Ver si logró insertar o no
                If Not tabla Is Nothing Then
                    If tabla.Rows.Count > 0 Then
                        ' Only the first column of the first row is inspected; any further rows or
                        ' columns returned by the procedure are ignored.
                        If tabla.Rows(0)(0) = 1 Then
                            Return Comunes.INSERCION.BIEN
                        ElseIf tabla.Rows(0)(0) = -1 Then
                            Return Comunes.INSERCION.MAL
                        End If
                    End If
                End If
                ' Reached only after a successful call that returned no rows or a first cell other
                ' than 1 or -1, so this text is set even though the server was reached.
                errorr = "NO se pudo conectar al SERVIDOR"

            Catch ex As Exception
                errorr = ex.ToString
            End Try

            ' If the exception happened after Open, the connection is still open here; this closes
            ' it before EXTRAMAL is returned.
            If conexion.State = ConnectionState.Open Then
                conexion.Close()
            End If
            miComando.Dispose()
        Else
            'NO hay que insertar nada porque la "calif" digitada por el usuario
            'NO pasa la validacion
            Return Comunes.INSERCION.MAL
        End If

        ' Reached whenever the insert did not return early: an exception was caught (errorr holds
        ' its text), the procedure returned no rows, or its first cell was neither 1 nor -1.
        ' Callers get EXTRAMAL in all of these cases, not only on connection failures.
        Return Comunes.INSERCION.EXTRAMAL

    End Function

#End Region

#Region "Inserta Parciales Derecho y Periodo Vacacionales"

    ''' <summary>
    ''' Follows the same validation, parameter list and result mapping as Inserta_Parciales_BD but
    ''' calls Inserta_parciales_PendientePago, so both procedures must accept identical parameter
    ''' names and return 1 or -1 in the first cell.
    ''' </summary>
    Public Function Inserta_Parciales_PendientesPago_BD(ByVal clave_ciclo_escolar As String, ByVal periodo As String, _
                                          ByVal clave_materia As String, ByVal clave_grupo As String, _
                                           ByVal obj_tipo_examen As Short, ByVal modifico As String, ByRef errorr As String, _
                                           ByVal ordinario As Boolean, ByVal reg_adm As String, _
                                           ByVal fecha_aplicacion_examen As String, _
                                           ByVal fecha_entrega_calificaciones As String, ByVal nivel_materia As Short, _
                                           ByVal nivel_servicio_social As Short, ByVal area_materia As Short, _
                                           ByVal facultad As String, ByVal col_modificando As COLUMNAS, _
                                           ByVal calif As String, ByVal claveUnica As String, _
                                           ByVal no_parcial As Short, ByVal faltas As Short, _
                                           ByVal no_clases As Short, ByVal esParcial As Boolean, _
                                           ByVal carrera As String, ByVal plan As Short, _
                                           ByVal generacion As Short, ByVal cadena As String, _
                                           ByRef insertoCalifNoVacia As Short) _
                                           As Comunes.INSERCION

        Dim conexion As New SqlConnection(cadena)
        ' Only the procedure name differs from the insert above; every parameter added below must
        ' match that procedure's signature.
        Dim miComando As New SqlDataAdapter("Inserta_parciales_PendientePago", conexion)
        Dim tabla As DataTable = Nothing

        Dim calif_validada_no_promediar As String = ""
        Dim es_valida As Boolean = False
        Dim insertar As Boolean = False

        'En la tabla ALUMNOS_CALIFICACIONES.
        '"calif" se mete en el campo de CALIF.
        calif_validada_no_promediar = _
            Regresa_CalificacionxParcial_Final2( _
                no_parcial, calif, es_valida, insertar, _
                    nivel_materia, nivel_servicio_social, area_materia, _
                        obj_tipo_examen, ordinario, facultad, False, col_modificando, plan, carrera)

        ' A grade rejected by Regresa_CalificacionxParcial_Final2 never reaches the database and
        ' the function returns MAL.
        If es_valida = True OrElse insertar = True Then

            Try

                miComando.SelectCommand.CommandType = CommandType.StoredProcedure

                miComando.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
                miComando.SelectCommand.Parameters("@clave_unica").Value = CLng(claveUnica)

                miComando.SelectCommand.Parameters.Add("@no_parcial", SqlDbType.Int, 2)
                miComando.SelectCommand.Parameters("@no_parcial").Value = no_parcial

                miComando.SelectCommand.Parameters.Add("@faltas", SqlDbType.Int, 3)
                miComando.SelectCommand.Parameters("@faltas").Value = faltas

                ' Same normalisation as above: non-empty grades are uppercased, trimmed and
                ' counted in insertoCalifNoVacia; empty ones are sent unchanged.
                If calif_validada_no_promediar <> "" Then
                    calif_validada_no_promediar = calif_validada_no_promediar.ToUpper().Trim()
                    insertoCalifNoVacia += 1
                Else
                    calif_validada_no_promediar = calif_validada_no_promediar.Trim()
                End If

                miComando.SelectCommand.Parameters.Add("@calif", SqlDbType.Char, 4)
                miComando.SelectCommand.Parameters("@calif").Value = calif_validada_no_promediar

                miComando.SelectCommand.Parameters.Add("@modifico", SqlDbType.VarChar, 50)
                miComando.SelectCommand.Parameters("@modifico").Value = modifico

                miComando.SelectCommand.Parameters.Add("@fecha_modificacion", SqlDbType.DateTime)
                miComando.SelectCommand.Parameters("@fecha_modificacion").Value = Date.Now

                miComando.SelectCommand.Parameters.Add("@no_clases", SqlDbType.Int, 3)
                miComando.SelectCommand.Parameters("@no_clases").Value = no_clases

                miComando.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
                miComando.SelectCommand.Parameters("@ciclo").Value = clave_ciclo_escolar

                miComando.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
                miComando.SelectCommand.Parameters("@periodo").Value = periodo

                miComando.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
                miComando.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo

                miComando.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
                miComando.SelectCommand.Parameters("@clave_materia").Value = clave_materia

                miComando.SelectCommand.Parameters.Add("@clave_tipo_examen", SqlDbType.Int, 2)
                'La clave_tipo_examen es 8 cuando quieren insertar en el campo NUMERO.
                miComando.SelectCommand.Parameters("@clave_tipo_examen").Value = _
                    IIf(esParcial = True, 8, obj_tipo_examen)

                miComando.SelectCommand.Parameters.Add("@id_modalidad_sd", SqlDbType.Int, 1)
                ' For esParcial True the type is 8 and the modality 0; otherwise the caller's exam
                ' type and the modality from Regresa_TipoSD are used, the latter computed in both
                ' cases.
                miComando.SelectCommand.Parameters("@id_modalidad_sd").Value = _
                    IIf(esParcial = True, 0, Regresa_TipoSD(reg_adm))


                miComando.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
                miComando.SelectCommand.Parameters("@carrera").Value = carrera

                miComando.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
                miComando.SelectCommand.Parameters("@plan").Value = plan


                miComando.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
                miComando.SelectCommand.Parameters("@generacion").Value = generacion


                miComando.SelectCommand.Parameters.Add("@fecha_aplicacion_examen", SqlDbType.DateTime)
                miComando.SelectCommand.Parameters("@fecha_aplicacion_examen").Value = _
                            CDate(fecha_aplicacion_examen)


                miComando.SelectCommand.Parameters.Add("@fecha_entrega_calificaciones", SqlDbType.DateTime)
                miComando.SelectCommand.Parameters("@fecha_entrega_calificaciones").Value = _
                           CDate(fecha_entrega_calificaciones)


                ' The timeout is in seconds; the connection is opened here only after all
                ' parameters are built, so a conversion failure above never opens it.
                miComando.SelectCommand.CommandTimeout = 2000
                conexion.Open()

                tabla = New DataTable()
                miComando.Fill(tabla)

                miComando.Dispose()
                conexion.Close()

                'Ver si logró insertar o no
                If Not tabla Is Nothing Then
                    If tabla.Rows.Count > 0 Then
                        ' A result of 1 means BIEN and -1 means MAL; any other first cell, or no
                        ' rows, falls through to EXTRAMAL.
                        If tabla.Rows(0)(0) = 1 Then
                            Return Comunes.INSERCION.BIEN
                        ElseIf tabla.Rows(0)(0) = -1 Then
                            Return Comunes.INSERCION.MAL
                        End If
                    End If
                End If
                errorr = "NO se pudo conectar al SERVIDOR"

            Catch ex As Exception
                errorr = ex.ToString
            End Try

            ' Closes a connection left open when an exception occurred after Open.
            If conexion.State = ConnectionState.Open Then
                conexion.Close()
            End If
            miComando.Dispose()
        Else
            'NO hay que insertar nada porque la "calif" digitada por el usuario
            'NO pasa la validacion
            Return Comunes.INSERCION.MAL
        End If

        ' Covers a caught exception, an empty result and an unexpected first cell alike; errorr
        ' tells which.
        Return Comunes.INSERCION.EXTRAMAL

    End Function

#End Region

#Region "Contadores SD"

    ''en BP_Inserta_Parcial2 y BP_Calcula_Promedio
    Public Sub Contadores_SD_Suma_Calificacion( _
                    ByVal Row_DT_Parciales As DataRow, _
                    ByVal facultad As String, _
                    ByVal DS_Ponderaciones As DataSet, _
                    ByVal parcialesxmateria As Short, _
                    ByRef contador As Short, ByRef contador_sd As Short, _
                    ByRef suma As Double, ByVal obj_caso_ponderacion As Comunes.CASOS_PONDERACION, _
                    ByRef sumaSinPonderacion As Double)

        ' Blank grades are skipped entirely. NP counts toward contador only, SD toward contador
        ' and contador_sd, and any other text is counted and added. For rows "8", "SD", "NP", ""
        ' in an unweighted case the totals rise by contador 3, contador_sd 1, suma 8. CStr throws
        ' on a DBNull grade, and a non-numeric text other than NP or SD fails when added, so rows
        ' must hold text that is blank, NP, SD or a number.
        If CStr(Row_DT_Parciales("calificacion")).Trim() <> "" Then
            If CStr(Row_DT_Parciales("calificacion")).ToUpper().Trim() = "NP" Then
                contador = contador + 1
                'No suma en la Calificacion
            ElseIf CStr(Row_DT_Parciales("calificacion")).ToUpper().Trim() = "SD" Then
                contador = contador + 1
                contador_sd = contador_sd + 1
                'No suma en la Calificacion
            ElseIf CStr(Row_DT_Parciales("calificacion")).ToUpper().Trim() <> "SD" Then
                contador = contador + 1

                ' For MEDICINA the grade is counted but never added to either sum.
                If facultad <> MEDICINA Then

                    '---Para promediar con Ponderacion y Valores Promedio---
                    If obj_caso_ponderacion <> Comunes.CASOS_PONDERACION.CAPTURA_O _
                      AndAlso obj_caso_ponderacion <> Comunes.CASOS_PONDERACION.COMPLETO_COMPLETAR Then

                        ' In weighted cases suma receives the value from
                        ' Regresa_PonderacionxParcial, which also gets the weighting data and the
                        ' number of partials per subject. The raw grade goes to sumaSinPonderacion
                        ' so both totals remain available to the caller.
                        suma = suma + _
                            Regresa_PonderacionxParcial( _
                                Row_DT_Parciales, DS_Ponderaciones, parcialesxmateria)

                        sumaSinPonderacion += Row_DT_Parciales("calificacion")
                    Else
                        ' In the CAPTURA_O and COMPLETO_COMPLETAR cases suma holds the raw sum and
                        ' sumaSinPonderacion is left untouched.
                        suma = suma + Row_DT_Parciales("calificacion")
                    End If
                    '-------------------------------------------------------

                End If

            End If
        End If

    End Sub

    Public Sub Contadores_SD_Suma_Calificacion_DERECHO( _
              ByVal Row_Parciales As DataRow, _
              ByRef contador As Short, ByRef contador_sd_np As Short, _
              ByRef suma As Double)

        ' Unlike the routine above, NP and SD are counted together in contador_sd_np, and numeric
        ' grades are always added unweighted. Rows "9", "NP", "SD" raise contador by 3,
        ' contador_sd_np by 2 and suma by 9. As above, a DBNull grade makes CStr throw.
        If CStr(Row_Parciales("calificacion")).Trim() <> "" Then
            If CStr(Row_Parciales("calificacion")).ToUpper().Trim() = "NP" Then
                contador = contador + 1
                contador_sd_np = contador_sd_np + 1
            ElseIf CStr(Row_Parciales("calificacion")).ToUpper().Trim() = "SD" Then
                contador = contador + 1
                contador_sd_np = contador_sd_np + 1
            ElseIf CStr(Row_Parciales("calificacion")).ToUpper().Trim() <> "SD" Then
                contador = contador + 1
                suma = suma + Row_Parciales("calificacion")
            End If
        End If

    End Sub

#End Region

#Region "Modalidad SD Derecho"

    ''Se compara con CANCELAC, CANCELACION, EXTEMP y EXTEMPORÁNEO
    ''EN BP_Regresa_ModalidadSD_Calif()
    ''EN BP_Regresa_ModalidadSD()
    ''EN BP_Regresa_ModalidadSD_Prom_Final()
    ''EN Regresa_ModalidadSD()
    Public Function Regresa_Modalidad_SD_DERECHO(ByVal calificacion As String, _
                                           ByVal excepcionAprobada As Boolean, _
                                           ByVal clavePlanEstudios As Short, _
                                           ByVal contadorLiterales As Short, _
                                           ByVal calificacionValidadaSinPonderacion As String) _
                                           As String

        ' Maps a final grade to EE, EO, ET or RM. Nothing or empty text gives RM, and NP gives EE
        ' for every plan. For plans from 2019 on, SD gives EE with one literal and RM with more
        ' than one. Any other grade must parse as a number, but the code is then chosen by
        ' ValidaCalificacionSinPonderacion from the unweighted value. So calificacion "7" with an
        ' unweighted "4.8" and no literals gives ET. Older plans use calificacion itself.
        Dim c_final As Double = 0

        If Not calificacion Is DBNull.Value _
             AndAlso Not calificacion Is Nothing _
             AndAlso calificacion <> "" Then

            Try

                If clavePlanEstudios >= 2019 Then

                    ' With zero literals SD falls through to the numeric conversion, which throws
                    ' and yields RM.
                    If calificacion.Trim().ToUpper() = "SD" Then
                        If contadorLiterales = 1 Then
                            Return "EE"
                        ElseIf contadorLiterales > 1 Then
                            Return "RM"
                        End If
                    End If

                End If

                If calificacion.Trim().ToUpper() = "NP" Then
                    Return "EE"
                End If

                ' The parse confirms the grade is numeric; text that is neither numeric nor a
                ' handled literal is caught and returns RM.
                c_final = CType(calificacion, Double)

                Dim calificacionValidada As String = ValidaCalificacionSinPonderacion(calificacionValidadaSinPonderacion, excepcionAprobada, contadorLiterales)

                If clavePlanEstudios >= 2019 Then
                    Return calificacionValidada
                Else
                    ' Older plans: 7 gives EO, or EE when excepcionAprobada is True; 5.5 gives EE;
                    ' 3 gives ET. Negative values match no branch and drop out of the Try.
                    If c_final >= 6 Then 'Módulo
                        If excepcionAprobada Then
                            Return "EE"
                        Else
                            Return "EO"
                        End If
                    ElseIf c_final >= 5 AndAlso c_final < 6 Then
                        Return "EE"
                    ElseIf c_final >= 0 AndAlso c_final < 5 Then
                        Return "ET"
                    End If
                End If

            Catch ex As Exception
                Return "RM"

            End Try 'Fin try-catch

            ' Reached only when an older-plan grade parsed outside every range above; the result
            ' is RM here or on the final line either way.
            If calificacion > 10 Then
                Return "RM"
            End If

        Else

            Return "RM"
        End If

        Return "RM"

    End Function

    ''' <summary>
    ''' Parsing comes first, so unparsable text is RM even when literals are present. More than one
    ''' literal then forces RM whatever the value. A grade of 6 or more gives EE when exactly one
    ''' literal exists or excepcionAprobada is True, and EO otherwise. "8" with no literals and no
    ''' exception gives EO; the same with one literal gives EE. 5 up to 6 gives EE, and 0 up to 5
    ''' gives ET.
    ''' </summary>
    Private Function ValidaCalificacionSinPonderacion(ByVal calificacionValidadaSinPonderacion As String, ByVal excepcionAprobada As Boolean, ByVal contadorLiterales As Short) As String

        Dim c As Double = 0

        ' An unparsable or negative value ends as RM.
        Try
            c = CType(calificacionValidadaSinPonderacion, Double)

            If contadorLiterales > 1 Then
                Return "RM"
            End If

            If c >= 6 Then 'Módulo
                If contadorLiterales = 1 Then
                    Return "EE"
                ElseIf excepcionAprobada Then
                    Return "EE"
                Else
                    Return "EO"
                End If
            ElseIf c >= 5 AndAlso c < 6 Then
                Return "EE"
            ElseIf c >= 0 AndAlso c < 5 Then
                Return "ET"
            End If

        Catch ex As Exception
        End Try
        Return "RM"
    End Function

#End Region

#Region "Parciales Incompletos"

    ''' <summary>
    ''' Each key in the first column of DT_Claves_Unicas is checked by scanning every row of
    ''' DT_Parciales, counting rows with that key, exam type PARCIAL and a non-blank grade. Keys
    ''' with fewer or more partials than parcialesxmateria both go into lparciales_menos. With 3
    ''' expected partials, a student with 2 and one with 3 give a one-key list and the incomplete
    ''' message. Any student with too many yields "Existen errores.", which takes precedence, and a
    ''' full match yields "".
    ''' </summary>
    Public Function Checar_Numero_Parciales_Completos(ByVal DT_Parciales As DataTable, _
                                                      ByVal DT_Claves_Unicas As DataTable, _
                                                      ByVal parcialesxmateria As Short, _
                                                      ByRef hayParcialesMas As Boolean, _
                                                      ByRef lparciales_menos As ArrayList, _
                                                      ByVal esWeb As Boolean) As String

        ' Short indexes cap both tables at 32767 rows; a larger table overflows the loop, which is
        ' caught and reported with the exception message.
        Dim i As Short
        Dim j As Short
        Dim contador As Short = 0
        Dim hayParcialesMenos As Boolean = False
        hayParcialesMas = False

        ' A new list replaces whatever the caller passed, so keys never accumulate across calls.
        lparciales_menos = New ArrayList

        Try
            'Parciales capturados por materia
            For j = 0 To DT_Claves_Unicas.Rows.Count - 1
                contador = 0
                'Recorrido de la tabla de ALUMNOS_CALIFICACIONES
                For i = 0 To DT_Parciales.Rows.Count - 1

                    'Para comparar con la clave unica
                    If DT_Parciales.Rows(i)("clave_unica") = DT_Claves_Unicas.Rows(j)(0) _
                      AndAlso DT_Parciales.Rows(i)("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL Then

                        'Para contar los parciales con calificacion
                        If DT_Parciales.Rows(i)("calificacion") IsNot DBNull.Value Then
                            If CStr(DT_Parciales.Rows(i)("calificacion")).Trim() <> "" Then
                                contador = contador + 1
                            End If
                        End If

                    End If

                Next

                If contador < parcialesxmateria Then
                    lparciales_menos.Add(CStr(DT_Claves_Unicas.Rows(j)(0)))
                    hayParcialesMenos = True
                ElseIf contador > parcialesxmateria Then
                    lparciales_menos.Add(CStr(DT_Claves_Unicas.Rows(j)(0)))
                    hayParcialesMas = True
                End If

            Next

        Catch ex As Exception
            ' On an exception the list and hayParcialesMas keep whatever was gathered before the
            ' failure.
            Return "Ocurrió una excepción al realizar el cálculo del promedio."

        End Try

        If hayParcialesMenos = True _
          AndAlso hayParcialesMas = False Then
            ' The desktop text adds a question asking whether to average anyway; the web text
            ' stops at the warning.
            If esWeb = False Then
                Return "Existen Alumnos que NO tienen TODOS los PARCIALES." _
                & vbCrLf & vbCrLf & "¿ Desea, aún así, calcular el PROMEDIO ?"
            Else
                Return "Existen Alumnos que NO tienen TODOS los PARCIALES."
            End If
        ElseIf hayParcialesMas = True Then
            Return "Existen errores."
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Performs exactly the same scan and returns the same messages and list as
    ''' Checar_Numero_Parciales_Completos, so the same inputs give the same outputs.
    ''' </summary>
    Public Function Checar_Numero_Parciales_Completos2(ByVal DT_Parciales As DataTable, _
                                                         ByVal DT_Claves_Unicas As DataTable, _
                                                         ByVal parcialesxmateria As Short, _
                                                         ByRef hayParcialesMas As Boolean, _
                                                         ByRef lparciales_menos As ArrayList, _
                                                         ByVal esWeb As Boolean) As String

        Dim i As Short
        Dim j As Short
        Dim contador As Short = 0
        Dim hayParcialesMenos As Boolean = False
        hayParcialesMas = False

        lparciales_menos = New ArrayList

        Try
            'Parciales capturados por materia

            'Recoremos la tabla de las Claves Únicas
            For j = 0 To DT_Claves_Unicas.Rows.Count - 1

                'Ponemos el contador en 0 porque es nuevo para cada Cve. Única
                contador = 0

                'Recorrido de la tabla de ALUMNOS_CALIFICACIONES
                For i = 0 To DT_Parciales.Rows.Count - 1

                    'Para comparar con la Cve. Única
                    If DT_Parciales.Rows(i)("clave_unica") = DT_Claves_Unicas.Rows(j)(0) _
                       AndAlso DT_Parciales.Rows(i)("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL Then

                        'Para contar los parciales con calificacion
                        If DT_Parciales.Rows(i)("calificacion") IsNot DBNull.Value Then
                            If CStr(DT_Parciales.Rows(i)("calificacion")).Trim() <> "" Then
                                contador = contador + 1
                            End If
                        End If

                    End If

                Next

                ' Keys go into the same list whether they have too few or too many partials;
                ' hayParcialesMenos and hayParcialesMas tell the two apart.
                If contador < parcialesxmateria Then
                    lparciales_menos.Add(CStr(DT_Claves_Unicas.Rows(j)(0)))
                    hayParcialesMenos = True
                ElseIf contador > parcialesxmateria Then
                    lparciales_menos.Add(CStr(DT_Claves_Unicas.Rows(j)(0)))
                    hayParcialesMas = True
                End If

            Next

        Catch ex As Exception
            Return "Ocurrió una excepción al realizar el cálculo del promedio."

        End Try

        ' Too-few alone yields the incomplete message; any student with too many yields "Existen
        ' errores." even if others have too few.
        If hayParcialesMenos = True _
          AndAlso hayParcialesMas = False Then
            If esWeb = False Then
                Return "Existen Alumnos que NO tienen TODOS los PARCIALES." _
                & vbCrLf & vbCrLf & "¿ Desea, aún así, calcular el PROMEDIO ?"
            Else
                Return "Existen Alumnos que NO tienen TODOS los PARCIALES."
            End If
        ElseIf hayParcialesMas = True Then
            Return "Existen errores."
        Else
            Return ""
        End If

    End Function
#End Region

End Class
