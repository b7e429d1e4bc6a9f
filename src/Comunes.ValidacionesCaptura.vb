' Validates and normalizes what is captured when grades are recorded: grade text, dates, and the
' list of subject keys to look up in a student's kardex. Grade strings are checked by
' EsValida_Formatear and then padded to a two-digit integer part with at least one decimal; a set
' of text codes passes through unchanged, and "-1" marks an invalid grade. The date checks return
' an empty string when a date is accepted and a Spanish message otherwise. Database reads run
' stored procedures through a SqlDataAdapter, and on failure they set a ByRef message and return
' Nothing. Regresa_ListaClaves_Buscar_Kardex merges the tables of one such query into a list of
' keys with no duplicates.
Imports System.Data.SqlClient

Partial Public Class Comunes

#Region "Captura Calificacion - validaciones"

    ''' <summary>
    ''' Returns a Nothing or blank input unchanged, "-1" when EsValida_Formatear rejects the text,
    ''' and otherwise the grade rounded as the faculty rules below require and then padded by its
    ''' length. For example, "7" becomes "07.0" and "7.567" becomes "07.56" before decimal rounding.
    ''' The redondear flag is only consulted on the MEDICINA branch.
    ''' </summary>
    Public Function Formatear_Calificacion_WEB(ByVal calificacion As String, ByVal facultad As String, ByVal tipo_examen_actual As TIPOSEXAMEN_MEDICINA, ByVal ordinario As Boolean, Optional ByVal redondear As Boolean = True) As String

        If Not calificacion Is Nothing Then
            If calificacion.Trim <> "" Then
                If calificacion.Trim.Length > 0 Then
                    ' The codes NP, SD, AC and NA are returned upper-cased and trimmed before any
                    ' numeric check, so they never reach the "-1" result.
                    If calificacion.ToUpper.Trim = "NP" _
                    OrElse calificacion.ToUpper.Trim = "SD" OrElse calificacion.ToUpper.Trim = "AC" _
                    OrElse calificacion.ToUpper.Trim = "NA" Then
                        Return calificacion.ToUpper.Trim
                    End If

                    ' Validation sees the trimmed, upper-cased text, but the value that goes on to
                    ' be formatted is the original, with only its inner spaces removed.
                    If EsValida_Formatear(calificacion.ToUpper.Trim) Then
                        If calificacion.IndexOf(" ") <> -1 Then
                            calificacion = calificacion.Replace(" ", "")
                        End If

                        ' Outside MEDICINA every ordinario grade is rounded. In MEDICINA a grade
                        ' is rounded only when it is ordinario, redondear is True, and the exam
                        ' type is not a partial average, ordinary exam or extraordinary exam.
                        If facultad <> MEDICINA Then
                            If ordinario Then
                                calificacion = Redondea_Calificacion(calificacion, "")
                            End If
                        Else
                            If ordinario AndAlso tipo_examen_actual <> TIPOSEXAMEN_MEDICINA.PROMEDIO_PARCIAL AndAlso tipo_examen_actual <> TIPOSEXAMEN_MEDICINA.EXAMEN_ORDINARIO AndAlso tipo_examen_actual <> TIPOSEXAMEN_MEDICINA.EXAMEN_EXTRAORDINARIO Then
                                If redondear Then
                                    calificacion = Redondea_Calificacion(calificacion, "")
                                End If
                            End If
                        End If

                        ' The padding below is chosen by the string's length after rounding,
                        ' because the shape of the string decides where the "0" and the ".0" have
                        ' to go.
                        If calificacion.Length = 1 Then
                            calificacion = "0" & calificacion & ".0"
                        ElseIf calificacion.Length = 2 Then
                            ' A point at index 1 gives "7." → "07.0". A point at index 0 gives
                            ' ".5" → "00.5". With no point, "10" becomes "10.0".
                            If calificacion.IndexOf(".") <> -1 Then
                                Dim indice As Integer = calificacion.IndexOf(".")
                                If indice = 1 Then
                                    calificacion = "0" & calificacion & "0"
                                Else
                                    calificacion = "00" & calificacion
                                End If
                            Else
                                calificacion = calificacion & ".0"
                            End If
                        ElseIf calificacion.Length = 3 Then
                            ' The string "10." only needs its trailing zero. A point at index 0
                            ' keeps just one decimal, so ".55" → ".5" → "00.5", and a point at
                            ' index 1 gives "7.5" → "07.5".
                            If calificacion.IndexOf(".") <> -1 AndAlso calificacion = "10." Then
                                calificacion = calificacion & "0"
                            Else
                                If calificacion.IndexOf(".") <> -1 Then
                                    Dim con As Integer = calificacion.IndexOf(".")

                                    If con = 0 Then
                                        calificacion = "00" & calificacion.Remove(con + 2, 1)
                                    Else
                                        calificacion = "0" & calificacion
                                    End If
                                Else
                                    ' A three-character string with no point, such as "007",
                                    ' cannot be padded and is marked "-1".
                                    If calificacion.IndexOf(".") = -1 Then
                                        calificacion = "-1"
                                    Else
                                        calificacion = "0" & calificacion
                                    End If
                                End If
                            End If
                        ElseIf calificacion.Length = 4 Then

                            Dim con As Integer = calificacion.IndexOf(".")

                            ' A point at index 1 or 0 drops the last character and prefixes "0",
                            ' so "7.55" becomes "07.5" (truncated, not rounded). A point at index
                            ' 2, as in "09.5", is already in the target shape.
                            If con = 1 OrElse con = 0 Then
                                calificacion = "0" & calificacion.Remove(calificacion.Length - 1, 1)
                            ElseIf con = 2 Then
                                calificacion = calificacion
                            Else
                                ' With the point at index 3, "010." becomes "010", then "10", then
                                ' "10.0".
                                If con = 3 Then
                                    calificacion = calificacion.Remove(calificacion.Length - 1, 1)
                                    calificacion = calificacion.Remove(0, 1)
                                    calificacion = calificacion & ".0"
                                End If

                                ' Any remaining value equal to zero, such as "0000", is normalized
                                ' to "00.0", and text that CDbl cannot parse becomes "-1".
                                Try
                                    If CDbl(calificacion) = 0 Then
                                        calificacion = "00.0"
                                    End If
                                Catch ex As Exception
                                    calificacion = "-1"
                                End Try
                            End If
                        ElseIf calificacion.Length > 4 Then

                            ' Longer strings with the point at index 1 keep two decimals, so
                            ' "7.567" → "07.56", and are then passed through decimal rounding.
                            ' Other long strings are left unchanged unless they equal zero or fail
                            ' to parse.
                            Dim con As Integer = calificacion.IndexOf(".")

                            If con = 1 Then
                                calificacion = "0" & calificacion.Remove(4)
                                calificacion = Redondea_Calificacion_Decimales(calificacion)
                            Else
                                If calificacion = "10.00" Then
                                    calificacion = calificacion
                                Else
                                    Try
                                        If CDbl(calificacion) = 0 Then
                                            calificacion = "00.0"
                                        End If
                                    Catch ex As Exception
                                        calificacion = "-1"
                                    End Try
                                End If
                            End If
                        End If
                    Else
                        ' Text that fails validation (non-numeric, negative, above 10, SD or NP)
                        ' is reported with the same "-1" marker used for unpaddable input.
                        calificacion = "-1"
                    End If
                End If
            End If
        End If

        Return calificacion

    End Function

    ''' <summary>
    ''' Accepts only non-empty text that CDbl can parse to a value from 0 to 10 inclusive, so "10"
    ''' passes and "10.5" and "-1" fail. CDbl follows the current culture's decimal separator.
    ''' </summary>
    Public Function EsValida_Formatear(ByVal calificacion As String) As Boolean

        Dim cal As Double = 0

        If Not calificacion Is DBNull.Value AndAlso Not calificacion Is Nothing AndAlso calificacion <> "" Then
            Try
                ' SD and NP are rejected here, so a caller that must accept them has to test for
                ' them first, as Formatear_Calificacion_WEB does.
                If calificacion.Trim.ToUpper = "SD" OrElse calificacion.Trim.ToUpper = "NP" Then
                    Return False
                Else
                    cal = CDbl(calificacion)
                    If cal < 0 Then
                        Return False
                    End If
                End If
            Catch ex As Exception
                Return False
            End Try

            ' The parse here cannot throw, because the Try above already returned False for any
            ' text CDbl rejects.
            If CDbl(calificacion) > 10 Then
                Return False
            End If
        Else
            Return False
        End If

        Return True

    End Function

