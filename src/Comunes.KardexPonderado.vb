' Validates and weights exam grades, writes them to the kardex through the Actualiza_Kardex stored
' procedure, and checks partial-exam captures before an average is computed.
' Regresa_CalificacionxTipoExamen_Final picks the validation by exam type. Actualiza_Kardex_BD
' runs that validation, builds its own connection on each call and maps the procedure's first
' result cell through Regresa_Tipo_Insercion. Crea_lPonderaciones_Grupos_Periodo_Anterior builds a
' list of weighted grades per student, and Inserta_CalificacionesPonderadas_Kardex matches that
' list by clave_unica against an enrolment table and calls Actualiza_Kardex_BD for each match.
' ValidarPonderacionxNumeroParciales collects the weighted partial numbers that the partial checks
' take as lParcialesBuscar. Option Strict Off lets DataRow items be compared with numbers and
' strings, and passed as typed arguments, through implicit late-bound conversion.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports Calcular_No_Oportunidad

Partial Public Class Comunes

#Region "CONSTANTES_Comunes"
#End Region

    ''' <summary>
    ''' Returns the grade to store for one exam type and reports through the ByRef flags whether it
    ''' may be written. ORDINARIO, EXTRAORDINARIO, TITULO, REGULAR and PASANTIA hand a present grade
    ''' to ValidaCalificacionNormal or ValidaCalificacionSS, which decide the flags. Any other exam
    ''' type passes the grade through, and a missing grade yields "" in every branch.
    ''' </summary>
    Public Function Regresa_CalificacionxTipoExamen_Final(ByVal tipo_examen As TIPOSEXAMEN_MEDICINA, ByVal calificacion As String, _
                                                          ByRef es_valida As Boolean, ByRef insertar As Boolean, ByRef errore As String, ByVal facultad As String, _
                                                          ByVal banderaServicioSocial As Boolean, ByVal claveGrado As Char, _
                                                          Optional ByVal area_materia As Int16 = 10,
                                                          Optional ByVal nivel_servicio_social As Int16 = 20,
                                                          Optional ByVal nivel_materia As Int16 = 0,
                                                          Optional ByVal area_ss As Int16 = 5) As String
        Select Case tipo_examen
            Case TIPOSEXAMEN_MEDICINA.ORDINARIO
                If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing Then
                    ' Only the ordinary exam honours banderaServicioSocial. When it is set, both
                    ' branches use the social-service validation whatever the faculty.
                    If facultad = Comunes.MEDICINA AndAlso banderaServicioSocial Then

                        Return ValidaCalificacionSS(banderaServicioSocial, calificacion, insertar)

                    ElseIf banderaServicioSocial Then

                        Return ValidaCalificacionSS(banderaServicioSocial, calificacion, insertar)

                    Else

                        Return ValidaCalificacionNormal(facultad, calificacion, claveGrado, errore, es_valida)

                    End If
                Else
                    ' A missing grade is still marked for insertion, so Actualiza_Kardex_BD writes
                    ' an empty grade; the same holds for EXTRAORDINARIO, TITULO, REGULAR and
                    ' PASANTIA below. es_valida is left as the caller passed it.
                    insertar = True
                    Return ""
                End If
            Case TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO
                If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing Then
                    Return ValidaCalificacionNormal(facultad, calificacion, claveGrado, errore, es_valida)
                Else
                    insertar = True
                    Return ""
                End If
            Case TIPOSEXAMEN_MEDICINA.TITULO
                If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing Then
                    Return ValidaCalificacionNormal(facultad, calificacion, claveGrado, errore, es_valida)
                Else
                    insertar = True
                    Return ""
                End If
            Case TIPOSEXAMEN_MEDICINA.REGULAR
                If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing Then
                    Return ValidaCalificacionNormal(facultad, calificacion, claveGrado, errore, es_valida)
                Else
                    insertar = True
                    Return ""
                End If
            Case TIPOSEXAMEN_MEDICINA.PASANTIA
                If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing Then
                    Return ValidaCalificacionNormal(facultad, calificacion, claveGrado, errore, es_valida)
                Else
                    insertar = True
                    Return ""
                End If
            ' Any other exam type is stored without validation: a present grade is only trimmed,
            ' so " 8 " becomes "8". A missing grade clears insertar, and Actualiza_Kardex_BD,
            ' whose es_valida starts False, then returns NO_INSERTO without calling the database.
            Case Else
                If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing Then
                    insertar = True
                    Return calificacion.Trim
                Else
                    insertar = False
                    Return ""
                End If
        End Select

    End Function

    ' SOLO SI ES EXTRAORDINARIO
    Public Function Calificacion_ExtraOrdinaria_para_Bloquear(ByVal calificacion As String) As Boolean

        ' Returns True when an extraordinary grade should block the subject: "SD" or "NP" after
        ' trimming, a number below 6, or text that cannot become a Double. For example, "5.5"
        ' gives True, while "6" and "9" give False. "AB" throws in the conversion and the Catch
        ' gives True. A Nothing grade also ends in True, because Trim raises
        ' NullReferenceException inside the Try.
        Dim numeroCalificacion As Double = 0

        Try
            If calificacion.Trim = "SD" OrElse calificacion.Trim = "NP" Then
                Return True
            Else
                numeroCalificacion = CType(calificacion, Double)
                If numeroCalificacion < 6 Then
                    Return True  ' si es menor de 6
                End If
            End If
        Catch ex As Exception
            Return True  ' calificacion invalida
        End Try

        Return False   ' calificacion mayor o igual a 6

    End Function

    ' SOLO SI ES ORDIRIO (ORDINARIO o EXTRAORDINARIO 2)
    Public Function Calificacion_Ordinario_para_Bloquear(ByVal calificacion As String) As Boolean

        ' Applies the same rule as Calificacion_ExtraOrdinaria_para_Bloquear: "SD", "NP", a number
        ' below 6 or an unconvertible grade blocks, and 6 or more passes. The two are separate
        ' entry points, so a change to the rule has to be made in both if they are to agree.
        Dim numeroCalificacion As Double = 0

        Try
            If calificacion.Trim = "SD" OrElse calificacion.Trim = "NP" Then
                Return True
            Else
                numeroCalificacion = CType(calificacion, Double)
                If numeroCalificacion < 6 Then
                    Return True  ' si es menor de 6
                End If
            End If
        Catch ex As Exception
            Return True  ' calificacion invalida
        End Try

        Return False   ' calificacion mayor o igual a 6

    End Function

