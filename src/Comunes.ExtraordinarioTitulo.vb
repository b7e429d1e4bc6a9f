' Grading rules for exam capture and reports live here. Small validators decide from one grade
' whether a student owes an extraordinary or title exam. Busca_DatosParciales_* build running
' totals and counters through Acumula_Tipo_Calificacion. The two kardex scanners take such totals
' by value, pass them to the validators, and report through ByRef flags and a DataRow.
' Regresa_CalificacionxParcial_Final2 formats and checks a typed grade before insertion, and
' Regresa_Parciales9y10HUASTECA loads a stored-procedure DataSet. The class keeps no fields here,
' so all state moves through parameters. Many methods catch their own exceptions and fall back to
' False, "" or an error message.
Imports System.Data.SqlClient

Partial Public Class Comunes

    ''' <summary>
    ''' Returns True when a grade means the title exam is owed: a number below 5, or "NP" for the
    ''' three listed faculties only. For example "4.5" gives True and "5" gives False. "NP" gives
    ''' True for HABITAT but False for any other faculty. "SD" always gives False.
    ''' </summary>
    Private Function CalificacionesTitulo(ByVal calificacion As String, ByVal facultad As String) As Boolean

        Try
            If calificacion.Trim().ToUpper <> "NP" And calificacion.Trim().ToUpper <> "SD" Then
                ' Text that is not "NP", "SD" or a number, such as "AC", makes CDbl throw. The
                ' empty Catch then turns that into False, as it does for a Nothing argument.
                If CDbl(calificacion.Trim()) < 5 Then
                    Return True
                End If
            ElseIf calificacion.Trim().ToUpper = "NP" Then
                ' NP counts only for these three faculties.
                If facultad = HABITAT OrElse facultad = ESTOMA OrElse facultad = CONTADURIA Then
                    Return True


                End If
            End If

        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same shape as CalificacionesTitulo, but the cutoff is 6 and "NP" counts for every faculty.
    ''' For example "5.9" gives True, "6" gives False, and "SD" or unparsable text gives False.
    ''' </summary>
    Private Function CalificacionesExtraOrdinario(ByVal calificacion As String, ByVal facultad As String) As Boolean

        Try
            If calificacion.Trim().ToUpper <> "NP" And calificacion.Trim().ToUpper <> "SD" Then
                If CDbl(calificacion.Trim()) < 6 Then
                    Return True
                End If
            ElseIf calificacion.Trim().ToUpper = "NP" Then
                Return True
            End If


        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Decides whether one grade sends the student to an extraordinary exam on the way to the
    ''' title. Only DERECHO and MEDICINA get special rules; every other faculty uses
    ''' CalificacionesExtraOrdinario.
    ''' </summary>
    Public Function Valida_Calificacion_ExtraOrdinario_para_Titulo2(ByVal calificacion As String, ByVal contador_calif As Short, _
                                                                ByVal num_examenes As Short, ByVal contador_lit As Short, _
                                                                ByVal calificaciones As Double, ByVal facultad As String, ByVal clavePlanEstudios As Short, ByVal claveCarrera As String) As Boolean
        Try

            ' A blank or whitespace-only grade never triggers, so the function falls through to
            ' False.
            If (calificacion.Trim <> "" And calificacion.Trim.Length > 0) Then

                If facultad <> DERECHO AndAlso facultad <> MEDICINA Then
                    Return CalificacionesExtraOrdinario(calificacion, facultad)

                Else

                    ' "SD" triggers only after every expected exam has been counted
                    ' (contador_calif = num_examenes). The faculty-specific classifier must then
                    ' rank the accumulated totals as TIT. Before that point, "SD" gives False.
                    If (calificacion.Trim().ToUpper() = "SD") Then
                        If (contador_calif = num_examenes) Then
                            If facultad = MEDICINA Then
                                If Valida_Tipo_Examen_Medicina(contador_lit, calificaciones) = TIPO_EXAM.TIT Then
                                    Return True
                                End If
                            Else
                                If Valida_Tipo_Examen_Derecho2(contador_lit, calificaciones, clavePlanEstudios) = TIPO_EXAM.TIT Then
                                    Return True
                                End If
                            End If

                        End If

                    Else
                        ' For these two faculties "NP" always triggers, and numbers use the cutoff
                        ' of 6, so "5.5" gives True.
                        If (calificacion.Trim().ToUpper() = "NP") Then
                            Return True
                        Else

                            If CDbl(calificacion.Trim()) < 6 Then
                                Return True
                            End If

                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Wraps each list item as a row of a one-column string table ("valor1"), keeping list order. A
    ''' Nothing or empty list yields the table with its column and no rows.
    ''' </summary>
    Public Function RegresaTablaParam(ByVal lista As ArrayList) As DataTable
        Dim tabla As New DataTable
        tabla.Columns.Add("valor1", Type.GetType("System.String"))
        If Not lista Is Nothing Then
            If lista.Count > 0 Then
                For i As Short = 0 To lista.Count - 1
                    tabla.Rows.Add(lista(i))

                Next

            End If
        End If

        Return tabla
    End Function
    ''' <summary>
    ''' Adds to the ByRef totals without resetting them, so the caller seeds them. Only
    ''' clave_tipo_examen 8 rows for this student are summed, and only when obj_tipo_examen is
    ''' TITULO; any other type leaves the totals untouched. An exception stops the scan silently
    ''' and keeps whatever was added before it.
    ''' </summary>
    Public Sub Busca_DatosParciales_para_Titulo_MEDICINAxClaveUnica(ByVal DT_Parciales As DataTable, ByVal clave_unica As String, ByVal obj_tipo_examen As TIPOSEXAMEN_MEDICINA, ByRef calificaciones As Double, ByRef contador_calif As Short, ByRef contador_lit As Short)
        Try
            If Not DT_Parciales Is Nothing Then
                If DT_Parciales.Rows.Count > 0 Then
                    ' These two counters are local, so the numeric and error tallies from
                    ' Acumula_Tipo_Calificacion are thrown away. Only contador_lit reaches the
                    ' caller.
                    Dim cont_num As Short = 0
                    Dim cont_error As Short = 0
                    For i As Short = 0 To DT_Parciales.Rows.Count - 1
                        If DT_Parciales.Rows(i).Item("clave_unica") = clave_unica Then
                            If DT_Parciales.Rows(i).Item("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL Then
                                If obj_tipo_examen = TIPOSEXAMEN_MEDICINA.TITULO Then

                                    ' contador_calif grows for every PARCIAL row, including
                                    ' literal or unusable grades that add 0. The average a caller
                                    ' might derive is therefore over all rows, not over numeric
                                    ' ones.
                                    calificaciones = calificaciones + Acumula_Tipo_Calificacion(DT_Parciales.Rows(i).Item("calificacion").ToString(), contador_lit, cont_num, cont_error)
                                    contador_calif = contador_calif + 1
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds every PARCIAL row of this student to the caller's running totals, without the exam-type
    ''' gate of the MEDICINA version. For example, rows "8", "NP" and "AC" add 8 to calificaciones
    ''' and 3 to contador_calif. They also add 1 to contador_lit. The totals are never reset here,
    ''' and an exception keeps whatever was added before it.
    ''' </summary>
    Public Sub Busca_DatosParciales_DERECHOxClaveUnica(ByVal DT_Parciales As DataTable, ByVal clave_unica As String, ByRef calificaciones As Double, ByRef contador_calif As Short, ByRef contador_lit As Short)
        Try
            If Not DT_Parciales Is Nothing Then
                If DT_Parciales.Rows.Count > 0 Then
                    Dim cont_num As Short = 0
                    Dim cont_error As Short = 0
                    For i As Short = 0 To DT_Parciales.Rows.Count - 1
                        If DT_Parciales.Rows(i).Item("clave_unica") = clave_unica Then

                            If DT_Parciales.Rows(i).Item("clave_tipo_examen") = TEXAMENPARCIAL.PARCIAL Then

                                calificaciones = calificaciones + Acumula_Tipo_Calificacion(DT_Parciales.Rows(i).Item("calificacion").ToString(), contador_lit, cont_num, cont_error)
                                contador_calif = contador_calif + 1


                            End If


                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Sorts one grade into one of three ByRef counters and returns its numeric value, or 0 when it
    ''' has none. For example "7.5" returns 7.5 and bumps cont_num, "NP" returns 0 and bumps
    ''' cont_literal, and "NA" returns 0 and bumps cont_error.
    ''' </summary>
    Public Function Acumula_Tipo_Calificacion(ByVal calificacion As String, ByRef cont_literal As Short, ByRef cont_num As Short, ByRef cont_error As Short) As Double
        Try
            ' These markers and blank text are checked first, so they count as errors rather than
            ' literals.
            If calificacion.Trim().ToUpper = "NA" OrElse calificacion.Trim().ToUpper = "AC" OrElse calificacion.Trim().ToUpper = "NADA" OrElse _
                calificacion.Trim = "" Then
                cont_error += 1
                Return 0
            End If

            If calificacion.Trim().ToUpper = "NP" Or calificacion.Trim().ToUpper = "SD" Then
                cont_literal += 1
                Return 0
            End If
            ' Only text that CDbl accepts reaches cont_num. Anything else throws before the
            ' increment and is counted in cont_error by the Catch.
            calificacion = (CDbl(calificacion.Trim()))
            cont_num += 1
            Return CDbl(calificacion)

        Catch ex As Exception
            cont_error += 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Scans the kardex for the extraordinary grade of one student in one plan, career and
    ''' generation, limited to the subjects in lclave_materia_kardex. It returns the last matching
    ''' EXTRAORDINARIO grade. The two ByRef flags are only ever set to True here, so the caller must
    ''' seed them with False.
    ''' </summary>
    Public Function Busca_Calif_Kardex_Extra_ClaveUnica(ByVal DT_Kardex As DataTable, ByRef existen_calificaciones_extra As Boolean, ByRef mostrar_alumno As Boolean, _
                                                 ByVal calificaciones As Double, ByVal contador_calif As Short, ByVal facultad As String, ByVal num_examenes As Short, _
                                                 ByVal contador_lit As Short, ByVal lclave_materia_kardex As ArrayList, ByRef [error] As String, ByVal claveUnica As String, ByVal plan As Short, ByVal carrera As String, ByVal generacion As Short) As String

        ' Declared outside the Try, so an exception part way through still returns any grade
        ' captured before it, alongside the error text.
        Dim calificacion_extra As String = ""
        Try

            Dim exento As Boolean = False
            If Not DT_Kardex Is Nothing Then
                If DT_Kardex.Rows.Count > 0 Then
                    For i As Short = 0 To DT_Kardex.Rows.Count - 1

                        ' Each kardex row is compared with every subject key. A key listed twice
                        ' processes the same row twice, which here only repeats the same
                        ' assignments.
                        Dim len As Short = lclave_materia_kardex.Count - 1
                        For j As Short = 0 To len
                            ' A row counts only when student, plan, career, generation and subject
                            ' all match. Rows for other students in the same table are skipped.
                            If ((claveUnica = DT_Kardex.Rows(i).Item("clave_unica")) AndAlso (plan = DT_Kardex.Rows(i).Item("cve_plan_estudios")) AndAlso (carrera = DT_Kardex.Rows(i).Item("cve_carrera")) AndAlso (generacion = DT_Kardex.Rows(i).Item("generacion"))) AndAlso lclave_materia_kardex(j) = DT_Kardex.Rows(i).Item("clave_materia") Then
                                Select Case DT_Kardex.Rows(i).Item("clave_tipo_examen")
                                    Case TIPOSEXAMEN_MEDICINA.ORDINARIO
                                        If Valida_Calificacion_ExtraOrdinario2(DT_Kardex.Rows(i).Item("calificacion"), contador_calif, num_examenes, contador_lit, calificaciones, facultad, plan, carrera) Then
                                            exento = True
                                            mostrar_alumno = True
                                        End If
                                        ' AndAlso binds tighter than OrElse, so this reads as
                                        ' (CARHS and modalidad EE) or (ENFERMERIA and
                                        ' modalidad EE).
                                        If facultad = CARHS AndAlso (DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.EE) OrElse _
                                            facultad = ENFERMERIA AndAlso DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.EE Then
                                            existen_calificaciones_extra = True
                                            mostrar_alumno = True
                                        End If
                                        If TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO = DT_Kardex.Rows(i).Item("clave_tipo_examen") Then
                                            existen_calificaciones_extra = True
                                        End If
                                    Case TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO
                                        mostrar_alumno = True
                                        ' When several matching EXTRAORDINARIO rows exist, the last one
                                        ' scanned wins. If none match, "" is returned.
                                        calificacion_extra = DT_Kardex.Rows(i).Item("calificacion")
                                        If facultad = CARHS AndAlso (DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.EE) OrElse _
                                              facultad = ENFERMERIA AndAlso DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.EE Then
                                            existen_calificaciones_extra = True
                                            mostrar_alumno = True
                                        End If
                                        ' Inside this case the test always holds, so every
                                        ' matching EXTRAORDINARIO row sets the flag.
                                        If TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO = DT_Kardex.Rows(i).Item("clave_tipo_examen") Then
                                            existen_calificaciones_extra = True

                                        End If

                                End Select

                                ' Applied to every matching row whatever its exam type. An EE
                                ' modality shows the student for HUASTECA, and does the same for
                                ' MEDICINA on the next check.
                                If DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.EE AndAlso facultad = HUASTECA Then
                                    exento = True
                                    mostrar_alumno = True
                                End If
                                If DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.EE AndAlso facultad = MEDICINA Then
                                    mostrar_alumno = True

                                End If
                            End If

                        Next

                    Next
                End If
            End If

        Catch ex As Exception
            ' The message is the only failure signal. The return value stays whatever grade had
            ' been captured, often "".
            [error] = "Error al buscar calificaciones."
        End Try
        Return calificacion_extra
    End Function
    ''' <summary>
    ''' Fills one output row with a student's title grade and reports, through ByRef flags, whether
    ''' the student should be listed and whether grades of type obj_tipo_examen exist. It also
    ''' records whether an examiner change applies. The same DataRow object passed in is written in
    ''' place and returned. Desktop rows are addressed by column name, and web rows (esWeb) only by
    ''' column 0.
    ''' </summary>
    Public Function Busca_Calificaciones_Titulo_KardexClaveUnica2(ByVal DT_Kardex As DataTable, ByVal obj_tipo_examen As TIPOSEXAMEN_MEDICINA, ByRef existen_calificaciones As Boolean, ByRef mostrar_alumno As Boolean, _
                                                  ByVal calificaciones As Double, ByVal contador_calif As Short, ByVal facultad As String, ByVal num_examenes As Short, _
                                                  ByVal contador_lit As Short, ByVal dt_CambiosSinodal As DataTable, ByRef cambio_sinodal As Boolean, ByVal rpe_profesor As String, ByVal lclave_materia_kardex As ArrayList, ByRef [error] As String, ByVal claveUnica As String, ByVal plan As Short, ByVal carrera As String, ByVal generacion As Short, ByVal renglon As DataRow, ByVal esWeb As Boolean, ByVal clavePlanEstudios As String, ByVal claveCarrera As String) As DataRow

        Try

            Dim exento As Boolean = False
            Dim existe_parcial2 As Boolean = False
            Dim es_grupo_final As Boolean = False
            ' Reset first so a stale True from the caller cannot leak. The lookup on the next line
            ' overwrites it anyway.
            cambio_sinodal = False
            ' This is resolved before the scan because the TITULO branch uses it to choose
            ' between copying the grade and marking an examiner change.
            cambio_sinodal = Busca_Alumno_CambioSinodal(dt_CambiosSinodal, claveUnica, rpe_profesor, es_grupo_final)
            If Not DT_Kardex Is Nothing Then
                If DT_Kardex.Rows.Count > 0 Then

                    For i As Short = 0 To DT_Kardex.Rows.Count - 1

                        Dim len As Short = lclave_materia_kardex.Count - 1
                        For j As Short = 0 To len
                            If ((claveUnica = DT_Kardex.Rows(i).Item("clave_unica")) AndAlso (plan = DT_Kardex.Rows(i).Item("cve_plan_estudios")) AndAlso (carrera = DT_Kardex.Rows(i).Item("cve_carrera")) AndAlso (generacion = DT_Kardex.Rows(i).Item("generacion"))) AndAlso lclave_materia_kardex(j) = DT_Kardex.Rows(i).Item("clave_materia") Then
                                Select Case DT_Kardex.Rows(i).Item("clave_tipo_examen")
                                    Case TIPOSEXAMEN_MEDICINA.ORDINARIO
                                        ' The modality is passed twice: once raw and once as the
                                        ' tag "ET" when it equals TIPO_SD.ET, or "XX" otherwise.
                                        If Valida_Calificacion_Ordinario_para_Titulo(DT_Kardex.Rows(i).Item("calificacion"), contador_calif, num_examenes, contador_lit, calificaciones, DT_Kardex.Rows(i).Item("id_modalidad_sd"), facultad, IIf(DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.ET, "ET", "XX"), obj_tipo_examen, clavePlanEstudios, claveCarrera) Then
                                            exento = True

                                            mostrar_alumno = True
                                        End If
                                        ' An ET modality on an ORDINARIO row shows the student for
                                        ' ENFERMERIA and CARHS regardless of what the validator
                                        ' decided.
                                        If DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.ET AndAlso DT_Kardex.Rows(i).Item("clave_tipo_examen") = TIPOSEXAMEN_MEDICINA.ORDINARIO AndAlso facultad = ENFERMERIA Then
                                            exento = True

                                            mostrar_alumno = True
                                        End If
                                        If DT_Kardex.Rows(i).Item("id_modalidad_sd") = TIPO_SD.ET AndAlso DT_Kardex.Rows(i).Item("clave_tipo_examen") = TIPOSEXAMEN_MEDICINA.ORDINARIO AndAlso facultad = CARHS Then
                                            exento = True

                                            mostrar_alumno = True
                                        End If
                                        ' existen_calificaciones marks a match between the row's
                                        ' exam type and the requested one. It never goes back to
                                        ' False within the call.
                                        If obj_tipo_examen = DT_Kardex.Rows(i).Item("clave_tipo_examen") Then
                                            existen_calificaciones = True

                                        End If

                                    Case TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO
                                        If Valida_Calificacion_ExtraOrdinario_para_Titulo2(DT_Kardex.Rows(i).Item("calificacion"), contador_calif, num_examenes, contador_lit, calificaciones, facultad, plan, carrera) Then
                                            existe_parcial2 = True

                                            mostrar_alumno = True
                                        Else
                                            ' This depends on row order. exento is only set by
                                            ' ORDINARIO rows scanned earlier in this call, so an
                                            ' EXTRAORDINARIO row that needs no retake hides the student only
                                            ' when the ORDINARIO row came first in DT_Kardex.
                                            If exento AndAlso mostrar_alumno Then
                                                mostrar_alumno = False
                                            End If
                                        End If

                                        If obj_tipo_examen = DT_Kardex.Rows(i).Item("clave_tipo_examen") Then
                                            existen_calificaciones = True

                                        End If
                                    ' A TITULO row always lists the student. Without an examiner
                                    ' change, the grade, even a null one, is copied straight into
                                    ' the output row.
                                    Case TIPOSEXAMEN_MEDICINA.TITULO
                                        mostrar_alumno = True
                                        If cambio_sinodal = False Then
                                            If Not esWeb Then
                                                renglon("titulo") = DT_Kardex.Rows(i).Item("calificacion")
                                            Else
                                                renglon(0) = DT_Kardex.Rows(i).Item("calificacion")
                                            End If
                                        Else

                                            ' With an examiner change, a desktop row gets "SI" in
                                            ' cambio_sinodal. It keeps the stored grade, or "CS"
                                            ' when the grade is null. A web row only receives a
                                            ' non-null grade.
                                            If Not (DT_Kardex.Rows(i).Item("calificacion") Is DBNull.Value) Then
                                                If Not esWeb Then
                                                    renglon("cambio_sinodal") = "SI"
                                                    renglon("titulo") = DT_Kardex.Rows(i).Item("calificacion")
                                                Else
                                                    renglon(0) = DT_Kardex.Rows(i).Item("calificacion")
                                                End If

                                            Else
                                                If Not esWeb Then
                                                    renglon("cambio_sinodal") = "SI"
                                                    renglon("titulo") = "CS"
                                                End If

                                            End If


                                        End If
                                        If obj_tipo_examen = DT_Kardex.Rows(i).Item("clave_tipo_examen") Then
                                            existen_calificaciones = True
                                        End If

                                End Select

                            End If

                        Next

                    Next
                End If
            End If
            ' This runs after the scan, so it overrides any grade copied from a TITULO row. When the
            ' change is authorized for a different professor, the title cell becomes "CS". When
            ' this professor is the authorized one, the grade stays and the student is shown. Web
            ' rows are untouched here apart from mostrar_alumno.
            If cambio_sinodal = True AndAlso es_grupo_final = False Then
                If Not esWeb Then
                    renglon("cambio_sinodal") = "SI"
                    renglon("titulo") = "CS"
                End If

            ElseIf cambio_sinodal = True AndAlso es_grupo_final = True Then
                If Not esWeb Then
                    renglon("cambio_sinodal") = "SI"
                End If
                mostrar_alumno = True
            End If

        Catch ex As Exception
            [error] = "Error al buscar calificaciones"
        End Try


        ' Returned even after an exception, carrying whatever cells were written before it.
        Return renglon
    End Function
    ''' <summary>
    ''' Returns True when the student appears in the examiner-change table. es_grupo_final then says
    ''' whether rpe_profesor is the authorized professor. For example, with a matching row
    ''' authorizing a different professor, the result is True and es_grupo_final is False. With no
    ''' match, the result is False and es_grupo_final keeps the caller's value.
    ''' </summary>
    Private Function Busca_Alumno_CambioSinodal(ByVal dt_CambiosSinodal As DataTable, ByVal clave_unica As String, ByVal rpe_profesor As String, ByRef es_grupo_final As Boolean) As Boolean
        If Not dt_CambiosSinodal Is Nothing Then
            If dt_CambiosSinodal.Rows.Count > 0 Then
                For j As Short = 0 To dt_CambiosSinodal.Rows.Count - 1
                    ' Only the first row for the student matters, because the loop returns on it.
                    ' Later rows for the same student are never consulted.
                    If dt_CambiosSinodal.Rows(j).Item("clave_unica") = clave_unica Then 'Buscar alumno 

                        If rpe_profesor <> dt_CambiosSinodal.Rows(j).Item("rpe_profesor_autorizado") Then
                            es_grupo_final = False
                        Else
                            es_grupo_final = True
                        End If
                        Return True 'Cuando se encuentra el alumno termina el FOR
                    End If

                Next

            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Formats and validates a typed grade before it is stored, and tells the caller through
    ''' insertar whether to store it. The non-ordinary path depends on whether the edited column is
    ''' an absences column. The ordinary path allows only certain exam types for MEDICINA and
    ''' DERECHO and any type elsewhere. Every path that does not return early ends with insertar =
    ''' False and "". es_valida keeps its incoming value unless EsValida_Final or an empty-grade
    ''' branch sets it.
    ''' </summary>
    Public Function Regresa_CalificacionxParcial_Final2(ByVal obj_tipo_examen As TIPOSEXAMEN_MEDICINA, ByVal calif As String, ByRef es_valida As Boolean, ByRef insertar As Boolean, ByVal nivel_materia As Short, ByVal nivel_servicio_social As Short, ByVal area_materia As Short, ByVal tipo_examen As Short, ByVal ordinario As Boolean, ByVal facultad As String, ByVal esWeb As Boolean, ByVal col_modificando As Short, ByVal clavePlanEstudios As Short, ByVal claveCarrera As String) As String

        Dim cal As String = ""
        Dim es_faltas As Boolean = False
        'FUNCION PARA EXTRAORDINARIO
        If ordinario = False Then

            If Not esWeb Then
                ' Me. is needed because VB names are case-insensitive, so the local es_faltas
                ' would otherwise hide this method. The column index is shifted down by one before
                ' the parity test, so column 4 tests as 3, which is odd, and gives True.
                es_faltas = Me.Es_Faltas(col_modificando - 1, ordinario)

            Else
                ' Web input is always handled as an absences column, so an empty grade is accepted
                ' as "" without validation.
                es_faltas = True

            End If
            ' In an absences column an empty value is a valid entry. insertar becomes True and ""
            ' is returned, leaving es_valida as passed in.
            If es_faltas Then
                If calif IsNot DBNull.Value AndAlso calif IsNot Nothing AndAlso calif <> "" Then
                    cal = Formatear_Calificacion_WEB(calif.Trim(), facultad, tipo_examen, ordinario, True)
                    es_valida = EsValida_Final(cal, area_materia, nivel_servicio_social, nivel_materia, 5)
                    If es_valida = True Then
                        insertar = True
                        Return cal
                    End If
                Else
                    insertar = True
                    Return ""
                End If

            Else

                ' Outside an absences column, "" still goes through formatting and validation.
                ' Only a Nothing grade takes the shortcut below, which sets both flags True and
                ' returns "".
                If calif IsNot DBNull.Value AndAlso calif IsNot Nothing Then

                    cal = Formatear_Calificacion_WEB(calif.Trim(), facultad, tipo_examen, False, True)
                    es_valida = EsValida_Final(cal, area_materia, nivel_servicio_social, nivel_materia, 5)
                    If es_valida = True Then
                        insertar = True

                        Return cal
                    End If

                ElseIf calif Is DBNull.Value OrElse calif = "" Then
                    es_valida = True
                    insertar = True
                    Return ""
                End If
            End If
            'FUNCION PARA ORDIANRIO
        Else

            ' MEDICINA accepts only these three exam types on the ordinary path. For example, a
            ' MEDICINA grade typed for PARCIAL1 matches no branch and ends with insertar = False.
            If facultad = MEDICINA AndAlso ordinario AndAlso (obj_tipo_examen = TIPOSEXAMEN_MEDICINA.PROMEDIO_PARCIAL OrElse obj_tipo_examen = TIPOSEXAMEN_MEDICINA.EXAMEN_ORDINARIO OrElse obj_tipo_examen = TIPOSEXAMEN_MEDICINA.EXAMEN_EXTRAORDINARIO) AndAlso calif IsNot DBNull.Value AndAlso calif IsNot Nothing Then
                If calif Is DBNull.Value Then
                    es_valida = True
                    insertar = True
                    Return ""
                Else

                    cal = Formatear_Calificacion_WEB(calif.Trim(), facultad, tipo_examen, False, True)


                    es_valida = EsValida_Final(cal, area_materia, nivel_servicio_social, nivel_materia, 5)
                    If es_valida = True Then
                        insertar = True
                        Return cal
                    End If

                End If

            ElseIf facultad = DERECHO AndAlso ordinario AndAlso (obj_tipo_examen = TIPOSEXAMEN_MEDICINA.PARCIAL1 AndAlso calif IsNot DBNull.Value AndAlso calif IsNot Nothing) Then
                If calif Is DBNull.Value Then
                    es_valida = True
                    insertar = True
                    Return ""
                Else

                    cal = Formatear_Calificacion_WEB(calif.Trim(), facultad, tipo_examen, False, True)


                    es_valida = EsValida_Final(cal, area_materia, nivel_servicio_social, nivel_materia, 5)
                    If es_valida = True Then
                        insertar = True
                        Return cal
                    End If

                End If

            ElseIf facultad <> DERECHO AndAlso facultad <> MEDICINA Then
                ' For faculties other than DERECHO and MEDICINA, any exam type is accepted. A
                ' non-Nothing grade is formatted and must pass EsValida_Final.
                If ordinario = True Then
                    If (calif IsNot DBNull.Value AndAlso calif IsNot Nothing) Then
                        If calif Is DBNull.Value Then
                            es_valida = True
                            insertar = True
                            Return ""
                        Else

                            cal = Formatear_Calificacion_WEB(calif.Trim(), facultad, tipo_examen, False, True)


                            es_valida = EsValida_Final(cal, area_materia, nivel_servicio_social, nivel_materia, 5)
                            If es_valida = True Then
                                insertar = True
                                Return cal
                            End If
                        End If

                    End If
                End If
            End If


        End If
        ' This is reached by invalid grades, unsupported exam types and grades that are Nothing on
        ' the ordinary path. None of them may be inserted.
        insertar = False
        Return ""
    End Function
    ''' <summary>
    ''' Runs the stored procedure for one subject, group, cycle and period, and returns the filled
    ''' DataSet. On failure it returns Nothing with a message in mensaje, which is set only on
    ''' failure. The caller must test for Nothing.
    ''' </summary>
    Public Function Regresa_Parciales9y10HUASTECA(ByRef mensaje As String, ByVal ciclo As String, ByVal periodo As String, ByVal grupo As String, ByVal clave_materia As String, ByVal cadena As String) As DataSet
        Dim conexion As New SqlConnection(cadena)
        Dim adaptador As New SqlDataAdapter("Regresa_Parciales9y10HUASTECA", conexion)
        Dim ds As DataSet = Nothing

        adaptador.SelectCommand.CommandType = CommandType.StoredProcedure

        'agrega parametros recibidos de la pagina
        adaptador.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        ' The subject key arrives as a string but the parameter is Int. Non-numeric text fails
        ' during Fill and is reported through the Catch as a query error.
        adaptador.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        adaptador.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        adaptador.SelectCommand.Parameters("@clave_grupo").Value = grupo
        adaptador.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        adaptador.SelectCommand.Parameters("@ciclo").Value = ciclo

        adaptador.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        adaptador.SelectCommand.Parameters("@periodo").Value = periodo
        ' SqlCommand timeouts are in seconds, so the procedure may run for over half an hour
        ' before failing.
        adaptador.SelectCommand.CommandTimeout = 2000


        Try
            ' Opened explicitly so Fill leaves it open. That is why it is closed here on success
            ' and checked again below.
            conexion.Open()

            ds = New DataSet()
            adaptador.Fill(ds)

            adaptador.Dispose()

            conexion.Close()

            ' A successful call returns from here, so the cleanup below runs only for the
            ' empty-result and exception paths.
            If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
                Return ds
            Else

                mensaje = "NO fueron encontrados Datos"
            End If
        Catch E As Exception
            mensaje = "Ocurrió un error al consultar los Datos"
        End Try

        ' After an exception the connection may still be open. This closes it before Nothing is
        ' returned.
        If conexion.State = ConnectionState.Open Then
            conexion.Close()
        End If
        adaptador.Dispose()

        Return Nothing

    End Function
    ''' <summary>
    ''' True only for a non-ordinary exam in an odd-numbered column. For example column 3 with
    ''' ordinario False gives True, column 2 gives False, and any column with ordinario True gives
    ''' False.
    ''' </summary>
    Public Function Es_Faltas(ByVal col_modificando As COLUMNAS, ByVal ordinario As Boolean) As Boolean

        If (ordinario = False AndAlso (col_modificando Mod 2) <> 0) Then
            Return True

        End If
        Return False
    End Function
End Class