#End Region

#Region "Registro de Calificaciones"

    ''' <summary>
    ''' Returns an empty string when the date is accepted, and otherwise one message naming
    ''' cadena_fecha. The checks run in order: the date is present, it is not after today, the cycle
    ''' dates were loaded, and the date lies inside the cycle window.
    ''' </summary>
    Public Function Valida_Fecha(ByVal tb_fecha As String, ByVal DT_fechas_ciclo_escolar As DataTable, ByVal ciclo As String, ByVal periodo As String, ByVal cadena_fecha As String) As String

        Dim error_generado As String = ""

        Try
            ' Under VB string comparison, Nothing = "" is True, so a Nothing date also gets the
            ' "select a date" message.
            If tb_fecha = "" OrElse tb_fecha Is Nothing Then
                error_generado = "Es necesario seleccionar la fecha de " & cadena_fecha
                Return error_generado
            Else

                ' Going through ToShortDateString and back to Date drops the time part, so the
                ' comparison with Today.Date is by calendar day only.
                Dim fecha As Date = CDate(tb_fecha).ToShortDateString

                If fecha > Today.Date Then
                    error_generado = "No es posible seleccionar una fecha " & cadena_fecha & " posterior a la fecha actual."
                ElseIf Not DT_fechas_ciclo_escolar Is Nothing AndAlso DT_fechas_ciclo_escolar.Rows.Count > 0 Then
                    ' This Try also catches exceptions thrown inside Validar_Fecha_Semestre, such
                    ' as the one for an unknown periodo. Those surface as the "fecha no válida"
                    ' message.
                    error_generado = Validar_Fecha_Semestre(DT_fechas_ciclo_escolar, ciclo, periodo, tb_fecha, cadena_fecha)
                Else
                    error_generado = "No fué posible cargar las fechas del ciclo escolar."
                End If
            End If

        Catch ex As Exception
            error_generado = "La fecha de " & cadena_fecha & " no es válida."
        End Try

        Return error_generado

    End Function

    ''' <summary>
    ''' Checks the captured date against the rows whose clave_ciclo_escolar and periodo match. The
    ''' window runs from a start date derived from the cycle text to that row's fin_semestre. It
    ''' returns the first violation found, or an empty string when no row matches or every matching
    ''' row accepts the date.
    ''' </summary>
    Private Function Validar_Fecha_Semestre(ByVal DT_fechas_ciclo_escolar As DataTable, ByVal ciclo As String, ByVal periodo As String, ByVal fecha_capturada As String, ByVal cadena_fecha As String) As String

        Dim mensaje_error As String = ""

        For i As Short = 0 To DT_fechas_ciclo_escolar.Rows.Count - 1
            If DT_fechas_ciclo_escolar.Rows(i).Item("clave_ciclo_escolar") = ciclo Then
                If DT_fechas_ciclo_escolar.Rows(i).Item("periodo") = periodo Then

                    Dim fecha As String = ""

                    ' The cycle key is read as two four-digit years at positions 0 and 5. For
                    ' "2020-2021", S1 starts 01/08/2020, S2 01/01/2021, IV 01/12/2020 and VE
                    ' 01/06/2021.
                    If periodo = "S1" Then
                        fecha = "01/08/" & ciclo.Substring(0, 4)
                    ElseIf periodo = "S2" Then
                        fecha = "01/01/" & ciclo.Substring(5, 4)
                    ElseIf periodo = "IV" Then
                        fecha = "01/12/" & ciclo.Substring(0, 4)
                    ElseIf periodo = "VE" Then
                        fecha = "01/06/" & ciclo.Substring(5, 4)
                    End If

                    ' The start text is written day/month/year, so it gives the intended date only
                    ' under a culture that reads that order. For any other periodo the text stays
                    ' empty, and Convert.ToDateTime("") throws a FormatException.
                    Dim fecha_inicio As Date = Convert.ToDateTime(fecha).ToShortDateString

                    ' Both branches apply the same pair of checks: the date must not be before the
                    ' derived start and must not be after the row's fin_semestre. The times are
                    ' dropped on both sides.
                    If periodo = "S1" OrElse periodo = "IV" OrElse periodo = "VE" Then
                        If CDate(fecha_capturada).ToShortDateString < CDate(fecha_inicio.ToShortDateString) Then
                            mensaje_error = "La fecha de " & cadena_fecha & " no puede ser menor que: " & vbNewLine & vbNewLine & fecha_inicio.ToShortDateString
                            ' Exit For stops at the first violation, so later matching rows cannot
                            ' replace the message.
                            Exit For
                        ElseIf CDate(fecha_capturada).ToShortDateString > CDate(CDate(DT_fechas_ciclo_escolar.Rows(i).Item("fin_semestre")).ToShortDateString) Then
                            mensaje_error = "La fecha de " & cadena_fecha & " no puede ser mayor que el fin de semestre: " & vbNewLine & vbNewLine & CDate(DT_fechas_ciclo_escolar.Rows(i).Item("fin_semestre")).ToLongDateString.ToUpper
                            Exit For
                        End If
                    ElseIf periodo = "S2" Then
                        If CDate(fecha_capturada).ToShortDateString < CDate(fecha_inicio.ToShortDateString) Then
                            mensaje_error = "La fecha de " & cadena_fecha & " no puede ser menor que: " & vbNewLine & vbNewLine & fecha_inicio.ToShortDateString
                            Exit For
                        ElseIf CDate(fecha_capturada).ToShortDateString > CDate(CDate(DT_fechas_ciclo_escolar.Rows(i).Item("fin_semestre")).ToShortDateString) Then
                            mensaje_error = "La fecha de " & cadena_fecha & " no puede ser mayor que el fin de semestre: " & vbNewLine & vbNewLine & CDate(DT_fechas_ciclo_escolar.Rows(i).Item("fin_semestre")).ToLongDateString.ToUpper
                            Exit For
                        End If
                    End If

                End If
            End If
        Next

        Return mensaje_error

    End Function

    ''' <summary>
    ''' Returns a message only when the application date falls on a later day than the delivery
    ''' date. Equal days are accepted, and an unparseable date gives a generic error text.
    ''' </summary>
    Public Function Compara_Fecha(ByVal fecha_aplicacion As String, ByVal cadena_fecha_aplicacion As String, ByVal fecha_entrega As String, ByVal cadena_fecha_entrega As String) As String

        Dim mensaje_error As String = ""

        Try
            Dim fecha1 As Date = CDate(fecha_aplicacion).ToShortDateString
            Dim fecha2 As Date = CDate(fecha_entrega).ToShortDateString

            If fecha1 > fecha2 Then
                mensaje_error = "No es posible seleccionar la fecha " & cadena_fecha_aplicacion & " posterior a la fecha " & cadena_fecha_entrega
            End If

        Catch ex As Exception
            mensaje_error = "error al validar las fechas"
        End Try


        Return mensaje_error

    End Function

#End Region

#Region "Buscar Kardex"

    ''' <summary>
    ''' Opens its own connection from the connection string and fills a table from the
    ''' Regresa_CiclosEscolares procedure. The table is returned only when it has rows. An empty
    ''' result or an exception sets mensaje and returns Nothing.
    ''' </summary>
    Public Function Regresa_CiclosEscolares_BD(ByRef mensaje As String, ByVal cadena As String) As DataTable
        Dim sqlconexion As New System.Data.SqlClient.SqlConnection(cadena)
        Dim da As New System.Data.SqlClient.SqlDataAdapter("Regresa_CiclosEscolares", sqlconexion)
        Dim dt As DataTable = Nothing

        da.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure

        ' CommandTimeout is in seconds, so the query may run for up to 2000 seconds before it
        ' fails into the Catch.
        da.SelectCommand.CommandTimeout = 2000

        Try

            sqlconexion.Open()
            dt = New DataTable()

            da.Fill(dt)
            da.Dispose()
            sqlconexion.Close()

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            Else
                mensaje = "No fueron encontradas fechas."
            End If
        Catch ex As Exception
            mensaje = "Ocurrió un error al consultar las fechas."
        End Try

        ' This cleanup runs on the empty and error paths, where the connection may still be open
        ' after a failed Fill.
        If sqlconexion.State = System.Data.ConnectionState.Open Then
            sqlconexion.Close()
        End If

        da.Dispose()

        Return Nothing

    End Function

    ''' <summary>
    ''' Runs Regresa_Datos_Materia_Buscar_Kardex with the subject, group, cycle, period and career.
    ''' It returns the whole DataSet when at least one table came back. Otherwise the function falls
    ''' through and returns Nothing, with mensaje set on the no-table and exception paths.
    ''' </summary>
    Private Function Regresa_Datos_Materia_Buscar_Kardex_BD(ByVal ciclo As String, ByVal periodo As String, ByVal grupo As String,
                                                            ByVal clave_materia As String, ByRef mensaje As String, ByVal cadena As String, ByVal carrera As String) As DataSet
        Dim sqlconexion As New System.Data.SqlClient.SqlConnection(cadena)
        Dim da As New System.Data.SqlClient.SqlDataAdapter("Regresa_Datos_Materia_Buscar_Kardex", sqlconexion)
        Dim ds As DataSet = Nothing

        da.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure

        ' The subject key arrives as a String but is sent as an Int parameter, so non-numeric text
        ' fails when the command runs and ends in the Catch.
        da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        da.SelectCommand.Parameters.Add("@grupo", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@grupo").Value = grupo

        da.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        da.SelectCommand.Parameters("@ciclo").Value = ciclo

        da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        da.SelectCommand.Parameters("@periodo").Value = periodo

        da.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@carrera").Value = carrera

        da.SelectCommand.CommandTimeout = 2000

        Try

            sqlconexion.Open()
            ds = New DataSet()

            da.Fill(ds)
            da.Dispose()
            sqlconexion.Close()

            ' Assigning to the function name sets the return value without leaving the method, so
            ' the cleanup below still runs.
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    Regresa_Datos_Materia_Buscar_Kardex_BD = ds
                Else
                    mensaje = "NO fueron encontrados Datos"
                End If
            End If
        Catch ex As Exception

            mensaje = "Ocurrió un error al consultar los Datos"

        End Try

        If sqlconexion.State = System.Data.ConnectionState.Open Then
            sqlconexion.Close()
        End If

        da.Dispose()


    End Function

    ''' <summary>
    ''' Adds clave_materia to the list only if no element equals it after CDbl, so 1234 and "1234"
    ''' count as the same key. Because the list is passed ByRef, a Nothing or empty list is replaced
    ''' by a new one and the caller sees that new list.
    ''' </summary>
    Private Sub InsertaClaveMateria(ByRef lista_materias As ArrayList, ByVal clave_materia As Double)

        If lista_materias Is Nothing OrElse lista_materias.Count = 0 Then
            lista_materias = New ArrayList
            lista_materias.Add(clave_materia)
        Else
            For ia As Short = 0 To lista_materias.Count - 1
                If CDbl(lista_materias(ia)) = clave_materia Then
                    Exit Sub
                End If
            Next
            lista_materias.Add(clave_materia)
        End If

    End Sub

    ''' <summary>
    ''' Builds the list of subject keys to search in the kardex from the query's tables 0 to 5. The
    ''' list is filled only when table 5 has rows. Whatever the path, the result is never empty: it
    ''' falls back to the requested key alone. For example, with key 1234 and table 1 holding
    ''' revalidations 1234 and 5678, the result is [1234, 5678].
    ''' </summary>
    Public Function Regresa_ListaClaves_Buscar_Kardex(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal ciclo As String, ByVal periodo As String,
                                                      ByVal cadena As String, ByVal carrera As String, ByVal facultad As String) As ArrayList
        Dim mensaje As String = ""

        Dim DS_datos_determinar As DataSet = Regresa_Datos_Materia_Buscar_Kardex_BD(ciclo, periodo, clave_grupo, clave_materia, mensaje, cadena, carrera)
        Dim lista_materias As New ArrayList

        Try
            If Not DS_datos_determinar Is Nothing Then 'Datos devueltos
                Dim clave_plan_estudios_sol As Short = 0
                ' If the DataSet has fewer than six tables, this indexing throws and the Catch
                ' reduces the result to the requested key.
                If DS_datos_determinar.Tables(5).Rows.Count > 0 Then ' calificado todos
                    '0 - obtener la materia con la que está inscrito
                    If DS_datos_determinar.Tables(0).Rows.Count > 0 Then
                        InsertaClaveMateria(lista_materias, clave_materia)
                    End If

                    '1 - obtener las materias que ha revalidado
                    If DS_datos_determinar.Tables(1).Rows.Count > 0 Then
                        ' Each revalidated key is added through InsertaClaveMateria, so a
                        ' revalidation of the requested subject does not duplicate it.
                        For i As Short = 0 To DS_datos_determinar.Tables(1).Rows.Count - 1
                            InsertaClaveMateria(lista_materias, DS_datos_determinar.Tables(1).Rows(i).Item("clave_materia_revalidacion_normal"))
                        Next
                    End If

                    '2 - obtener reprobadas
                    If DS_datos_determinar.Tables(2).Rows.Count > 0 Then
                        '2.1 obtener la clave del plan de estudios del que se está solicitando una excepción
                        clave_plan_estudios_sol = CShort(DS_datos_determinar.Tables(3).Rows(0).Item("clave_plan_estudios"))

                        Dim cve_plan_estudios As Short = 0
                        Dim clave_unica_reprobada As String = 0
                        Dim num_oportunidad_act As Short = 0

                        ' For each row of table 2, the first row of table 4 with the same
                        ' clave_unica decides which key is added. Rows of table 2 with no match
                        ' add nothing.
                        For i As Short = 0 To DS_datos_determinar.Tables(2).Rows.Count - 1
                            cve_plan_estudios = CShort(DS_datos_determinar.Tables(2).Rows(i).Item("cve_plan_estudios"))
                            clave_unica_reprobada = CStr(DS_datos_determinar.Tables(2).Rows(i).Item("clave_unica"))
                            num_oportunidad_act = CShort(DS_datos_determinar.Tables(2).Rows(i).Item("num_oportunidad"))

                            If DS_datos_determinar.Tables(4).Rows.Count > 0 Then
                                For j As Short = 0 To DS_datos_determinar.Tables(4).Rows.Count - 1
                                    If clave_unica_reprobada = DS_datos_determinar.Tables(4).Rows(j).Item("clave_unica") Then
                                        ' For MEDICINA, a record on its first oportunidad
                                        ' contributes no key. Exit For only leaves the inner loop,
                                        ' so the outer loop moves on to the next row of table 2.
                                        If num_oportunidad_act = 1 AndAlso facultad = MEDICINA Then
                                            Exit For
                                        End If
                                        ' The authorization type and the study plan from table 3
                                        ' select the key column, and each branch adds through
                                        ' InsertaClaveMateria, so repeated keys are ignored.
                                        If Not DS_datos_determinar.Tables(4).Rows(j).Item("clave_tipo_autorizacion") = 13 Then
                                            'Si no es revalidacion con excepción se escoje la materia que se solicitó
                                            InsertaClaveMateria(lista_materias, CDbl(DS_datos_determinar.Tables(4).Rows(j).Item("clave_materia_inscribir")))
                                        Else

                                            If cve_plan_estudios = clave_plan_estudios_sol Then 'si el plan del que se está solicitando la revalidacion es el mismo del que se está buscando
                                                InsertaClaveMateria(lista_materias, CDbl(DS_datos_determinar.Tables(4).Rows(j).Item("clave_materia_inscribir")))
                                            Else
                                                If DS_datos_determinar.Tables(4).Rows(j).Item("clave_tipo_autorizacion") = 13 Then 'revalidacion con excepcion
                                                    InsertaClaveMateria(lista_materias, CDbl(DS_datos_determinar.Tables(4).Rows(j).Item("clave_materia_inscribir")))
                                                Else
                                                    InsertaClaveMateria(lista_materias, CDbl(DS_datos_determinar.Tables(4).Rows(j).Item("clave_materia_intermedia")))
                                                End If
                                            End If
                                        End If
                                        ' Only the first matching row of table 4 is used for each
                                        ' row of table 2.
                                        Exit For
                                    End If
                                Next
                            End If

                        Next
                    End If
                End If

            End If
        Catch ex As Exception

            ' Any failure while reading the tables discards the partial list and keeps only the
            ' requested key, converted to Double to match the other entries.
            lista_materias = New ArrayList
            lista_materias.Add(CDbl(clave_materia))

        End Try

        ' This covers a Nothing DataSet and an empty table 5, so callers always receive at least
        ' the requested subject key.
        If lista_materias.Count = 0 Then
            If Not lista_materias.Contains(CDbl(clave_materia)) Then
                lista_materias.Add(CDbl(clave_materia))
            End If
        End If

        Return lista_materias

    End Function