#Region "PONDERACION"

    ''' <summary>
    ''' Weights an extraordinary grade. A grade above calificacion_sin_ponderacion is kept; any
    ''' other grade is scaled by calificacion_ponderacion / calificacion_mayor. Both results are
    ''' formatted with two decimals. Example: grade "8", threshold 9, ponderacion "10" and mayor "8"
    ''' give 8 * 10 / 8 = 10, shown as 10.00, while grade "9.5" is returned as 9.50. A grade equal
    ''' to the threshold is scaled. Non-numeric strings make CType throw, and nothing here catches
    ''' it.
    ''' </summary>
    Public Function Aplicar_Ponderacion_Extra_Medicina(ByVal calificacion_mayor As String, ByVal calificacion As String, ByVal calificacion_ponderacion As String, ByVal calificacion_sin_ponderacion As Double) As String

        If CType(calificacion, Double) > calificacion_sin_ponderacion Then
            Return String.Format("{0:n2}", CType(calificacion, Double))
        Else
            Return String.Format("{0:n2}", CType(calificacion, Double) * CType(calificacion_ponderacion, Double) / CType(calificacion_mayor, Double))
        End If

    End Function

#End Region

#Region "Captura de Calificaciones Ponderadas"
    ''' <summary>
    ''' Builds one LISTA_PONDERADA per row of the DataSet's second table (index 1), holding
    ''' clave_unica, the raw grade and the weighted grade. The weighted value is the row grade
    ''' passed through Aplicar_Ponderacion, then Formatear_Calificacion_WEB, then
    ''' Redondea_Calificacion, in that order. The same error string is handed to
    ''' Redondea_Calificacion for every row.
    ''' </summary>
    Public Function Crea_lPonderaciones_Grupos_Periodo_Anterior(ByVal DS_CalificacionesAlumnos As DataSet, _
                                                                ByVal calificacion_ponderacion As String, _
                                                                ByVal facultad As String, ByVal obj_tipo_examen As Int16, _
                                                                ByVal ordinario As Boolean, ByVal calificacion_mayor As String, _
                                                                ByVal capturoCalificacion As String, ByVal claveGrado As String, _
                                                                ByRef errores As String) As ArrayList

        Dim lpon As New ArrayList
        Dim error_al_crear_lponderado As String = ""

        ' A Nothing DataSet, or one with no tables, skips the loop and yields an empty list,
        ' leaving errores untouched.
        If Not DS_CalificacionesAlumnos Is Nothing AndAlso Not DS_CalificacionesAlumnos.Tables.Count = 0 AndAlso Not DS_CalificacionesAlumnos.Tables(1) Is Nothing Then
            Dim y As Int16 = DS_CalificacionesAlumnos.Tables(1).Rows.Count - 1
            For i As Int16 = 0 To y
                lpon.Add(New LISTA_PONDERADA(DS_CalificacionesAlumnos.Tables(1).Rows(i).Item("clave_unica"), _
                                             DS_CalificacionesAlumnos.Tables(1).Rows(i).Item("calificacion"), _
                                             Redondea_Calificacion(Formatear_Calificacion_WEB _
                                                                       (Aplicar_Ponderacion(calificacion_mayor, _
                                                                                            DS_CalificacionesAlumnos.Tables(1).Rows(i).Item("calificacion"), _
                                                                                            calificacion_ponderacion), _
                                                                        facultad, _
                                                                        obj_tipo_examen, _
                                                                        ordinario, True), _
                                                                   error_al_crear_lponderado)))

            Next
        End If

        ' Any error text present after the loop discards the whole list: the caller gets Nothing
        ' and the text in errores, never a partly built list.
        If error_al_crear_lponderado = "" Then
            Return lpon
        Else
            errores = error_al_crear_lponderado
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes each weighted grade to the kardex. Every list entry is compared by clave_unica with
    ''' every row of DT_CalificacionesAlumnos, and each match goes to Actualiza_Kardex_BD with the
    ''' row's keys and the entry's ponderacion as the grade. A student with several rows gets one
    ''' call per row, and an entry with no matching row is skipped without an error line. The result
    ''' is True only when errores is still empty at the end, so text the caller already placed in
    ''' errores also yields False.
    ''' </summary>
    Public Function Inserta_CalificacionesPonderadas_Kardex(ByVal lponderacion As ArrayList, ByRef inserto_calificaciones As Boolean, ByVal objTipoExamen As TIPOSEXAMEN_MEDICINA, _
                                                            ByVal DT_CalificacionesAlumnos As DataTable, ByVal capturoCalificacion As String, ByVal claveGrado As String, _
                                                            ByVal facultad As String, ByRef errores As String, ByVal conexion As String) As Boolean

        Dim obj_resultado_insercion As TIPOS_INSERCION_CAL

        If Not lponderacion Is Nothing AndAlso lponderacion.Count > 0 Then

            For j As Int16 = 0 To lponderacion.Count - 1

                For i As Int16 = 0 To DT_CalificacionesAlumnos.Rows.Count - 1
                    If CType(lponderacion(j), LISTA_PONDERADA).clave_unica = DT_CalificacionesAlumnos.Rows(i).Item("clave_unica") Then

                        ' The exam type comes from each row's clave_tipo_examen column, not from
                        ' objTipoExamen, and banderaServicioSocial is passed as False.
                        ' id_modalidad_sd goes in as reg_adm, and CChar keeps only the first
                        ' character of claveGrado.
                        obj_resultado_insercion = Actualiza_Kardex_BD(DT_CalificacionesAlumnos.Rows(i).Item("clave_unica"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("clave_ciclo_escolar"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("periodo"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("clave_materia"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("clave_grupo"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("clave_tipo_examen"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("rpe_profesor"), _
                                                                      capturoCalificacion, _
                                                                      "", True, _
                                                                      CChar(claveGrado), facultad, _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("cve_plan_estudios"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("cve_carrera"), _
                                                                      DT_CalificacionesAlumnos.Rows(i).Item("generacion"), CType(lponderacion(j), LISTA_PONDERADA).ponderacion, _
                                                                      False, conexion, _
                                                                      CShort(DT_CalificacionesAlumnos.Rows(i).Item("id_modalidad_sd")))

                        
                        ' Only a status of ERROR or NO_INSERTO adds a "clave_unica: ciclo-periodo"
                        ' line. The errorr text from Actualiza_Kardex_BD goes to a temporary and
                        ' is not seen here.
                        If obj_resultado_insercion = Comunes.TIPOS_INSERCION_CAL.ERROR OrElse obj_resultado_insercion = Comunes.TIPOS_INSERCION_CAL.NO_INSERTO Then
                            errores &= DT_CalificacionesAlumnos.Rows(i).Item("clave_unica") & ": " & DT_CalificacionesAlumnos.Rows(i).Item("clave_ciclo_escolar") & "-" & DT_CalificacionesAlumnos.Rows(i).Item("periodo") & vbNewLine
                        End If

                    End If
                Next
            Next
        End If

        If errores = "" Then
            Return True
        Else
            Return False
        End If

    End Function
#End Region

#Region "Actualiza_Kardex_BD"
    ''' <summary>
    ''' Validates one grade and writes it through the Actualiza_Kardex stored procedure, returning a
    ''' TIPOS_INSERCION_CAL. calificacion_tmp is replaced by the value
    ''' Regresa_CalificacionxTipoExamen_Final returns, so the caller sees the form that was stored.
    ''' A new connection is built from cadena on each call and opened only when a write is
    ''' attempted.
    ''' </summary>
    Public Function Actualiza_Kardex_BD(ByVal clave_unica As String, ByVal clave_ciclo_escolar As String, ByVal periodo As String, _
                                        ByVal clave_materia As String, ByVal clave_grupo As String, ByVal tipo_examen As TIPOSEXAMEN_MEDICINA, _
                                         ByVal rpe_profesor As String, ByVal modifico As String, ByRef errorr As String, _
                                         ByVal ordinario As Boolean, ByVal claveGrado As Char, ByVal facultad As String, ByVal plan As Int16, _
                                         ByVal carrera As String, ByVal generacion As Int16, ByRef calificacion_tmp As String, _
                                         ByVal banderaServicioSocial As Boolean, ByVal cadena As String, ByVal reg_adm As Int16, _
                                         Optional ByVal area_materia As Int16 = 10, Optional ByVal nivel_servicio_social As Int16 = 20, _
                                         Optional ByVal nivel_materia As Int16 = 0, Optional ByVal area_ss As Int16 = 5) As TIPOS_INSERCION_CAL

        Dim conex As SqlClient.SqlConnection
        Dim doAdapter As SqlClient.SqlDataAdapter
        Dim DT_Actualizacion As DataTable = Nothing
        Dim es_valida As Boolean = False
        Dim inserto_calificacion As Boolean = False

        conex = New SqlClient.SqlConnection(cadena)

        doAdapter = New SqlClient.SqlDataAdapter("Actualiza_Kardex", conex)

        ' The literal "" for errore means validation messages never reach errorr. es_valida and
        ' inserto_calificacion both start False and are set only by the validator, so the
        ' procedure runs only when one of them comes back True.
        calificacion_tmp = Regresa_CalificacionxTipoExamen_Final(tipo_examen, calificacion_tmp, es_valida, inserto_calificacion, "", facultad, banderaServicioSocial, claveGrado, area_materia, nivel_servicio_social, nivel_materia, area_ss)

        If es_valida OrElse inserto_calificacion Then
            Try
                 
                ' Each parameter is declared with an explicit SQL type and size; @calif is
                ' CHAR(4). @edo_materia is derived from the validated grade and claveGrado by
                ' Regresa_EdoMateriaxCalificacion, so it always matches the grade being written.
                doAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                doAdapter.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
                doAdapter.SelectCommand.Parameters("@clave_unica").Value = clave_unica
                doAdapter.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
                doAdapter.SelectCommand.Parameters("@clave_materia").Value = clave_materia
                doAdapter.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
                doAdapter.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo
                doAdapter.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
                doAdapter.SelectCommand.Parameters("@ciclo").Value = clave_ciclo_escolar
                doAdapter.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
                doAdapter.SelectCommand.Parameters("@periodo").Value = periodo
                doAdapter.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 2)
                doAdapter.SelectCommand.Parameters("@tipo_examen").Value = tipo_examen
                doAdapter.SelectCommand.Parameters.Add("@calif", SqlDbType.Char, 4)
                doAdapter.SelectCommand.Parameters("@calif").Value = calificacion_tmp
                doAdapter.SelectCommand.Parameters.Add("@modifico", SqlDbType.Char, 50)
                doAdapter.SelectCommand.Parameters("@modifico").Value = modifico.Trim
                doAdapter.SelectCommand.Parameters.Add("@fecha_modificacion", SqlDbType.DateTime)
                ' The modification time comes from the clock of the calling process (Date.Now),
                ' not from the database server.
                doAdapter.SelectCommand.Parameters("@fecha_modificacion").Value = Date.Now
                doAdapter.SelectCommand.Parameters.Add("@edo_materia", SqlDbType.Char, 1)
                doAdapter.SelectCommand.Parameters("@edo_materia").Value = Regresa_EdoMateriaxCalificacion(calificacion_tmp, claveGrado)
                doAdapter.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
                doAdapter.SelectCommand.Parameters("@rpe_profesor").Value = rpe_profesor
                doAdapter.SelectCommand.Parameters.Add("@tipo_sd", SqlDbType.Int, 1)
                doAdapter.SelectCommand.Parameters("@tipo_sd").Value = reg_adm
                doAdapter.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
                doAdapter.SelectCommand.Parameters("@plan").Value = plan
                doAdapter.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
                doAdapter.SelectCommand.Parameters("@carrera").Value = carrera
                doAdapter.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
                doAdapter.SelectCommand.Parameters("@generacion").Value = generacion

                
                ' Fill executes the procedure and reads its result set. The connection is closed
                ' right after, so the early returns below leave nothing open.
                conex.Open()
                DT_Actualizacion = New DataTable
                doAdapter.Fill(DT_Actualizacion)
                doAdapter.Dispose()
                conex.Close()

                If Not DT_Actualizacion Is Nothing AndAlso DT_Actualizacion.Rows.Count > 0 Then

                    ' The first cell of the first row is the procedure's status. A value of 1 maps
                    ' to INSERTO_Y_EXISTE or SOLO_INSERTO through Regresa_Tipo_Insercion, and -1
                    ' maps to NO_INSERTO.
                    If DT_Actualizacion.Rows(0).Item(0) = 1 Then
                        Return Regresa_Tipo_Insercion(INSERCION.BIEN, calificacion_tmp)
                    ElseIf DT_Actualizacion.Rows(0).Item(0) = -1 Then
                        Return Regresa_Tipo_Insercion(INSERCION.MAL, calificacion_tmp)
                    End If

                End If
                errorr = "NO se pudo conectar al SERVIDOR"

            Catch ex As Exception
                errorr = ex.ToString
            End Try
            ' Reached after an exception or an unrecognised result; closes the connection when an
            ' exception left it open.
            If conex.State = ConnectionState.Open Then
                conex.Close()
            End If
            doAdapter.Dispose()
        Else
            ' A grade that is neither valid nor marked for insertion returns NO_INSERTO without
            ' touching the database, and errorr is not set.
            Return Regresa_Tipo_Insercion(INSERCION.MAL, calificacion_tmp)
        End If

        ' This is reached after an exception, an empty result, or a first cell other than 1 or -1.
        ' errorr holds the exception text from the Catch, or else the fixed message.
        Return Regresa_Tipo_Insercion(INSERCION.EXTRAMAL, calificacion_tmp)
    End Function
