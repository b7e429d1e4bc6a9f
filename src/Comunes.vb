' Supports grade capture. It classifies an exam type from accumulated grades, validates grades
' read from a DataGridView row, converts between SD modality codes and enum values, and formats
' grades by rounding. Grid reads go through Regresa_CalificacionxTipoExamen_Final_WIN to
' ValidaCalificacionNormal. That method checks the text with EsValida_Final and then rounds it
' with Redondea_Calificacion or Redondea_Calificacion_Posgrado. Both rounding methods consult
' verificaCiclo, which reads the clave_ciclo_escolar field set by setCiclo. Until setCiclo stores
' a cycle whose year is 2021 or earlier, those methods return the grade without rounding it.
Imports System.Data.SqlClient
Partial Public Class Comunes


    ''' <summary>
    ''' Faculty codes are compared as text against the facultad arguments, so the leading zeros must
    ''' match exactly: "9" does not equal MEDICINA.
    ''' </summary>
    Public Const DERECHO As String = "020"
    Public Const ECONOMIA As String = "019"
    Public Const MEDICINA As String = "009"
    Public Const HABITAT As String = "015"
    Public Const ESTOMA As String = "011"
    Public Const CONTADURIA As String = "018"
    Public Const HUASTECA As String = "092"
    Public Const UAMRA As String = "795"
    Public Const ENFERMERIA As String = "010"
    Public Const CARHS As String = "824"
    Public Const PSICOLOGIA As String = "021"

    Public Const MSG_TITULOS As String = "Existen alumnos que no tienen registrado el número de recibo correspondiente al examen.  No será posible capturar su calificación."
    Public Const NOMBRE_PARCIAL_ORDINARIO As String = "EXAMEN ORDINARIO"

    ''' <summary>
    ''' Shared state read by verificaCiclo. Its first four characters must be a numeric year, and an
    ''' empty value turns rounding off.
    ''' </summary>
    Public clave_ciclo_escolar As String = ""

    Private Const ELECTIVA_COMPLEMENTARIA_OPCION As Short = 13

    ''' <summary>
    ''' Call this before any rounding method. The stored cycle decides whether Redondea_Calificacion
    ''' and Redondea_Calificacion_Posgrado round or pass the grade through.
    ''' </summary>
    Public Sub setCiclo(ByVal ciclo As String)
        clave_ciclo_escolar = ciclo
    End Sub
    Public Function getCiclo() As String
        Return clave_ciclo_escolar
    End Function
    ''' <summary>
    ''' Runs the stored procedure and returns the first column of its first row as an Integer. It
    ''' returns 0 when there is no row, when the value is DB null, or when any error occurs. Errors
    ''' are shown in a message box instead of being thrown, so a caller cannot tell a failure from a
    ''' real zero.
    ''' </summary>
    Public Function ObtenerNumeroParciales(clave_materia As Integer, clave_plan_estudios As Integer, clave_carrera As Integer, cadena As String) As Integer
        Dim num_parciales As Integer = 0 ' Valor predeterminado

        Try
            Using cn As New SqlClient.SqlConnection(cadena)
                Using cmd As New SqlClient.SqlCommand("ObtenerNumeroParciales", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ClaveMateria", clave_materia)
                    cmd.Parameters.AddWithValue("@ClavePlanEstudios", clave_plan_estudios)
                    cmd.Parameters.AddWithValue("@ClaveCarrera", clave_carrera)

                    cn.Open()
                    Dim result As Object = cmd.ExecuteScalar()
                    ' ExecuteScalar returns Nothing when the procedure yields no rows and DBNull
                    ' when the value is null. Both leave the default of 0.
                    If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                        num_parciales = Convert.ToInt32(result)
                    End If
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error al obtener el número de parciales: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return num_parciales
    End Function

    ''' <summary>
    ''' Returns True only when the grade qualifies for an extraordinary exam. Outside DERECHO, a
    ''' number strictly between 4.9 and 6 qualifies, and NP qualifies only for ECONOMIA. In DERECHO,
    ''' NP always qualifies, the same numeric band applies, and SD qualifies only on the last exam
    ''' when the accumulated grade falls in the EXT band. A blank, null or non-numeric grade ends in
    ''' False because any conversion error is swallowed.
    ''' </summary>
    Public Function Valida_Calificacion_ExtraOrdinario2(calificacion As String, contador_calif As Short, num_examenes As Short, contador_lit As Short, calificaciones As Double, facultad As String, clavePlanEstudios As Short, claveCarrera As String) As Boolean
        Try
            If calificacion.Trim() <> "" AndAlso calificacion.Trim().Length > 0 Then
                If facultad <> DERECHO Then
                    If calificacion.Trim().ToUpper() <> "NP" AndAlso calificacion.Trim().ToUpper() <> "SD" Then
                        ' The band is open at both ends: "5.5" and "4.95" pass, while "4.9" and
                        ' "6" do not.
                        If CDbl(calificacion.Trim) > 4.9 AndAlso CDbl(calificacion.Trim) < 6 Then
                            Return True
                        End If
                    Else
                        If calificacion.Trim().ToUpper() = "NP" AndAlso facultad = ECONOMIA Then
                            Return True
                        End If

                    End If
                Else
                    If calificacion.Trim().ToUpper() = "SD" Then
                        ' SD counts only once every exam has been graded (contador_calif =
                        ' num_examenes). The accumulated grade is then classified and must come
                        ' out as EXT.
                        If contador_calif = num_examenes Then
                            If Valida_Tipo_Examen_Derecho2(contador_lit, calificaciones, clavePlanEstudios) = TIPO_EXAM.EXT Then
                                Return True
                            End If
                        End If
                    Else
                        If calificacion.Trim().ToUpper() = "NP" Then
                            Return True
                        Else
                            If CDbl(calificacion.Trim) > 4.9 AndAlso CDbl(calificacion.Trim) < 6 Then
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
    ''' Plans before 2019 and plans from 2019 on use the same thresholds. On the first reception
    ''' (contador_lit 0), 18 to 30 gives ORDINARIO, 15 up to 18 gives EXT and 0 up to 15 gives TIT;
    ''' for example, 16.5 gives EXT. The second reception splits only at 15, and later attempts
    ''' always give REG. A negative contador_lit, or a first-reception total below 0 or above 30,
    ''' reaches End Function and returns the enum's default value.
    ''' </summary>
    Public Function Valida_Tipo_Examen_Derecho2(contador_lit As Short, calificaciones As Double, clavePlanEstudios As Short) As Comunes.TIPO_EXAM

        If clavePlanEstudios < 2019 Then
            If contador_lit = 0 Then 'Caso donde es la primera recepcion
                If calificaciones >= 18 AndAlso calificaciones <= 30 Then
                    Return TIPO_EXAM.ORDINARIO
                Else
                    If calificaciones >= 15 AndAlso calificaciones < 18 Then
                        Return TIPO_EXAM.EXT
                    Else
                        If calificaciones >= 0 AndAlso calificaciones < 15 Then
                            Return TIPO_EXAM.TIT
                        Else

                        End If
                    End If
                End If
            ElseIf contador_lit = 1 Then ' Caso donde es la segunda recepcion
                If calificaciones >= 15 Then
                    Return TIPO_EXAM.EXT
                Else
                    If calificaciones < 15 Then
                        Return TIPO_EXAM.TIT
                    Else

                    End If
                End If
            ElseIf contador_lit > 1 Then ' Caso donde ya es tercer intento
                Return TIPO_EXAM.REG
            Else

            End If
        Else
            If contador_lit = 0 Then 'Caso donde es la primera recepcion
                If calificaciones >= 18 AndAlso calificaciones <= 30 Then
                    Return TIPO_EXAM.ORDINARIO
                Else
                    If calificaciones >= 15 AndAlso calificaciones < 18 Then
                        Return TIPO_EXAM.EXT
                    Else
                        If calificaciones >= 0 AndAlso calificaciones < 15 Then
                            Return TIPO_EXAM.TIT
                        Else

                        End If
                    End If
                End If
            ElseIf contador_lit = 1 Then ' Caso donde es la segunda recepcion
                If calificaciones >= 15 Then
                    Return TIPO_EXAM.EXT
                Else
                    If calificaciones < 15 Then
                        Return TIPO_EXAM.TIT
                    Else

                    End If
                End If
            ElseIf contador_lit > 1 Then ' Caso donde ya es tercer intento
                Return TIPO_EXAM.REG
            Else

            End If
        End If
    End Function

    ''' <summary>
    ''' Uses the same bands as the DERECHO classification without a plan check. A first-reception
    ''' total of 31 or -1, or a negative contador_lit, returns the enum's default value.
    ''' </summary>
    Public Function Valida_Tipo_Examen_Medicina(ByVal contador_lit As Short, ByVal calificaciones As Double) As TIPO_EXAM
        If contador_lit = 0 Then 'Caso donde es la primera recepcion
            If calificaciones >= 18 AndAlso calificaciones <= 30 Then
                Return TIPO_EXAM.ORDINARIO
            Else
                If calificaciones >= 15 AndAlso calificaciones < 18 Then
                    Return TIPO_EXAM.EXT
                Else
                    If calificaciones >= 0 AndAlso calificaciones < 15 Then
                        Return TIPO_EXAM.TIT
                    Else

                    End If
                End If
            End If
        ElseIf contador_lit = 1 Then ' Caso donde es la segunda recepcion
            If calificaciones >= 15 Then
                Return TIPO_EXAM.EXT
            Else
                If calificaciones < 15 Then
                    Return TIPO_EXAM.TIT
                Else

                End If
            End If
        ElseIf contador_lit > 1 Then ' Caso donde ya es tercer intento
            Return TIPO_EXAM.REG
        End If

    End Function


    ''' <summary>
    ''' Thresholds scale with the number of exams: 6 and 5 points per exam. With 3 exams, 18 or more
    ''' gives ORDINARIO, 15 up to 18 gives EXT and 0 up to 15 gives TIT. With 0 exams, any
    ''' non-negative total gives ORDINARIO. A negative total returns the enum's default value.
    ''' </summary>
    Public Function Valida_Tipo_Examen_Promedio_Parcial(ByVal num_examenes As Short, ByVal calificaciones As Double) As TIPO_EXAM
        If calificaciones >= 6 * num_examenes Then
            Return TIPO_EXAM.ORDINARIO
        Else
            If calificaciones >= 5 * num_examenes AndAlso calificaciones < 6 * num_examenes Then
                Return TIPO_EXAM.EXT
            Else
                If calificaciones >= 0 AndAlso calificaciones < 5 * num_examenes Then
                    Return TIPO_EXAM.TIT
                Else

                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' An explicit modality code takes precedence and is mapped by Regresa_TipoSD. Without one, the
    ''' type comes from the grade: SD gives RM, NP gives EE, and AC or NA gives NA. Otherwise 6 or
    ''' more gives EO, 5 up to 6 gives EE and below 5 gives ET; for example, "5.4" gives EE.
    ''' Non-numeric text or a null grade raises an exception that is caught and returned as NA.
    ''' </summary>
    Public Function Regresa_TipoSDxCalificacion(ByVal calificacion As String, ByVal tipo_modalidad_sd As String) As TIPO_SD
        Try
            If tipo_modalidad_sd Is Nothing Then
                If calificacion.Trim.ToUpper = "SD" Then
                    Return TIPO_SD.RM
                Else
                    If calificacion.Trim.ToUpper = "NP" Then
                        Return TIPO_SD.EE
                    Else
                        If calificacion.Trim.ToUpper = "AC" OrElse calificacion.Trim.ToUpper = "NA" Then
                            Return TIPO_SD.NA
                        Else
                            If CDbl(calificacion) >= 6 Then
                                Return TIPO_SD.EO
                            Else
                                If CDbl(calificacion) >= 5 AndAlso CDbl(calificacion) < 6 Then
                                    Return TIPO_SD.EE
                                Else
                                    If CDbl(calificacion) < 5 Then
                                        Return TIPO_SD.ET
                                    Else
                                        Return TIPO_SD.NA
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return TIPO_SD.NA
        End Try
        ' Codes that Regresa_TipoSD does not recognise come back as 0, and that 0 is cast to the
        ' enum unchecked.
        Return CType(Regresa_TipoSD(tipo_modalidad_sd), TIPO_SD)

    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive, so "eo" and Nothing fall through and return 0. "NA"
    ''' and "NA2" both collapse to NA.
    ''' </summary>
    Public Function Regresa_TipoSD(ByVal tipo_modalidad_sd As String) As Short
        Try
            Select Case tipo_modalidad_sd
                Case "EO"
                    Return TIPO_SD.EO
                Case "EE"
                    Return TIPO_SD.EE
                Case "ET"
                    Return TIPO_SD.ET
                Case "NA2", "NA" 'NA1 ES  acredita en total y NA2 acredita en prueba escrita
                    Return TIPO_SD.NA
                Case "RM"
                    Return TIPO_SD.RM
            End Select
        Catch ex As Exception

        End Try

        Return 0
    End Function
    ''' <summary>
    ''' This is the inverse of Regresa_TipoSD, so a round trip of "NA2" comes back as "NA". Values
    ''' outside the enum's five members return "".
    ''' </summary>
    Public Function Regresa_CadenaTipoSD(ByVal tipo_modalidad_sd As Short) As String
        Try
            Select Case tipo_modalidad_sd
                Case TIPO_SD.EO
                    Return "EO"
                Case TIPO_SD.EE
                    Return "EE"
                Case TIPO_SD.ET
                    Return "ET"
                Case TIPO_SD.NA
                    Return "NA"
                Case TIPO_SD.RM
                    Return "RM"
            End Select
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' True only for the first partial while the ordinary flag is set. Every other exam type
    ''' returns False even when ordinario is True.
    ''' </summary>
    Public Function Es_Ordinario(ByVal obj_tipo_examen As TIPOSEXAMEN_MEDICINA, ByVal ordinario As Boolean) As Boolean
        If ordinario = True AndAlso obj_tipo_examen = TIPOSEXAMEN_MEDICINA.PARCIAL1 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function Es_Parcial(ByVal ordinario As Boolean) As Boolean
        If ordinario = False Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Accepts only AC or NA, ignoring case and surrounding spaces, and returns the trimmed text
    ''' with its original case. Anything else, including numbers, returns "" and sets insertar to
    ''' False.
    ''' </summary>
    Private Function ValidaCalificacionSS(ByVal bandera_es_servicio_social As Boolean, ByVal cal As String, ByRef insertar As Boolean) As String


        If cal.ToUpper.Trim = "AC" OrElse cal.ToUpper.Trim = "NA" Then
            insertar = True
            Return cal.Trim
        End If
        insertar = False
        Return ""

    End Function
    ''' <summary>
    ''' Validation uses EsValida_Final's default areas (10 against 5), so SD, NP and blank pass
    ''' while AC and NA fail. Invalid text returns "". For licenciatura ("L"), only HABITAT and
    ''' MEDICINA are rounded, and other faculties get the text back untrimmed. Any other grade level
    ''' uses the posgrado rounding, which has a higher threshold.
    ''' </summary>
    Private Function ValidaCalificacionNormal(ByVal facultad As String, ByVal cal As String, ByVal claveGrado As Char, ByRef errore As String, ByRef es_valida As Boolean) As String
        es_valida = EsValida_Final(cal, 10, 20, 0, 5)
        If es_valida Then
            If claveGrado = "L" Then
                If facultad = HABITAT OrElse facultad = MEDICINA Then 'INICIO LICENCIATURA FACULTAD DE MEDICINA O HABITAT

                    Return Redondea_Calificacion(cal, errore)
                Else 'FIN LICENCIATURA FACULTAD DE MEDICINA O HABITAT
                    Return cal

                End If
            Else
                Return Redondea_Calificacion_Posgrado(cal)
            End If
        End If


        Return ""
    End Function
    ''' <summary>
    ''' Each exam type reads its own column, and REGULAR and PASANTIA both read regularizacion. An
    ''' empty cell returns "" with insertar = True, except in Case Else, which sets insertar =
    ''' False.
    ''' </summary>
    Public Function Regresa_CalificacionxTipoExamen_Final_WIN(ByVal tipo_examen As TIPOSEXAMEN_MEDICINA, ByVal renglon As DataGridViewRow, ByRef es_valida As Boolean, ByRef insertar As Boolean, ByRef errore As String, ByVal facultad As String, ByVal banderaServicioSocial As Boolean, ByVal claveGrado As Char, Optional area_materia As Short = 10, Optional nivel_servicio_social As Short = 20, Optional nivel_materia As Short = 0, Optional area_ss As Short = 5, Optional redondear As Boolean = True) As String

        Select Case tipo_examen
            Case TIPOSEXAMEN_MEDICINA.ORDINARIO
                ' A cell counts as empty when its value is either DBNull or Nothing.
                If renglon.Cells.Item("ordinario").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("ordinario").Value IsNot Nothing Then

                    ' With the service flag set, the grade takes the AC/NA path whatever the
                    ' faculty. In that case es_valida keeps whatever value the caller passed in.
                    If facultad = MEDICINA AndAlso banderaServicioSocial = True Then
                        Return ValidaCalificacionSS(banderaServicioSocial, CStr(renglon.Cells.Item("ordinario").Value), insertar)
                    End If
                    If banderaServicioSocial = True Then
                        Return ValidaCalificacionSS(banderaServicioSocial, CStr(renglon.Cells.Item("ordinario").Value), insertar)
                    End If
                    ' When redondear is False, the raw cell text is returned and insertar is set
                    ' without any validation.
                    If redondear = True Then
                        Dim cal As String = ValidaCalificacionNormal(facultad, CStr(renglon.Cells.Item("ordinario").Value), claveGrado, errore, es_valida)
                        ' insertar is only ever raised here and never cleared. An invalid grade
                        ' therefore leaves the caller's value in place, alongside es_valida =
                        ' False and a "" result.
                        If es_valida = True Then
                            insertar = True
                        End If

                        Return cal
                    Else
                        insertar = True
                        Return CStr(renglon.Cells.Item("ordinario").Value)
                    End If
                Else
                    insertar = True
                    Return ""
                End If
            Case TIPOSEXAMEN_MEDICINA.EXTRAORDINARIO
                If renglon.Cells.Item("extraordinario").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("extraordinario").Value IsNot Nothing Then
                    ' In this and the remaining typed branches, a filled cell reports only through
                    ' es_valida and never touches insertar.
                    Return ValidaCalificacionNormal(facultad, CStr(renglon.Cells.Item("extraordinario").Value), claveGrado, errore, es_valida)
                Else
                    insertar = True
                    Return ""
                End If

            Case TIPOSEXAMEN_MEDICINA.TITULO
                If renglon.Cells.Item("titulo").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("titulo").Value IsNot Nothing Then
                    ' The cell value is an Object that is converted implicitly to the String
                    ' parameter.
                    Return ValidaCalificacionNormal(facultad, renglon.Cells.Item("titulo").Value, claveGrado, errore, es_valida)
                Else
                    insertar = True
                    Return ""
                End If
            Case TIPOSEXAMEN_MEDICINA.REGULAR
                If renglon.Cells.Item("regularizacion").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("regularizacion").Value IsNot Nothing Then
                    Return ValidaCalificacionNormal(facultad, renglon.Cells.Item("regularizacion").Value, claveGrado, errore, es_valida)

                Else
                    insertar = True
                    Return ""
                End If
            Case TIPOSEXAMEN_MEDICINA.PASANTIA
                If renglon.Cells.Item("regularizacion").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("regularizacion").Value IsNot Nothing Then
                    Return ValidaCalificacionNormal(facultad, renglon.Cells.Item("regularizacion").Value, claveGrado, errore, es_valida)
                Else
                    insertar = True
                    Return ""
                End If
            Case Else
                If renglon.Cells.Item("ordinario").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("ordinario").Value IsNot Nothing Then
                    insertar = True
                    Return CStr(renglon.Cells.Item("ordinario").Value).Trim
                Else
                    insertar = False
                    Return ""
                End If
        End Select

    End Function
    ''' <summary>
    ''' For the service-social combination (area_materia = area_ss and nivel_servicio_social =
    ''' nivel_materia), AC and NA are accepted. Otherwise SD, NP and a blank string are accepted.
    ''' Any other text must parse as a Double from 0 to 10, both ends included: "10" passes, while
    ''' "10.5", "-1" and "abc" fail. Nothing returns False.
    ''' </summary>
    Public Function EsValida_Final(ByVal calificacion As String, Optional area_materia As Short = 10, Optional nivel_servicio_social As Short = 20, Optional nivel_materia As Short = 0, Optional area_ss As Short = 5) As Boolean
        Dim cal As Double = 0
        If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing Then
            Try
                If area_materia = area_ss AndAlso nivel_servicio_social = nivel_materia Then
                    If calificacion.ToUpper.Trim() = "AC" OrElse calificacion.ToUpper.Trim = "NA" Then
                        Return True
                    End If
                Else

                    If calificacion.ToUpper.Trim = "SD" OrElse calificacion.ToUpper.Trim() = "NP" Then
                        Return True
                    End If
                    If calificacion.Trim = "" Then
                        Return True
                    End If
                End If
                ' A parse failure lands in the Catch block and returns False, before the range
                ' check below.
                cal = CDbl(calificacion)

            Catch ex As Exception
                Return False
            End Try
            If CDbl(calificacion) > 10 OrElse CDbl(calificacion) < 0 Then
                Return False

            End If
        Else
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Nothing or "" returns False and sets insertar to True. SD or NP returns True and leaves
    ''' insertar unchanged. A number from 0 to 10 returns True and sets insertar to False. An
    ''' out-of-range or non-numeric value returns False and leaves insertar unchanged.
    ''' </summary>
    Public Function EsValida_Final_Titulo(ByVal calificacion As String, ByRef insertar As Boolean) As Boolean
        Dim cal As Double = 0

        If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing AndAlso calificacion <> "" Then
            Try
                If calificacion.Trim.ToUpper = "SD" OrElse calificacion.Trim.ToUpper() = "NP" Then
                    Return True
                End If
                cal = CDbl(calificacion)
            Catch ex As Exception
                Return False
            End Try
            If CDbl(calificacion) > 10 OrElse CDbl(calificacion) < 0 Then
                Return False

            End If


        Else
            insertar = True
            Return False
        End If
        insertar = False
        Return True
    End Function
    ''' <summary>
    ''' TITULO reads titulo and every other type reads regularizacion. Licenciatura rounding is
    ''' applied whatever the faculty, and it follows the cycle stored by setCiclo. An empty cell or
    ''' any error returns "".
    ''' </summary>
    Public Function Regresa_CalificacionxTipoExamen_Titulo_WIN(ByVal tipo_examen As TIPOSEXAMEN_MEDICINA, ByVal renglon As DataGridViewRow, ByRef errore As String, ByVal ciclo_escolar As String) As String
        Try

            Select Case tipo_examen
                Case TIPOSEXAMEN_MEDICINA.TITULO
                    If renglon.Cells.Item("titulo").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("titulo").Value IsNot Nothing Then

                        ' Any exception, including a failed conversion of the cell value to
                        ' String, is swallowed and yields "". Rounding problems themselves are
                        ' reported through errore.
                        Return Redondea_Calificacion(renglon.Cells.Item("titulo").Value, errore)

                    End If
                Case Else
                    If renglon.Cells.Item("regularizacion").Value IsNot DBNull.Value AndAlso renglon.Cells.Item("regularizacion").Value IsNot Nothing Then
                        Return Redondea_Calificacion(renglon.Cells.Item("regularizacion").Value, errore)
                    End If
            End Select
        Catch ex As Exception

        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Returns True only when the stored cycle begins with a year of 2021 or earlier: "2020..."
    ''' gives True and "2022..." gives False. An empty cycle gives False. A cycle shorter than four
    ''' characters, or one that does not start with digits, throws here, and this method does not
    ''' catch it.
    ''' </summary>
    Public Function verificaCiclo() As Boolean
        If clave_ciclo_escolar <> "" Then

            Dim anio As String = clave_ciclo_escolar.Substring(0, 4)
            Dim aniopaso As Short = Convert.ToInt16(anio)

            If aniopaso <= 2021 Then
                Return True
            End If
            Return False
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Rounds licenciatura grades above 6 to the nearest half point using only the first decimal
    ''' digit. Blank, NP, SD, AC, NADA and CS pass through unchanged. NA is not in that list, so it
    ''' fails the Double conversion, sets errore and is returned as given.
    ''' </summary>
    Public Function Redondea_Calificacion(ByVal cal_tmp As String, ByRef errore As String) As String

        Dim resturnoCalifi As String = cal_tmp
        If cal_tmp.Trim <> "" AndAlso cal_tmp.Trim.ToUpper <> "NP" AndAlso cal_tmp.Trim.ToUpper <> "SD" AndAlso cal_tmp.Trim.ToUpper() <> "AC" AndAlso cal_tmp.Trim.ToUpper.Trim <> "NADA" AndAlso cal_tmp.Trim.ToUpper <> "CS" Then
            Try
                Dim cal As Double
                ' The text is converted to Double and back, which drops trailing zeros: "7.50"
                ' becomes "7.5" and "8.00" becomes "8". That is why a whole-number grade has no
                ' '.' below.
                cal = cal_tmp
                resturnoCalifi = cal

                Dim entero As String = ""
                Dim decimales As String = ""

                ' Grades of 6 or less are only trimmed; for example, "5.8" stays "5.8".
                If cal > 6 Then
                    ' For cycles after 2021, or with no cycle set, the trimmed input is returned,
                    ' and "10.00" is the only text rewritten (as "10.0").
                    If verificaCiclo() Then

                        If resturnoCalifi.IndexOf("."c) <> -1 Then
                            entero = resturnoCalifi.Substring(0, resturnoCalifi.IndexOf("."))
                            decimales = resturnoCalifi.Substring(resturnoCalifi.IndexOf(".") + 1, 1)

                            ' A first decimal of 3 to 7 becomes .5, 8 or 9 carries into the
                            ' integer part, and 0 to 2 becomes .0. So "7.36" gives "07.5", "8.85"
                            ' gives "09.0" and "9.9" gives "10.0".
                            If CInt(decimales) >= 3 AndAlso CInt(decimales) <= 7 Then
                                decimales = "5"
                            ElseIf CInt(decimales) > 7 Then
                                decimales = "0"
                                entero = CInt(entero) + 1
                            ElseIf CInt(decimales) < 3 Then
                                decimales = "0"


                            End If

                            ' Integer parts below 10 get a leading zero so that every result has
                            ' the two-digit form "07.5".
                            If CDbl(entero) < 10 Then
                                resturnoCalifi = "0" & entero & "." & decimales
                            Else
                                resturnoCalifi = entero + "." + decimales
                            End If
                        Else
                            ' A whole number keeps its original text, so "8.00" is returned as
                            ' "8.00" rather than "8.0". Only "10.00" is normalised.
                            resturnoCalifi = IIf(cal_tmp.Trim = "10.00", "10.0", cal_tmp.Trim)

                        End If
                    Else
                        cal_tmp = IIf(cal_tmp.Trim = "10.00", "10.0", cal_tmp.Trim)
                        Return cal_tmp
                    End If

                Else
                    resturnoCalifi = cal_tmp.Trim
                End If
            Catch ex As Exception
                ' After a failed conversion, resturnoCalifi still holds the original input, so the
                ' caller gets the input back together with this message.
                errore = "Ocurrió un error al redondear la calificación"
            End Try


        End If
        Return resturnoCalifi
    End Function
    ''' <summary>
    ''' Uses the same half-point rule as Redondea_Calificacion, but only for grades above 7: "7.0"
    ''' is untouched and "7.4" gives "07.5". There is no Try here, so unlisted non-numeric text
    ''' throws to the caller. For cycles after 2021, the untrimmed input is returned without the
    ''' "10.00" rewrite.
    ''' </summary>
    Public Function Redondea_Calificacion_Posgrado(ByVal cal_tmp As String) As String

        Dim resturnoCalifi As String = cal_tmp
        If cal_tmp.Trim <> "" AndAlso cal_tmp.Trim.ToUpper <> "NP" AndAlso cal_tmp.Trim.ToUpper <> "SD" AndAlso cal_tmp.Trim.ToUpper() <> "AC" AndAlso cal_tmp.Trim.ToUpper.Trim <> "NADA" AndAlso cal_tmp.Trim.ToUpper <> "CS" Then

            Dim cal As Double

            cal = cal_tmp
            resturnoCalifi = cal

            Dim entero As String = ""
            Dim decimales As String = ""

            If cal > 7 Then
                If verificaCiclo() Then

                    If resturnoCalifi.IndexOf("."c) <> -1 Then
                        entero = resturnoCalifi.Substring(0, resturnoCalifi.IndexOf("."))
                        decimales = resturnoCalifi.Substring(resturnoCalifi.IndexOf(".") + 1, 1)

                        If CInt(decimales) >= 3 AndAlso CInt(decimales) <= 7 Then
                            decimales = "5"
                        ElseIf CInt(decimales) > 7 Then
                            decimales = "0"
                            entero = CInt(entero) + 1
                        ElseIf CInt(decimales) < 3 Then
                            decimales = "0"


                        End If

                        If CDbl(entero) < 10 Then
                            resturnoCalifi = "0" & entero & "." & decimales
                        Else
                            resturnoCalifi = entero & "." & decimales
                        End If
                    Else
                        resturnoCalifi = IIf(cal_tmp.Trim = "10.00", "10.0", cal_tmp.Trim)

                    End If
                Else
                    Return cal_tmp
                End If

            Else
                resturnoCalifi = cal_tmp.Trim
            End If

        End If
        Return resturnoCalifi
    End Function

    ''' <summary>
    ''' Keeps one decimal, raising it by one when the second decimal is above 5, and ignores any
    ''' later digits. "7.46" gives "07.5", "7.45" gives "07.4" and "7.469" gives "07.5". Unlisted
    ''' non-numeric text throws to the caller.
    ''' </summary>
    Public Function Redondea_Calificacion_Decimales(ByVal cal_tmp As String) As String

        Dim resturnoCalifi As String = cal_tmp

        If cal_tmp.Trim.ToUpper <> "NP" AndAlso cal_tmp.Trim.ToUpper <> "SD" AndAlso cal_tmp.Trim.ToUpper() <> "AC" AndAlso cal_tmp.Trim.ToUpper.Trim <> "NADA" AndAlso cal_tmp.Trim <> "" AndAlso cal_tmp.Trim.ToUpper <> "CS" Then

            Dim cal As Double

            cal = cal_tmp
            resturnoCalifi = cal

            Dim entero As String = ""
            Dim decimales As String = ""

            If resturnoCalifi.IndexOf("."c) <> -1 Then
                entero = resturnoCalifi.Substring(0, resturnoCalifi.IndexOf("."))
                ' Double drops trailing zeros, so "7.5" reads as "7.50".
                decimales = (resturnoCalifi & "0").Substring(resturnoCalifi.IndexOf(".") + 1, 2)
                ' The first digit is the kept decimal, and the second decides whether that decimal
                ' is raised.
                Dim decimales_real As Short = CShort(decimales.Substring(0, 1))
                Dim decimales_siguiente As Short = CShort(decimales.Substring(1, 1))
                If decimales_siguiente > 5 Then
                    'Incrementa
                    If decimales_real < 9 OrElse CDbl(entero) > 5 Then
                        decimales_real = decimales_real + 1
                    End If

                    ' The carry into the integer part also needs an integer part above 5, so
                    ' "8.96" gives "09.0".
                    If decimales_real > 9 Then
                        If CDbl(entero) > 5 Then
                            entero = CInt(entero) + 1
                            decimales_real = 0
                        End If

                    End If
                End If
                ' Integer parts below 10 are padded with a leading zero, as in the other rounding
                ' methods.
                If CDbl(entero) < 10 Then
                    resturnoCalifi = "0" & entero & "." & decimales_real.ToString
                Else
                    resturnoCalifi = entero & "." & decimales_real.ToString
                End If
            Else
                ' Only 0 and 10 are reformatted, as "0.00" and "10.0". Any other whole number
                ' comes back as the Double text, so "8.00" gives "8".
                If CDbl(cal_tmp) = 0 Then
                    resturnoCalifi = "0.00"
                ElseIf CDbl(cal_tmp) = 10 Then
                    resturnoCalifi = "10.0"
                End If
            End If
        End If
        Return resturnoCalifi
    End Function
End Class
