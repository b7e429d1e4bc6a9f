' Builds the grade-capture rows for the DERECHO and MEDICINA faculties and settles the weighting
' of annual subjects against the earlier semester.
' Busca_Faltas_Calificaciones_ParcialesxClaveUnica2 walks a table of partial grades and
' accumulates calificaciones, contador_calif and contador_lit into ByRef variables. Those are the
' values ValidaCasosOrdinario_DERECHO2, CasoFinal_Busca_Calificaciones_DERECHO and
' Regresa_Tipo_SDxSumaCalificaciones_DERECHO take as input. Those methods then write a grade or
' "SD" plus a reg_adm type, by column name when esWeb is False and into column 0 of renglon and
' renglonRA when it is True. VerificaCasoPonderacionAnual_y_RegresaCalificacionCicloAnterior calls
' Regresa_Calificacion_Mayor_Valida, which calls Consulta_Calificaciones_x_TipoExamen_BD, and the
' string codes "-1", "-2" and "0.0" carry each outcome back up. The class keeps no fields here, so
' all state moves through parameters and ByRef arguments.
Partial Public Class Comunes


    ''' <summary>
    ''' Decides what goes into the grade cell and the reg_adm cell for one student. The kardex grade
    ''' is copied only when every exam is counted (or Es_Parcial holds) and the exam type is
    ''' ORDINARIO. Every other path writes "SD" plus an SD type computed from the sum of partial
    ''' grades.
    ''' </summary>
    Public Sub ValidaCasosOrdinario_DERECHO2(ByVal contador_calif As Int16, ByVal num_examenes As Int16, ByVal ordinario As Boolean, ByVal contador_lit As Int16, ByVal calificaciones As Double, ByVal rowKardex As DataRow,
                                    ByVal facultad As String, ByVal claveGrado As Char, ByVal esWeb As Boolean, ByRef renglon As DataRow, ByRef renglonRA As DataRow, ByVal clavePlanEstudios As Int16, ByVal claveCarrera As String)

        ' When the counts differ and Es_Parcial is false, control drops to the outer Else, which
        ' handles the row the same way as the extraordinary branch below.
        If contador_calif = num_examenes OrElse Es_Parcial(ordinario) Then
            If Valida_Tipo_Examen_Derecho2(contador_lit, calificaciones, clavePlanEstudios) = Comunes.TIPO_EXAM.ORDINARIO OrElse Es_Parcial(ordinario) Then
                ' The kardex value is trimmed and upper-cased before the comparison, so " sd "
                ' also counts as SD.
                If rowKardex("calificacion").ToString().Trim().ToUpper() = "SD" Then
                    ' Si es la calificacion de SD , tambien se valida que el parcial sea el ordinario
                    If facultad = Comunes.DERECHO OrElse facultad = Comunes.MEDICINA Then
                        ' This second type check only matters when the outer If passed through
                        ' Es_Parcial: a true ORDINARIO blanks both the grade and the RA cell.
                        If Valida_Tipo_Examen_Derecho2(contador_lit, calificaciones, clavePlanEstudios) = Comunes.TIPO_EXAM.ORDINARIO Then
                            ' Empty strings are written rather than leaving the cells untouched,
                            ' so a value left from an earlier pass is cleared.
                            AsignaCalificacion_Doble_DERECHO(renglon, esWeb, "", renglonRA, "", ordinario)
                        Else
                            ' Para lo s caso de Derecho, porque traen doble captura
                            AsignaCalificacion_Doble_DERECHO(renglon, esWeb, rowKardex("calificacion"), renglonRA, Regresa_TipoSDxCalificacion(rowKardex("calificacion"), If(rowKardex("id_modalidad_sd") Is DBNull.Value, Nothing, Regresa_CadenaTipoSD(CType(rowKardex("id_modalidad_sd"), Int16)))), ordinario)
                            ' The RA is written again because AsignaCalificacion_Doble_DERECHO
                            ' only sets it when ordinario is True and renglonRA is not Nothing,
                            ' and off the web it writes to renglonRA rather than renglon.
                            AsignaRA_Solo_DERECHO(renglon, esWeb, Regresa_TipoSDxCalificacion(rowKardex("calificacion"), If(rowKardex("id_modalidad_sd") Is DBNull.Value, Nothing, Regresa_CadenaTipoSD(CType(rowKardex("id_modalidad_sd"), Int16)))), renglonRA) ' Trata de un caso de derecho, por eso se pone manualmente esta informacion
                        End If
                    End If
                Else
                    ' A numeric or literal kardex grade is copied as is; only DERECHO and MEDICINA
                    ' also get a reg_adm type derived from that grade and the SD modality.
                    If Not esWeb Then
                        renglon("ordinario") = rowKardex("calificacion")
                        If (facultad = Comunes.DERECHO Or facultad = Comunes.MEDICINA) Then
                            renglon("reg_adm") = Regresa_TipoSDxCalificacion(rowKardex("calificacion"), If(rowKardex("id_modalidad_sd") Is DBNull.Value, Nothing, Regresa_CadenaTipoSD(CType(rowKardex("id_modalidad_sd"), Int16))))
                        End If
                    Else
                        ' On the web path the grade and the RA live in two separate rows, each
                        ' using column 0.
                        renglon(0) = rowKardex("calificacion")
                        If (facultad = Comunes.DERECHO Or facultad = Comunes.MEDICINA) Then
                            renglonRA(0) = Regresa_TipoSDxCalificacion(rowKardex("calificacion"), If(rowKardex("id_modalidad_sd") Is DBNull.Value, Nothing, Regresa_CadenaTipoSD(CType(rowKardex("id_modalidad_sd"), Int16))))
                        End If
                    End If
                End If
            Else
                ' No son examenes ordinarios, son los exma extra ordinarios

                If facultad = Comunes.DERECHO Then
                    ' Coloca la SD solo para los exmenes de licenciatura
                    If claveGrado = "L"c Then
                        ' With claveGrado "L", a DERECHO row gets "SD" here; any other grade
                        ' letter leaves the cell unchanged.
                        AsignaCalificacion_Solo_DERECHO(renglon, esWeb, "SD")
                    End If
                Else
                    ' Coloca la SD para cualquier nivel
                    AsignaCalificacion_Solo_DERECHO(renglon, esWeb, "SD")
                End If

                ' A DERECHO row with grado "M" gets neither the SD nor the RA, and a faculty other
                ' than DERECHO or MEDICINA gets the SD but no RA.
                If (facultad = Comunes.DERECHO AndAlso claveGrado = "L"c) OrElse facultad = Comunes.MEDICINA Then
                    ' The TIPO_SD enum passes into a String parameter, so AsignaRA_Solo_DERECHO
                    ' receives its numeric value as text, for example the number of EE for a sum
                    ' of 16.
                    AsignaRA_Solo_DERECHO(renglon, esWeb, Regresa_Tipo_SDxSumaCalificaciones_DERECHO(contador_lit, calificaciones, clavePlanEstudios), renglonRA)
                End If
            End If
        Else

            ' No son examenes ordinarios, son los exma extra ordinarios
            If facultad = Comunes.DERECHO Then
                ' Coloca la SD solo para los exmenes de licenciatura
                If claveGrado = "L"c Then
                    ' Same rule as the extraordinary branch above: not every exam was counted, so
                    ' the student cannot get an ordinary grade.
                    AsignaCalificacion_Solo_DERECHO(renglon, esWeb, "SD")
                End If
            Else
                ' Coloca la SD para cualquier nivel
                AsignaCalificacion_Solo_DERECHO(renglon, esWeb, "SD")
            End If

            ' A DERECHO row with grado "M" gets neither the SD nor the RA, and a faculty other
            ' than DERECHO or MEDICINA gets the SD but no RA.
            If (facultad = Comunes.DERECHO AndAlso claveGrado = "L"c) OrElse facultad = Comunes.MEDICINA Then
                AsignaRA_Solo_DERECHO(renglon, esWeb, Regresa_Tipo_SDxSumaCalificaciones_DERECHO(contador_lit, calificaciones, clavePlanEstudios), renglonRA)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes only the grade cell: the "ordinario" column off the web, column 0 on the web.
    ''' </summary>
    Private Sub AsignaCalificacion_Solo_DERECHO(ByRef renglon As DataRow, ByVal esWeb As Boolean, ByVal calificacion As String)
        If Not esWeb Then
            renglon("ordinario") = calificacion
        Else
            renglon(0) = calificacion
        End If
    End Sub
    ''' <summary>
    ''' Writes the reg_adm cell. Off the web, a numeric RA such as "2" is turned into its SD text by
    ''' Regresa_CadenaTipoSD. Non-numeric text makes the conversion throw, and then it is stored
    ''' unchanged.
    ''' </summary>
    Private Sub AsignaRA_Solo_DERECHO(ByRef renglon As DataRow, ByVal esWeb As Boolean, ByVal RA As String, ByRef renglonRA As DataRow)
        Dim valor As Double
        If Not esWeb Then
            Try
                ' valor is only a probe: if RA is not numeric, this line throws before the Int16
                ' conversion runs, so RA keeps its text.
                valor = CType(RA, Double)
                RA = Regresa_CadenaTipoSD(CType(RA, Int16))
            Catch ex As Exception

            End Try
            renglon("reg_adm") = RA
        Else
            ' On the web there is no Try, so RA must hold a number; text that cannot become an
            ' Int16 throws to the caller.
            renglonRA(0) = Regresa_CadenaTipoSD(CType(RA, Int16))
        End If
    End Sub
    ''' <summary>
    ''' Writes the grade, and writes the RA only for ordinary captures when renglonRA exists. For
    ''' extraordinary captures the RA already in the row is left alone.
    ''' </summary>
    Private Sub AsignaCalificacion_Doble_DERECHO(ByRef renglon As DataRow, ByVal esWeb As Boolean, ByVal calificacion As String, ByRef renglonRA As DataRow, RA As String, ByVal ordinario As Boolean)
        If Not esWeb Then
            renglon("ordinario") = calificacion
            ' Esta validacin es de la captura de los ordinarios, en el caso de los extras ya se lleva capturada la calificacion
            If ordinario Then
                ' Off the web the RA goes to renglonRA's "reg_adm" column, not renglon's, so the
                ' caller must pass the row that holds that column.
                If renglonRA IsNot Nothing Then
                    renglonRA("reg_adm") = RA
                End If
            End If
        Else
            renglon(0) = calificacion
            ' Esta validacin es de la captura de los ordinarios, en el caso de los extras ya se lleva capturada la calificacion
            If ordinario Then
                If renglonRA IsNot Nothing Then
                    renglonRA(0) = RA
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns the summed partial grades and the count of literal grades into an SD type. Example: no
    ''' literals and a sum of 16.5 give EE; no literals and 20 give EO; one literal and 14 give ET;
    ''' two or more literals give RM whatever the sum.
    ''' </summary>
    Private Function Regresa_Tipo_SDxSumaCalificaciones_DERECHO(ByVal contador_lit As Int16, ByVal calificaciones As Double, ByVal clavePlanEstudios As Int16) As Comunes.TIPO_SD
        Dim tipo_sd As Comunes.TIPO_SD

        ' Plans before 2016 and from 2016 on currently run through identical thresholds.
        If clavePlanEstudios < 2016 Then
            ' With no literals, a sum above 30 or below 0 matches no range, and a negative
            ' contador_lit matches no branch. In those cases tipo_sd keeps the enum's default zero
            ' value.
            If contador_lit = 0 Then
                If calificaciones >= 18.0 AndAlso calificaciones <= 30.0 Then
                    tipo_sd = Comunes.TIPO_SD.EO
                ElseIf calificaciones >= 15.0 AndAlso calificaciones < 18.0 Then
                    tipo_sd = Comunes.TIPO_SD.EE
                ElseIf calificaciones >= 0.0 AndAlso calificaciones < 15.0 Then
                    tipo_sd = Comunes.TIPO_SD.ET
                End If
            ElseIf contador_lit = 1 Then
                If calificaciones >= 15.0 Then
                    tipo_sd = Comunes.TIPO_SD.EE
                ElseIf calificaciones < 15.0 Then
                    tipo_sd = Comunes.TIPO_SD.ET
                End If
            ElseIf contador_lit > 1 Then
                tipo_sd = Comunes.TIPO_SD.RM
            End If
        Else
            If contador_lit = 0 Then
                If calificaciones >= 18.0 AndAlso calificaciones <= 30.0 Then
                    tipo_sd = Comunes.TIPO_SD.EO
                ElseIf calificaciones >= 15.0 AndAlso calificaciones < 18.0 Then
                    tipo_sd = Comunes.TIPO_SD.EE
                ElseIf calificaciones >= 0.0 AndAlso calificaciones < 15.0 Then
                    tipo_sd = Comunes.TIPO_SD.ET
                End If
            ElseIf contador_lit = 1 Then
                If calificaciones >= 15.0 Then
                    tipo_sd = Comunes.TIPO_SD.EE
                ElseIf calificaciones < 15.0 Then
                    tipo_sd = Comunes.TIPO_SD.ET
                End If
            ElseIf contador_lit > 1 Then
                tipo_sd = Comunes.TIPO_SD.RM
            End If
        End If

        ' When no range matched, the returned value is whatever TIPO_SD member has the value zero.
        Return tipo_sd
    End Function

    ''' <summary>
    ''' Runs only when every exam has been counted. An ORDINARIO result leaves both rows untouched;
    ''' any other type writes "SD" plus an RA of EE for EXT, ET for TIT, or RM for everything else.
    ''' </summary>
    Public Sub CasoFinal_Busca_Calificaciones_DERECHO(ByVal contador_calif As Int16, ByVal num_examenes As Int16, ByVal contador_lit As Int16, ByVal calificaciones As Double, ByVal esWeb As Boolean, ByRef renglon As DataRow, ByRef renglonRA As DataRow, ByVal clavePlanEstudios As Int16)
        Dim tipo_examen As Comunes.TIPO_EXAM

        If contador_calif = num_examenes Then
            tipo_examen = Valida_Tipo_Examen_Derecho2(contador_lit, calificaciones, clavePlanEstudios)
            ' The empty Then branch is intentional in effect: an ordinary result keeps whatever
            ' grade is already in the row.
            If tipo_examen = Comunes.TIPO_EXAM.ORDINARIO Then
            Else
                If Not esWeb Then
                    renglon("ordinario") = "SD"
                    If tipo_examen = Comunes.TIPO_EXAM.EXT Then
                        renglon("reg_adm") = Comunes.TIPO_SD.EE
                    ElseIf tipo_examen = Comunes.TIPO_EXAM.TIT Then
                        renglon("reg_adm") = Comunes.TIPO_SD.ET
                    ElseIf tipo_examen = Comunes.TIPO_EXAM.REG OrElse tipo_examen = Comunes.TIPO_EXAM.DER Then
                        renglon("reg_adm") = Comunes.TIPO_SD.RM
                    Else
                        ' Any exam type other than ORDINARIO, EXT or TIT, including REG and DER,
                        ' ends up as RM.
                        renglon("reg_adm") = Comunes.TIPO_SD.RM
                    End If
                Else
                    renglon(0) = "SD"
                    If tipo_examen = Comunes.TIPO_EXAM.EXT Then
                        renglonRA(0) = Comunes.TIPO_SD.EE
                    ElseIf tipo_examen = Comunes.TIPO_EXAM.TIT Then
                        renglonRA(0) = Comunes.TIPO_SD.ET
                    ElseIf tipo_examen = Comunes.TIPO_EXAM.REG OrElse tipo_examen = Comunes.TIPO_EXAM.DER Then
                        renglonRA(0) = Comunes.TIPO_SD.RM
                    Else
                        renglonRA(0) = Comunes.TIPO_SD.RM
                    End If
                End If
            End If
        Else
            ' When the counts differ, both branches are empty, so nothing is written.
            If Not esWeb Then
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans DT_Parciales for rows of type PARCIAL with this clave_unica, copying each grade and
    ''' absence count into "parcial_N" and "faltas_parcial_N" (off the web only). For DERECHO it
    ''' also adds each grade into the ByRef totals. The totals add to what the caller passed in, so
    ''' the caller must zero them first.
    ''' </summary>
    Public Function Busca_Faltas_Calificaciones_ParcialesxClaveUnica2(ByVal DT_Parciales As DataTable, ByVal clave_unica As String, ByVal renglon As DataRow, ByVal obj_tipo_examen As Comunes.TIPOSEXAMEN_MEDICINA _
        , ByRef existen_calificaciones As Boolean, ByRef calificaciones As Double, ByRef contador_calif As Int16, ByRef contador_lit As Int16, ByVal facultad As String, _
        ByVal ordinario As Boolean, ByVal esWeb As Boolean, ByRef [Error] As String, ByVal clavePlanEstudios As Int16, ByVal claveCarrera As String) As DataRow

        Dim contador_num, contador_error As Int16
        Dim numero_parcial As Int16

        contador_num = 0
        contador_error = 0
        numero_parcial = 0
        Try

            If Not DT_Parciales Is Nothing Then
                If DT_Parciales.Rows.Count > 0 Then
                    ' Rows for other students or other exam types are skipped, so the order of
                    ' DT_Parciales does not matter.
                    For index = 0 To CType(DT_Parciales.Rows.Count - 1, Int16)
                        If (DT_Parciales.Rows(index)("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL AndAlso DT_Parciales.Rows(index)("clave_unica") = clave_unica) Then
                            numero_parcial = DT_Parciales.Rows(index)("numero_parcial")
                            If facultad = Comunes.DERECHO Then
                                ' contador_lit and contador_calif feed the later classification:
                                ' literal grades add to contador_lit, and each DERECHO partial
                                ' adds one to contador_calif.
                                calificaciones = calificaciones + Acumula_Tipo_Calificacion(DT_Parciales.Rows(index)("calificacion").ToString(), contador_lit, contador_num, contador_error)
                                contador_calif = contador_calif + 1
                            End If

                            If Not esWeb Then
                                ' The column name comes from numero_parcial, so partial 2 fills
                                ' "parcial_2" and "faltas_parcial_2"; renglon must already have
                                ' those columns.
                                renglon("parcial_" + numero_parcial.ToString) = DT_Parciales.Rows(index)("calificacion")
                                renglon("faltas_parcial_" + numero_parcial.ToString) = DT_Parciales.Rows(index)("numero_faltas")
                            End If

                            ' Valida si la calificacion extra ordinaria tambien fue capturada en el sistema, para poder validar que falta la captura de la calificaicon ordinaria
                            If CType(obj_tipo_examen, Int16) = numero_parcial AndAlso ordinario = False Then
                                ' existen_calificaciones only turns True on an extraordinary
                                ' capture where the exam code's numeric value equals a partial
                                ' number found in the table; it is never reset to False here.
                                existen_calificaciones = True
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' An exception stops the scan part way, but totals and cells already written stay as
            ' they are; callers detect failure only through [Error].
            [Error] = "Error al buscar calificaciones"
        End Try

        ' The returned row is the same object that was passed in.
        Return renglon
    End Function
    ''' <summary>
    ''' Returns 1 without touching the database unless tipo_examen is 1 or 4 and the capture is
    ''' ordinary. For those, DERECHO reaches the database only when ValidaCarreras_DERECHO_2019
    ''' accepts the plan and career.
    ''' </summary>
    Public Function Regresa_Resultado_Consulta_ExamenPublicado(ByVal tipo_examen As Int16, ByVal ordinario As Boolean, ByVal facultad As String, ByVal lclave_materia_kardex_ponderacion As ArrayList, ByVal clave_materia As String, ByVal clave_grupo As String, ByVal rpe_profesor As String, ByVal ciclo_escolar As String _
        , ByVal periodo As String, ByRef mensaje As String, ByVal cadena As String, ByVal clavePlanEstudios As Int16, ByVal claveCarrera As String) As Int16

        Dim resultado_consulta As Int16
        resultado_consulta = 0

        If tipo_examen = 1 OrElse tipo_examen = 4 Then

            If ordinario Then
                If facultad <> Comunes.DERECHO Then

                    resultado_consulta = Consulta_ExamenPublicado_BD(clave_materia, lclave_materia_kardex_ponderacion, clave_grupo, rpe_profesor, ciclo_escolar, periodo, tipo_examen, ordinario, mensaje, New SqlClient.SqlConnection(cadena))
                Else
                    ' Si es DERECHO no habilita extras

                    ' Si es DERECHO NO 2019 No habilita extras porque se ponderan con la calificacin ordinaria y no con las calificaciones extras
                    If facultad = Comunes.DERECHO AndAlso ValidaCarreras_DERECHO_2019(clavePlanEstudios, claveCarrera) Then
                        ' The database check runs on a new SqlConnection built from cadena for
                        ' this call.
                        resultado_consulta = Consulta_ExamenPublicado_BD(clave_materia, lclave_materia_kardex_ponderacion, clave_grupo, rpe_profesor, ciclo_escolar, periodo, tipo_examen, ordinario, mensaje, New SqlClient.SqlConnection(cadena))
                    Else
                        ' DERECHO careers that fail the 2019 check skip the database and take the
                        ' same result as non-ordinary captures.
                        resultado_consulta = 1
                    End If
                End If
            Else
                resultado_consulta = 1
            End If
        Else
            resultado_consulta = 1
        End If

        Return resultado_consulta
    End Function
    ''' <summary>
    ''' Loads the per-partial weights for this group and teacher and updates obj_caso_ponderacion
    ''' from the result. With no alternate subject keys it queries clave_materia alone. Otherwise it
    ''' tries each key in the list.
    ''' </summary>
    Public Function Preparar_Objetos_Siguiente_Pagina(ByVal lclave_materia_kardex_ponderacion As ArrayList, ByVal clave_materia As String, _
    ByVal clave_grupo As String, ByVal rpe_profesor As String, ByVal ciclo_escolar As String, ByVal periodo As String, ByRef mensaje As String, ByVal cadena As String, ByRef obj_caso_ponderacion As Int16) As DataSet

        Dim DS_PonderacionesxParcial As DataSet
        Dim i As Int16
        DS_PonderacionesxParcial = Nothing
        ' With an empty list, clave_materia is passed both as the subject and as the kardex
        ' weighting key.
        If lclave_materia_kardex_ponderacion.Count = 0 Then
            DS_PonderacionesxParcial = Consulta_PonderacionesxParcial_BD(ciclo_escolar, periodo, clave_grupo, clave_materia, _
                                                                                 rpe_profesor, mensaje, clave_materia, cadena)
        Else
            ' Keys are tried in list order; if none yields a non-zero first cell, the dataset from
            ' the last key is kept, and it can be Nothing.
            For i = 0 To CType(lclave_materia_kardex_ponderacion.Count - 1, Int16)
                DS_PonderacionesxParcial = Consulta_PonderacionesxParcial_BD(ciclo_escolar, periodo, clave_grupo, clave_materia, _
                                                                                     rpe_profesor, mensaje, lclave_materia_kardex_ponderacion(i), cadena)
                If Not DS_PonderacionesxParcial Is Nothing Then
                    ' A non-zero first cell in the first table is taken as "weights found", and
                    ' the search stops at that key.
                    If DS_PonderacionesxParcial.Tables(0).Rows(0)(0) <> 0 Then
                        Exit For
                    End If
                End If
            Next
        End If
        ' The previous obj_caso_ponderacion goes into Regresa_CasoPonderacion_Actual together with
        ' the dataset, so the caller's current value matters.
        obj_caso_ponderacion = Regresa_CasoPonderacion_Actual(DS_PonderacionesxParcial, obj_caso_ponderacion)

        Return DS_PonderacionesxParcial
    End Function
    ''' <summary>
    ''' Returns the percentage each marked partial is worth, or a fraction when that percentage is
    ''' not whole. Example: 4 partials give "25", and 3 partials give 33.33…, which becomes "1/3".
    ''' </summary>
    Public Function Convertir_Decimal_Fraccion(ByVal parciales_marcados As Int16) As String
        Dim fraccion As String
        fraccion = ""
        Try
            ' The division is floating-point, so zero partials give an infinite Double rather than
            ' an exception. Its text has no ".", so it is returned as is.
            fraccion = (100 / parciales_marcados)
            ' The Double is turned into text by the implicit String assignment above, and the test
            ' looks for a "." in that text.
            If fraccion.IndexOf(".") > 0 Then
                Return "1/" + parciales_marcados.ToString
            End If
        Catch ex As Exception
        End Try
        Return fraccion
    End Function
    ''' <summary>
    ''' Works out how an annual subject is weighted. Only in period S2 of a subject flagged as
    ''' annual does it look up the S1 grade. The grade found, or "0.0", goes back through
    ''' calificacion, and the TIPO_PONDERACION result tells the caller which case applies.
    ''' </summary>
    Public Function VerificaCasoPonderacionAnual_y_RegresaCalificacionCicloAnterior(ByVal DT_MateriaPonderacionAnual As DataTable, ByVal ciclo As String _
        , ByVal periodo As String, ByVal grupo As String, ByVal tipoExamen As Int16, ByVal cadena As String, ByRef [error] As String, ByRef calificacion As String _
        , ByVal dataTablee As DataTable, ByRef DS_CalificacionesAlumnos As DataSet) As Comunes.TIPO_PONDERACION

        ' A missing or empty table, or a first cell below 1, means the subject is not annual, so
        ' control falls through to NORMAL.
        If (Not DT_MateriaPonderacionAnual Is Nothing AndAlso DT_MateriaPonderacionAnual.Rows.Count > 0) Then
            If DT_MateriaPonderacionAnual.Rows(0)(0) >= 1 Then

                ' Only the second semester looks back, always to S1 of the same cycle, group and
                ' exam type.
                If (periodo = "S2") Then
                    calificacion = Regresa_Calificacion_Mayor_Valida(ciclo, "S1", grupo, tipoExamen, cadena, [error], dataTablee, DS_CalificacionesAlumnos)

                    ' On a query error the grade is blanked so the caller cannot use a partial
                    ' value.
                    If Not [error] = "" Then
                        calificacion = ""
                        Return Comunes.TIPO_PONDERACION.ERRORE
                    Else
                        ' The "-1" and "-2" codes stay in calificacion when these results are
                        ' returned; the caller must rely on the return value, not the text.
                        If calificacion = "-1" Then
                            Return Comunes.TIPO_PONDERACION.TOTAL_PERO_SIN_GRUPO_ANTERIOR
                        ElseIf calificacion = "-2" Then
                            If tipoExamen = TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO Then
                            ElseIf tipoExamen = TIPOSEXAMEN_MEDICINA.TITULO Then
                            End If
                            ' The empty checks for EXTRAORDINARIO and TITULO above do not change
                            ' the result: every "-2" ends here.
                            Return Comunes.TIPO_PONDERACION.TOTAL_PERO_CALIFICACIONES_ANTERIORES
                        Else
                            Return Comunes.TIPO_PONDERACION.TOTAL
                        End If
                    End If
                Else
                    ' Si no encuentra calificacon le pone cero CERO
                    calificacion = "0.0"
                    ' For an annual subject outside S2, there is nothing to carry over.
                    Return Comunes.TIPO_PONDERACION.NINGUNA
                End If

            End If
        End If
        ' Reached for any subject that is not annual: a zero grade and the NORMAL case.
        calificacion = "0.0"
        Return Comunes.TIPO_PONDERACION.NORMAL
    End Function
    ''' <summary>
    ''' Returns -1 as soon as any numeric grade reaches the maximum. Otherwise it returns the index
    ''' of the first grade between the minimum and maximum. Example: minimum 5 and maximum 6 with
    ''' rows "4", "5.5" give 1, but adding a row "7" gives -1.
    ''' </summary>
    Public Function RegresaIndice_Calificacion_Valida_PonderarExtraOrdinario(ByVal DT As DataTable, ByVal calificacion_validar_minimo As Double, ByVal calificacion_validar_maximo As Double) As Int16
        If DT Is Nothing = False Then
            ' Blank, NP and SD are skipped. A value that cannot be read as text or as a Double
            ' throws inside the Try, so that row is ignored.
            For i = 0 To CType(DT.Rows.Count - 1, Int16)
                Try
                    If CStr(DT.Rows(i)("calificacion")).Trim <> "" AndAlso CStr(DT.Rows(i)("calificacion")).Trim <> "NP" AndAlso CStr(DT.Rows(i)("calificacion")).Trim <> "SD" AndAlso CType(DT.Rows(i)("calificacion"), Double) >= calificacion_validar_maximo Then
                        Return -1
                    End If
                Catch ex As Exception
                End Try
            Next

            ' Since the first pass already returned on any value at or above the maximum, a match
            ' here is always below the maximum.
            For i = 0 To CType(DT.Rows.Count - 1, Int16)
                Try
                    If CStr(DT.Rows(i)("calificacion")).Trim <> "" AndAlso CStr(DT.Rows(i)("calificacion")).Trim <> "NP" AndAlso CStr(DT.Rows(i)("calificacion")).Trim <> "SD" AndAlso CType(DT.Rows(i)("calificacion"), Double) >= calificacion_validar_minimo AndAlso CType(DT.Rows(i)("calificacion"), Double) <= calificacion_validar_maximo Then
                        Return i
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Maps a weighting case to the label shown to the user; any other value gives an empty label.
    ''' </summary>
    Public Function Regresa_Cadena_CasoPonderacion(ByVal obj_CASOS_PONDERACION As Comunes.CASOS_PONDERACION) As String
        Select Case obj_CASOS_PONDERACION
            Case Comunes.CASOS_PONDERACION.USAR_PONDERACION : Return " Usar Ponderación "
            Case Comunes.CASOS_PONDERACION.CAPTURA_PP : Return " capturar Promedio Parcial"
            Case Comunes.CASOS_PONDERACION.CAPTURA_PO : Return " capturar EXAMEN ORDINARIO"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Maps one kardex grade to an SD type: SD gives ET, NP gives EE, 6 and above gives EO, 5 up to
    ''' 6 gives EE, below 5 gives ET. Example: "5.4" gives EE.
    ''' </summary>
    Public Function Regresa_TipoSDxCalificacion_DERECHO(ByVal calificacion As String) As Comunes.TIPO_SD
        Try
            ' Letters are trimmed and upper-cased first, so " np" matches NP.
            If calificacion.Trim.ToUpper = "SD" Then
                Return Comunes.TIPO_SD.ET
            End If

            If calificacion.Trim.ToUpper = "NP" Then
                Return Comunes.TIPO_SD.EE
            End If
            ' Text that is not a number throws here, and a Nothing grade throws at Trim above;
            ' either way the Catch returns NA.
            If CType(calificacion, Double) >= 6.0 Then
                Return Comunes.TIPO_SD.EO
            End If

            If CType(calificacion, Double) >= 5.0 AndAlso CType(calificacion, Double) < 6.0 Then
                Return Comunes.TIPO_SD.EE
            End If

            If CType(calificacion, Double) < 5.0 Then
                Return Comunes.TIPO_SD.ET
            End If

            ' Only reached when no comparison holds, for example if the text converts to NaN.
            Return Comunes.TIPO_SD.NA
        Catch ex As Exception
            Return TIPO_SD.NA
        End Try


    End Function
    ''' <summary>
    ''' Asks the database for the earlier period's grades and reduces the answer to one string. The
    ''' text of the first usable numeric grade is returned. "" means an error, "-1" means no usable
    ''' dataset, "-2" means some grades are still pending, and "0.0" means there is nothing to
    ''' weight.
    ''' </summary>
    Private Function Regresa_Calificacion_Mayor_Valida(ByVal ciclo As String, ByVal periodo As String, ByVal grupo As String, ByVal tipoExamen As Int16, ByVal cadena As String, ByRef error1 As String, ByVal dataTablee As DataTable, ByRef DS As DataSet) As String
        DS = Consulta_Calificaciones_x_TipoExamen_BD(ciclo, periodo, grupo, tipoExamen, cadena, error1, dataTablee)
        ' error1 is set by the query itself; any non-empty text means failure, whatever else came
        ' back.
        If Not error1 = "" Then
            Return ""
        Else
            ' Nothing also comes back when the query ran without error but matched none of its
            ' accepted result shapes.
            If DS Is Nothing Then
                Return "-1" 'Se rechazo vuelva a consultar.
            Else
                ' The first row that parses wins, in the order the stored procedure returns them;
                ' rows are not compared with each other.
                If DS.Tables(0) Is Nothing = False AndAlso DS.Tables(0).Rows.Count > 0 Then
                    ' En este caso pone la calificacion mayor que exista porque es un grupo anterior
                    For i = 0 To CType(DS.Tables(0).Rows.Count - 1, Int16)
                        If DS.Tables(0).Rows(i)(0).ToString.Trim <> "" AndAlso DS.Tables(0).Rows(i)(0).ToString.Trim.ToUpper <> "NP" AndAlso DS.Tables(0).Rows(i)(0).ToString.Trim.ToUpper <> "SD" Then
                            Dim retVal As Double
                            ' Rows that are not blank, NP or SD but still fail to parse are
                            ' skipped instead of ending the search.
                            If Double.TryParse(DS.Tables(0).Rows(i)(0).ToString.Trim, retVal) = True Then
                                Return DS.Tables(0).Rows(i)(0).ToString.Trim
                            End If
                        End If
                    Next
                Else
                    ' Si es un caso de extra ordinario, valida para ver cual selecciona como la calificacion que colocara en la tabla de kardex_alumnos_extras
                    ' Si examan final ( extra ordinario (2)) y el de titulo ( extra ordinario ( 3) existen examenes del tipo que se esta buscacando y no encontro ninguna calificacion
                    ' Manda errorR si se encuentra alguna calificacin , esto quiere decir que todava no publica el alumno las calificaciones del tipo de examen que se le quiere ponderar
                    ' Esta pantalla por el momento es para el caso de derecho nada ms.
                    If tipoExamen = TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO Then 'Extra ordinario
                        ' Consulta_Calificaciones_x_TipoExamen_BD only returns a dataset with an
                        ' empty first table when the first cell of table 2 is non-zero. So for
                        ' EXTRAORDINARIO this test on table 3 alone picks between "-2" and "0.0".
                        If Not DS.Tables(3) Is Nothing AndAlso DS.Tables(3).Rows.Count > 0 AndAlso DS.Tables(3).Rows(0)(0) > 0 Then
                            If Not DS.Tables(2) Is Nothing AndAlso DS.Tables(2).Rows.Count > 0 AndAlso DS.Tables(2).Rows(0)(0) <> 0 Then
                                ' No existe el promedio del ordinario y EXTRA ORDINARIO
                                Return "-2"
                            End If
                        Else
                            ' En este caso pone ponderacion de CERO
                            Return "0.0"
                        End If
                    Else
                        ' Si pasa por aqu es porque es TITULO, porque pertenece al EXMAN EXTRAORDINARIO y el tipo de examen ES TITULO
                        If Not DS.Tables(2) Is Nothing AndAlso DS.Tables(2).Rows.Count > 0 AndAlso DS.Tables(2).Rows(0)(0) <> 0 Then
                            ' For the same reason, a non-EXTRAORDINARIO exam type with an empty
                            ' first table always ends here.
                            Return "-2"
                        End If
                    End If
                End If
                ' Reached when the first table had rows but none parsed as a number, or when an
                ' extraordinary case found nothing pending in table 3.
                Return "0.0"
            End If
        End If
    End Function
    ''' <summary>
    ''' Runs the stored procedure Consulta_Calificaciones_x_TipoExamen2 and returns its dataset in
    ''' only two cases. One is a first table with rows whose first cell is not the "-1" code. The
    ''' other is an empty first table with a non-zero first cell in table 2.
    ''' </summary>
    Private Function Consulta_Calificaciones_x_TipoExamen_BD(ByVal ciclo As String, ByVal periodo As String, ByVal grupo As String, ByVal tipoExamen As Int16, ByVal cadena As String, ByRef error1 As String, ByVal dataTablee As DataTable) As DataSet
        Dim Conn As New SqlClient.SqlConnection(cadena)
        Dim Adapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("Consulta_Calificaciones_x_TipoExamen2", Conn)
        Dim DS As DataSet = Nothing

        Adapter.SelectCommand.CommandType = CommandType.StoredProcedure

        ' dataTablee is sent as a table-valued parameter, so its columns must match the table type
        ' the procedure expects.
        Adapter.SelectCommand.Parameters.AddWithValue("@param", dataTablee)

        Adapter.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        Adapter.SelectCommand.Parameters("@ciclo").Value = ciclo

        Adapter.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        Adapter.SelectCommand.Parameters("@periodo").Value = periodo

        Adapter.SelectCommand.Parameters.Add("@grupo", SqlDbType.Char, 3)
        Adapter.SelectCommand.Parameters("@grupo").Value = grupo

        Adapter.SelectCommand.Parameters.Add("@tipoExamen", SqlDbType.Int, 2)
        Adapter.SelectCommand.Parameters("@tipoExamen").Value = tipoExamen

        ' The timeout is in seconds, so a slow query can hold this call for a long time before it
        ' fails.
        Adapter.SelectCommand.CommandTimeout = 2000

        Try
            Conn.Open()
            DS = New DataSet
            Adapter.Fill(DS)
            Adapter.Dispose()
            Conn.Close()
            If Not DS Is Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The procedure signals its own failure with "-1" in the first cell; that
                        ' becomes an error message instead of data.
                        If DS.Tables(0).Rows(0)(0) = "-1" Then
                            error1 = "Ocurrió un error. favor de volver a intentar el hacer la consulta."
                        Else
                            Return DS
                        End If
                    Else
                        ' With fewer than three result tables, reading table 2 throws, and the
                        ' Catch below turns that into the retry message.
                        If Not DS.Tables(2) Is Nothing AndAlso DS.Tables(2).Rows.Count > 0 Then
                            If Not DS.Tables(2).Rows(0)(0) = 0 Then
                                Return DS
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception, whether from opening the connection, the fill or the table checks,
            ' returns Nothing with this message set.
            error1 = "Ocurrió un error. favor de volver a intentar."
        End Try

        ' The connection is closed again here because the Try may have left it open after an
        ' exception.
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        Adapter.Dispose()
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the current grade when it parses as a number and is strictly greater than the
    ''' previous one; otherwise the previous one. Example: "8.5" against "7" gives "8.5"; "NP" or
    ''' "7" against "7" gives "7".
    ''' </summary>
    Public Function Regresa_CalificacionMayor_DeDos(ByVal calificacionMayorActual As String, ByVal calificacionMayorAnterior As String) As String
        Dim calificacionDouble As Double
        If Double.TryParse(calificacionMayorActual, calificacionDouble) Then
            ' The previous grade is converted without a guard, so non-numeric text there throws to
            ' the caller.
            If calificacionDouble > CDbl(calificacionMayorAnterior) Then
                Return calificacionMayorActual
            End If
        End If
        Return calificacionMayorAnterior
    End Function

End Class