#End Region

    ''' <summary>
    ''' Maps the internal INSERCION outcome to TIPOS_INSERCION_CAL. BIEN splits on the stored grade:
    ''' "8" gives INSERTO_Y_EXISTE and "" gives SOLO_INSERTO; a Nothing grade equals "" under VB
    ''' string comparison, so it also gives SOLO_INSERTO. MAL gives NO_INSERTO, while EXTRAMAL and
    ''' any other value give ERROR.
    ''' </summary>
    Public Function Regresa_Tipo_Insercion(ByVal obj_insercion As INSERCION, ByVal calif As String) As TIPOS_INSERCION_CAL
        Select Case obj_insercion
            Case INSERCION.BIEN
                If calif <> "" Then
                    Return TIPOS_INSERCION_CAL.INSERTO_Y_EXISTE
                Else
                    Return TIPOS_INSERCION_CAL.SOLO_INSERTO 
                End If
            Case INSERCION.MAL
                Return TIPOS_INSERCION_CAL.NO_INSERTO
            Case INSERCION.EXTRAMAL
                Return TIPOS_INSERCION_CAL.ERROR
            Case Else
                Return TIPOS_INSERCION_CAL.ERROR
        End Select
    End Function

    ''' <summary>
    ''' Decides from the revalidation rows which subject keys a student's grade goes to. Rows of
    ''' other students are skipped, and the first row of this student that decides ends the scan.
    ''' Modality 6 with clave_materia_insertar equal to clave_materia_intermedia gives
    ''' {claveMateria, clave_materia_insertar}; any modality other than 5 or 6 gives {claveMateria}.
    ''' Modality 5 rows, and modality 6 rows with different keys, are passed over. If no row
    ''' decides, the list passed in is returned as it came, possibly Nothing.
    ''' </summary>
    Public Function ValidarRevalidacionMateria(ByVal DT_Revalidaciones As DataTable, ByVal lclave_materia_kardex As ArrayList, ByVal clave_unica As String, ByVal claveMateria As String) As ArrayList

        If Not DT_Revalidaciones Is Nothing AndAlso DT_Revalidaciones.Rows.Count > 0 Then
            For i As Int16 = 0 To DT_Revalidaciones.Rows.Count - 1
                If DT_Revalidaciones.Rows(i)("clave_unica") = clave_unica Then
                    ' sólo si es re3valiacion
                    If DT_Revalidaciones.Rows(i).Item("id_tipo_modalidad") = 6 Then
                        ' donde materia a insertar sea materia intermedia
                        If DT_Revalidaciones.Rows(i).Item("clave_materia_insertar") = DT_Revalidaciones.Rows(i).Item("clave_materia_intermedia") Then
                            ' The new list replaces only the local ByVal reference, so the
                            ' caller's list object is never modified; the result reaches the
                            ' caller only through the return value.
                            lclave_materia_kardex = New ArrayList
                            lclave_materia_kardex.Add(claveMateria)
                            lclave_materia_kardex.Add(DT_Revalidaciones.Rows(i).Item("clave_materia_insertar"))
                            Exit For
                        End If
                    ElseIf DT_Revalidaciones.Rows(i).Item("id_tipo_modalidad") <> 5 Then
                        lclave_materia_kardex = New ArrayList
                        lclave_materia_kardex.Add(claveMateria)
                        Exit For
                    End If
                End If
            Next
        End If

        Return lclave_materia_kardex

    End Function

    ''' <summary>
    ''' Resolves the subject list for one student's grade. The revalidation table is tried first,
    ''' and only when it yields no list does the lookup fall back to
    ''' Regresa_Lista_Materias_Revalidadas3. Because the list starts as Nothing, a scan that decides
    ''' nothing always reaches the fallback.
    ''' </summary>
    Public Function Regresa_Lista_Materias_Revalidadas_F(ByVal DT_INSCRIP_REV As DataTable, ByVal claveUnica As String, _
                                                            ByVal claveMateria As String, ByVal claveGrupo As String, _
                                                            ByVal cadena As String, _
                                                            ByVal ciclo As String, ByVal periodo As String, _
                                                            ByVal PlanMateria As Int16, _
                                                            ByVal carreraMateria As String, ByVal rpe As Int32, _
                                                            ByVal tipoExamen As Int16, ByVal PlanAlumno As String, _
                                                            ByVal carreraAlumno As String, _
                                                            ByVal generacion As Int16) As ArrayList
        Dim Lista_Materias As ArrayList = Nothing

        Lista_Materias = ValidarRevalidacionMateria(DT_INSCRIP_REV, Lista_Materias, claveUnica, claveMateria)

        If Lista_Materias Is Nothing OrElse Lista_Materias.Count = 0 Then

            ' The fallback receives rpe converted to a string and empty strings in four argument
            ' slots. It gets the subject's plan and career separately from the student's plan and
            ' career.
            Lista_Materias = Regresa_Lista_Materias_Revalidadas3 _
            (claveMateria, claveGrupo, _
             cadena, "", _
             ciclo, periodo, PlanMateria, _
             carreraMateria, CStr(rpe), tipoExamen, _
             "", "", "", PlanAlumno, carreraAlumno, claveUnica, generacion)

        End If

        Return Lista_Materias

    End Function