#End Region

#Region "Buscar Examenes Programados"

    ''' <summary>
    ''' Loads the scheduled exam dates and checks the given dates against them in a fixed order,
    ''' returning the first non-empty message. The order is later partials, then the other exam
    ''' types, then earlier partials from the nearest back to 1. For numero_parcial 2 of 4, partials
    ''' 3 and 4 are checked first and partial 1 last.
    ''' </summary>
    Public Function Valida_Fechas_vs_Otros_Examenes_Parciales(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal rpe_profesor As String, ByVal clave_ciclo_escolar As String, ByVal periodo As String,
                                                              ByVal fecha_entrega_Calificaciones As String, ByVal fecha_aplicacion_examen As String, ByVal sqlconexion As SqlConnection,
                                                              ByVal facultad As String, ByVal numero_parcial As Short, ByVal numero_parciales As Short, ByVal validarFechaEntrega As Boolean) As String

        Dim mensaje_fechas As String = ""
        Dim mensaje_fechas_caputadas As String = ""
        ' When numero_parcial is 1 this is 0, so the backward loop from 0 to 1 Step -1 runs no
        ' iterations. Likewise, the forward loop is empty when numero_parcial equals
        ' numero_parciales.
        Dim numero_parcial_menos_uno As Short = numero_parcial - 1

        ' If the query fails, DS_datos_buscar is Nothing and the method returns an empty string.
        ' The error text left in mensaje_fechas is not returned.
        Dim DS_datos_buscar As DataSet = Regresa_Fechas_Examenes_BD(clave_materia, clave_grupo, rpe_profesor, clave_ciclo_escolar, periodo, mensaje_fechas, sqlconexion)

        If Not DS_datos_buscar Is Nothing AndAlso DS_datos_buscar.Tables.Count > 0 Then
            ' MEDICINA also compares against the PP, EO and EE dates. Other faculties compare only
            ' against ORD, EXTRA and TITULO between the two partial loops.
            If facultad = MEDICINA Then
                'fecha Aplicacion
                For i As Short = numero_parcial + 1 To numero_parciales
                    mensaje_fechas_caputadas = Compara_FechasxNumeroParcial(DS_datos_buscar, TABLA_FECHAS.PARC, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, i, validarFechaEntrega)
                    If mensaje_fechas_caputadas <> "" Then
                        Return mensaje_fechas_caputadas
                    End If
                Next

                ' Each later check runs only while no message has been produced, so the first
                ' conflict found is the one reported.
                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.PP, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.EO, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.EE, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                ' Earlier partials use the opposite comparison (MAYOR) from the later ones (MENOR)
                ' and are walked downward, so the nearest earlier partial is tested first.
                If mensaje_fechas_caputadas = "" Then
                    For i As Short = numero_parcial_menos_uno To 1 Step -1
                        mensaje_fechas_caputadas = Compara_FechasxNumeroParcial(DS_datos_buscar, TABLA_FECHAS.PARC, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, i, validarFechaEntrega)
                        If mensaje_fechas_caputadas <> "" Then
                            Return mensaje_fechas_caputadas
                        End If
                    Next
                End If

            Else
                'fecha Aplicacion
                For i As Short = numero_parcial + 1 To numero_parciales
                    ' Same forward partial check as the MEDICINA branch, over partials
                    ' numero_parcial + 1 through numero_parciales.
                    mensaje_fechas_caputadas = Compara_FechasxNumeroParcial(DS_datos_buscar, TABLA_FECHAS.PARC, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, i, validarFechaEntrega)
                    If mensaje_fechas_caputadas <> "" Then
                        Return mensaje_fechas_caputadas
                    End If
                Next

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                If mensaje_fechas_caputadas = "" Then
                    mensaje_fechas_caputadas = Compara_Fechas(DS_datos_buscar, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                End If

                ' Same backward walk over earlier partials as the MEDICINA branch, and it returns
                ' on the first message.
                If mensaje_fechas_caputadas = "" Then
                    For i As Short = numero_parcial_menos_uno To 1 Step -1
                        mensaje_fechas_caputadas = Compara_FechasxNumeroParcial(DS_datos_buscar, TABLA_FECHAS.PARC, fecha_entrega_Calificaciones, fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, i, validarFechaEntrega)
                        If mensaje_fechas_caputadas <> "" Then
                            Return mensaje_fechas_caputadas
                        End If
                    Next
                End If

            End If
        End If

        Return mensaje_fechas_caputadas

    End Function

    ''' <summary>
    ''' Runs Regresa_Fechas_Examenes on the caller's connection, opening it and closing it again so
    ''' the same SqlConnection can be passed to later calls. The connection must be closed on entry,
    ''' because Open on an open connection throws into the Catch. It returns the DataSet only when
    ''' it has tables, and Nothing otherwise.
    ''' </summary>
    Private Function Regresa_Fechas_Examenes_BD(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal rpe_profesor As String, ByVal clave_ciclo_escolar As String, ByVal periodo As String, ByRef errore As String, ByVal sqlconexion As SqlConnection) As DataSet
        Dim da As New System.Data.SqlClient.SqlDataAdapter("Regresa_Fechas_Examenes", sqlconexion)
        Dim ds As DataSet = Nothing

        Try
            da.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure

            da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
            da.SelectCommand.Parameters("@clave_materia").Value = clave_materia

            da.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
            da.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo

            da.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
            da.SelectCommand.Parameters("@rpe_profesor").Value = rpe_profesor

            da.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            da.SelectCommand.Parameters("@ciclo").Value = clave_ciclo_escolar

            da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            da.SelectCommand.Parameters("@periodo").Value = periodo

            da.SelectCommand.CommandTimeout = 2000

            sqlconexion.Open()
            ds = New DataSet()

            da.Fill(ds)
            da.Dispose()
            sqlconexion.Close()

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    Regresa_Fechas_Examenes_BD = ds
                End If
            End If
        Catch ex As Exception
            ' The full exception text, including the stack trace, is passed back through errore
            ' instead of a fixed message like the one the other query methods use.
            errore = ex.ToString
        End Try

        ' Ensures the caller's connection is left closed even when Fill failed after Open
        ' succeeded.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If

        da.Dispose()

    End Function

#End Region

End Class