#Region "Captura_Calificaciones_Ponderadas_Medicina"

    ''' <summary>
    ''' Checks, for each weighted partial in lParcialesBuscar, that DT_Parciales has a row for that
    ''' numero_parcial whose capturados covers all students except the allowed morosos. Each missing
    ''' partial adds a message to lparciales_menos, and the return value is "" unless an exception
    ''' occurs, so callers must inspect the list. hayParcialesMas is reset here and never set.
    ''' Example: 30 students and morosos 2 need capturados of at least 28; a count of 27 for partial
    ''' 1 adds the message ending in ": 1".
    ''' </summary>
    Public Function Checar_Numero_Parciales_CompletosXParcialesPonderados(ByVal DT_Parciales As DataTable, ByVal DT_Claves_Unicas As DataTable, _
                                                    ByRef hayParcialesMas As Boolean, _
                                                    ByRef lparciales_menos As ArrayList, ByVal lParcialesBuscar As ArrayList, ByVal morosos As Int16) As String


        hayParcialesMas = False
        lparciales_menos = New ArrayList

        Try

            Dim numeroTotalAlumnos As Int32 = DT_Claves_Unicas.Rows.Count
            Dim esta As Boolean = False

            For j As Int16 = 0 To lParcialesBuscar.Count - 1
                esta = False
                For i As Int16 = 0 To DT_Parciales.Rows.Count - 1
                    If DT_Parciales.Rows(i)("numero_parcial") = lParcialesBuscar(j) AndAlso DT_Parciales.Rows(i)("capturados") >= (numeroTotalAlumnos - morosos) Then
                        esta = True
                        Exit For
                    End If
                Next
                If Not esta Then lparciales_menos.Add("Es necesario tener capturados todas las calificaciones del parcial: " + CStr(lParcialesBuscar(j)))
            Next

        Catch ex As Exception
            ' The list keeps the messages added before the exception plus this one, and the same
            ' text is returned.
            lparciales_menos.Add("Ocurrió una excepción al realizar el cálculo del promedio")
            Return "Ocurrió una excepción al realizar el cálculo del promedio."
        End Try
       
        Return ""

    End Function

    ''' <summary>
    ''' Checks that each student has exactly one non-blank PARCIAL grade for each weighted partial.
    ''' It first calls tieneCalificacionesCapturadasdeParcialesNoPonderados; when that reports
    ''' grades outside the weighting, hayParcialesMas is set and its message is returned without
    ''' counting. Otherwise each student's matching rows are counted against lParcialesBuscar.Count.
    ''' Students with fewer or more are listed by clave_unica in lparciales_menos.
    ''' </summary>
    Public Function Checar_Numero_Parciales_CompletosXParcialesPonderados2(ByVal DT_Parciales As DataTable, ByVal DT_Claves_Unicas As DataTable, ByVal parcialesxmateria As Int16, _
                                                                    ByRef hayParcialesMas As Boolean, ByRef lparciales_menos As ArrayList, _
                                                                    ByVal esWeb As Boolean, ByVal lParcialesBuscar As ArrayList) As String


        Dim contador_parciales As Int16 = 0
        Dim hayParcialesMenos As Boolean = False
        Dim msg_error As String

        hayParcialesMas = False
        lparciales_menos = New ArrayList

        msg_error = tieneCalificacionesCapturadasdeParcialesNoPonderados(DT_Parciales, lParcialesBuscar)
        If msg_error = "" Then

            Try

                For i As Int16 = 0 To DT_Claves_Unicas.Rows.Count - 1
                    contador_parciales = 0
                    For j As Int16 = 0 To lParcialesBuscar.Count - 1
                        For k As Int16 = 0 To DT_Parciales.Rows.Count - 1
                            ' Example: with partials {1, 2}, a student graded only in partial 1
                            ' counts 1 and is listed as having fewer. A student with two graded
                            ' rows for partial 1 and one for 2 counts 3 and sets hayParcialesMas.
                            If DT_Parciales.Rows(k).Item("clave_unica") = DT_Claves_Unicas.Rows(i)(0) AndAlso DT_Parciales.Rows(k).Item("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL AndAlso DT_Parciales.Rows(k).Item("numero_parcial") = lParcialesBuscar(j) Then
                                If Not DT_Parciales.Rows(k).Item("calificacion") Is DBNull.Value AndAlso CStr(DT_Parciales.Rows(k).Item("calificacion")).Trim <> "" Then
                                    contador_parciales += 1
                                End If
                            End If
                        Next
                    Next

                    If contador_parciales = lParcialesBuscar.Count Then
                        ' no tiene ya que preocuparse
                        Continue For
                    ElseIf contador_parciales < lParcialesBuscar.Count Then
                        lparciales_menos.Add(CStr(DT_Claves_Unicas.Rows(i)(0)))
                        hayParcialesMenos = True
                    ElseIf contador_parciales > lParcialesBuscar.Count Then
                        lparciales_menos.Add(CStr(DT_Claves_Unicas.Rows(i)(0)))
                        hayParcialesMas = True
                    End If

                Next


            Catch ex As Exception
                Return "Ocurrió una excepción al realizar el cálculo del promedio."
            End Try
        Else
            hayParcialesMas = True
        End If

        ' Only a shortfall produces the warning: desktop callers get a question about computing
        ' the average anyway, and web callers get a plain statement. When any student has extra
        ' grades, msg_error is returned, which is "" on the counting path, so the caller must read
        ' hayParcialesMas and lparciales_menos.
        If hayParcialesMenos AndAlso Not hayParcialesMas Then
            If Not esWeb Then
                Return "Existen Alumnos que NO tienen TODOS los PARCIALES." & vbNewLine & vbNewLine & "¿ Desea, aún así, calcular el PROMEDIO ?"
            Else
                Return "Existen Alumnos que NO tienen TODOS los PARCIALES."
            End If
        ElseIf hayParcialesMas Then
            Return msg_error
        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Returns the message at the first row of DT_Parciales that fails the rule, and "" when all
    ''' rows pass or the table is empty. A row passes only if it is a PARCIAL, its numero_parcial is
    ''' in lParcialesBuscar and its grade is non-null and non-blank. So a blank weighted grade, or a
    ''' row of another exam type, also triggers the message.
    ''' </summary>
    Public Function tieneCalificacionesCapturadasdeParcialesNoPonderados(ByVal DT_Parciales As DataTable, ByVal lParcialesBuscar As ArrayList) As String
        Dim parcialBuscado As Boolean = False
        Dim numeroParcial As Int16

        For i As Int16 = 0 To DT_Parciales.Rows.Count - 1
            numeroParcial = DT_Parciales.Rows(i).Item("numero_parcial")
            parcialBuscado = False
            For j As Int16 = 0 To lParcialesBuscar.Count - 1
                If DT_Parciales.Rows(i).Item("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL AndAlso DT_Parciales.Rows(i).Item("numero_parcial") = lParcialesBuscar(j) Then
                    If Not DT_Parciales.Rows(i).Item("calificacion") Is DBNull.Value AndAlso CStr(DT_Parciales.Rows(i).Item("calificacion")).Trim <> "" Then
                        parcialBuscado = True
                        Exit For
                    End If
                End If
            Next
            If Not parcialBuscado Then
                Return "Existen Alumnos Con Calificaciones de Parciales, que no fueron Contempladas en la Ponderación"
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Appends the numero_parcial of every row of the first table with a non-zero ponderacion to
    ''' lParcialesBuscar, and reports those absent from the third table (index 2). The list must
    ''' already exist and is not cleared, and a partial missing from table 2 is still added.
    ''' Example: weights 50, 0 and 50 for partials 1, 2 and 3, with only partial 1 in table 2, give
    ''' the list {1, 3} and "No encontró parcial: 3". A further missing partial is appended after a
    ''' comma.
    ''' </summary>
    Public Function ValidarPonderacionxNumeroParciales(ByVal DS_Ponderaciones_LOCAL As DataSet, ByRef lParcialesBuscar As ArrayList) As String

        Dim error_ponderacion As String = ""

        Try
            Dim encontro As Boolean = False
            For i As Int16 = 0 To DS_Ponderaciones_LOCAL.Tables(0).Rows.Count - 1
                ' ponderacion 0 no deberia existir

                If DS_Ponderaciones_LOCAL.Tables(0).Rows(i)("ponderacion") <> 0 Then
                    encontro = False
                    For j As Int16 = 0 To DS_Ponderaciones_LOCAL.Tables(2).Rows.Count - 1
                        If DS_Ponderaciones_LOCAL.Tables(0).Rows(i)("numero_parcial") = DS_Ponderaciones_LOCAL.Tables(2).Rows(j)("numero_parcial") Then
                            encontro = True
                            Exit For
                        End If
                    Next
                    If Not encontro Then
                        If error_ponderacion = "" Then
                            error_ponderacion = "No encontró parcial: " & CStr(DS_Ponderaciones_LOCAL.Tables(0).Rows(i)("numero_parcial"))
                        Else
                            error_ponderacion = error_ponderacion & ", " & CStr(DS_Ponderaciones_LOCAL.Tables(0).Rows(i)("numero_parcial"))
                        End If
                    End If
                    lParcialesBuscar.Add(DS_Ponderaciones_LOCAL.Tables(0).Rows(i)("numero_parcial"))
                End If

            Next

        Catch ex As Exception
        End Try

        ' The empty Catch swallows any exception, such as a missing table, so the returned message
        ' and the list hold only what was built before it.
        Return error_ponderacion

    End Function


#End Region


End Class
