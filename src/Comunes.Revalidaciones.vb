' Data-access helpers on Comunes for publishing a group's grades and for finding revalidated
' subjects, partial-exam records, weightings and a set of key codes in SQL Server. Each public
' method either runs a query itself or calls a private *_BD helper, and that helper runs a stored
' procedure through a SqlDataAdapter. The helpers follow one pattern: build a connection from
' cadena, bind typed parameters, allow 2000 seconds, open, Fill, close, then read a status or the
' rows. Failures come back as text in a ByRef argument, except in tineParcial9 and
' esPonderacionAutomatica, which show a MessageBox. Option Strict Off lets the code compare Object
' cells with numbers and strings at run time.
Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms

Partial Public Class Comunes


    ''' <summary>
    ''' Runs Inserta_GrupoPublicado3 and returns True only when the first cell of the first result
    ''' row equals 1. Every other outcome returns False. mensaje gets a Spanish text for a status of
    ''' -1 or 0, for an empty result or for an exception. It keeps the caller's value for any other
    ''' status and for a ThreadAbortException.
    ''' </summary>
    Public Function Inserta_GrupoPublicado_BD(ByVal tipo_examen As Short, ByVal ciclo As String, ByVal periodo As String, _
    ByVal grupo As String, ByVal clave_materia As String, ByVal rpe_profesor As String, ByVal tipo_solicitud As Short, _
    ByVal ip As String, ByVal ordinario As Boolean, ByVal nombre_maquina As String, ByVal IP_detrasProxy As String, _
    ByVal cadena As String, ByRef mensaje As String) As Boolean

        Dim sqlconexion As New SqlClient.SqlConnection(cadena)
        Dim comando_sql As New SqlClient.SqlDataAdapter("Inserta_GrupoPublicado3", sqlconexion)
        Dim tabla As DataTable = Nothing

        comando_sql.SelectCommand.CommandType = CommandType.StoredProcedure
        ' clave_materia and rpe_profesor arrive as strings but are bound to Int parameters. The
        ' provider converts them when Fill runs the command, so a non-numeric value fails inside
        ' the Try and ends in the generic message.
        comando_sql.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        comando_sql.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        comando_sql.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        comando_sql.SelectCommand.Parameters("@clave_grupo").Value = grupo

        comando_sql.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
        comando_sql.SelectCommand.Parameters("@rpe_profesor").Value = rpe_profesor

        comando_sql.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        comando_sql.SelectCommand.Parameters("@ciclo").Value = ciclo

        comando_sql.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        comando_sql.SelectCommand.Parameters("@periodo").Value = periodo

        comando_sql.SelectCommand.Parameters.Add("@numero_examen", SqlDbType.Int, 2)
        comando_sql.SelectCommand.Parameters("@numero_examen").Value = tipo_examen

        comando_sql.SelectCommand.Parameters.Add("@tipo_solicitud", SqlDbType.Int, 1)
        comando_sql.SelectCommand.Parameters("@tipo_solicitud").Value = tipo_solicitud

        comando_sql.SelectCommand.Parameters.Add("@ip", SqlDbType.VarChar, 16)
        comando_sql.SelectCommand.Parameters("@ip").Value = ip

        comando_sql.SelectCommand.Parameters.Add("@maquina", SqlDbType.VarChar, 80)
        comando_sql.SelectCommand.Parameters("@maquina").Value = nombre_maquina

        comando_sql.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Int, 1)
        ' ordinario is sent as 1 or 0 because the procedure parameter is an Int.
        comando_sql.SelectCommand.Parameters("@ordinario").Value = IIf(ordinario, 1, 0)

        comando_sql.SelectCommand.Parameters.Add("@ip2", SqlDbType.VarChar, 16)
        comando_sql.SelectCommand.Parameters("@ip2").Value = IP_detrasProxy

        comando_sql.SelectCommand.CommandType = CommandType.StoredProcedure
        ' CommandTimeout is in seconds, so 2000 gives the procedure about 33 minutes (2000 / 60 ≈
        ' 33.3) before SqlClient stops waiting.
        comando_sql.SelectCommand.CommandTimeout = 2000

        Try

            sqlconexion.Open()
            tabla = New DataTable
            ' The connection is already open, so Fill leaves it open, and only the explicit Close
            ' that follows releases it on the success path.
            comando_sql.Fill(tabla)
            comando_sql.Dispose()
            sqlconexion.Close()

            ' The status is column 0 of row 0, compared with integers at run time. A row holding 1
            ' returns True at once. A row holding 2 matches no branch, leaves mensaje untouched
            ' and falls through to Return False.
            If Not tabla Is Nothing AndAlso tabla.Rows.Count > 0 Then
                If tabla.Rows(0).Item(0) = 1 Then
                    ' Returning here skips the cleanup below, but the adapter and connection were
                    ' already released two lines above the check.
                    Return True
                ElseIf tabla.Rows(0).Item(0) = -1 Then
                    mensaje = "ocurrió una excepción al publicar las calificaciones"
                ElseIf tabla.Rows(0).Item(0) = 0 Then
                    mensaje = "ocurrió un error al publicar las calificaciones"
                End If
            Else
                mensaje = "No se lograron publicar las calificaciones " & vbCrLf
            End If
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' Any other exception ends here, including a failed Open or a parameter conversion.
            ' The ThreadAbortException clause above catches that exception without writing
            ' mensaje.
            mensaje = "Ocurrió un error, volver a intentar preguntar."
        End Try

        ' The cleanup runs on every path that did not return True. Close only matters when an
        ' exception struck between Open and the Close inside the Try. Dispose may run here a
        ' second time after the one in the Try.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        comando_sql.Dispose()

        Return False

    End Function


    ''' <summary>
    ''' Returns the keys of the subjects revalidated for a subject and group. It also fills
    ''' cadena_fecha_acta, cadena_fecha_entrega and acta from the first matching exam row, through
    ''' the ByRef arguments. usaMes picks the data source: False reads by enrolled subject, while
    ''' True reads by student exams and also requires the row's mesregularizacion to equal mes. On
    ''' any lookup error the list is empty and [Error] holds a fixed message.
    ''' </summary>
    Public Function Regresa_Lista_Materias_Revalidadas2(ByVal clave_materia As String, _
                                            ByVal clave_grupo As String, _
                                            ByVal cadena As String, _
                                            ByRef [Error] As String, _
                                            ByVal clave_ciclo_escolar As String, _
                                            ByVal periodo As String, _
                                            ByVal plan As Short, _
                                            ByVal carrera As String, _
                                            ByVal rpe_profesor As String, _
                                            ByVal clave_tipo_examen As Short, _
                                            ByRef cadena_fecha_acta As String, _
                                            ByRef cadena_fecha_entrega As String, _
                                            ByRef acta As String, _
                                            ByVal usaMes As Boolean, _
                                            ByVal mes As Short) As ArrayList

        ' Each helper returns either Nothing or a DataSet. This method reads exam rows from table
        ' 0 and revalidated subject keys from table 1 of that DataSet.
        Dim tabala_tmp As DataSet

        If usaMes = False Then
            tabala_tmp = Regresa_RevalidadasKardex_x_MateriaInscrita_BD(clave_materia, clave_grupo, cadena, _
                                                                        [Error], clave_ciclo_escolar, periodo, plan, _
                                                                        carrera, rpe_profesor)
        Else
            tabala_tmp = Regresa_RevalidadasKardex_x_AlumnosExamenes_BD(clave_materia, clave_grupo, cadena, _
                                                                        [Error], clave_ciclo_escolar, periodo, plan, _
                                                                        carrera, rpe_profesor)
        End If

        Dim lista_rev_tmp As New ArrayList

        ' Any non-empty [Error] aborts with an empty list, including a value the caller passed in,
        ' because the helpers write it only on failure.
        If [Error] <> "" Then
            [Error] = "Ocurrió una excepción al buscar la Materia"
            Return lista_rev_tmp
        End If

        ' One flag covers the whole nested loop. Once an exam row has filled the ByRef outputs, no
        ' later row of any subject is tested, so the outputs come from the first match in table 1
        ' order and then table 0 order.
        Dim no_existe_materia_en_examen As Boolean = True

        If Not tabala_tmp Is Nothing Then
            Dim fila As Short
            ' Every revalidated key is added, whether or not a matching exam row exists. For
            ' example, table 1 holds 1001 then 1002, table 0 holds rows (tipo 2, materia 1002) and
            ' (tipo 2, materia 1001), and clave_tipo_examen is 2. The list becomes [1001, 1002],
            ' and the outputs come from the 1001 row, because 1001 is processed first.
            For fila = 0 To tabala_tmp.Tables(1).Rows.Count - 1
                ' CInt converts each cell, so the list holds Integer values, not the raw cell
                ' objects.
                lista_rev_tmp.Add(CInt(tabala_tmp.Tables(1).Rows(fila).Item("clave_materia_revalidada")))

                Dim fila_exa As Short

                For fila_exa = 0 To tabala_tmp.Tables(0).Rows.Count - 1
                    ' A row matches when its exam type equals clave_tipo_examen and its
                    ' clave_materia equals the revalidated subject being processed. The flag
                    ' clause makes the test false for every row after the first match.
                    If CShort(tabala_tmp.Tables(0).Rows(fila_exa).Item("clave_tipo_examen")) = clave_tipo_examen _
            AndAlso CInt(tabala_tmp.Tables(0).Rows(fila_exa).Item("clave_materia")) = CInt(tabala_tmp.Tables(1).Rows(fila).Item("clave_materia_revalidada")) _
            AndAlso no_existe_materia_en_examen = True Then

                        ' With usaMes, a row of the right type and subject but a different month
                        ' is skipped and the search goes on. If no month matches, the ByRef
                        ' outputs keep the caller's values.
                        If usaMes = True Then
                            If tabala_tmp.Tables(0).Rows(fila_exa).Item("mesregularizacion") = mes Then
                                If Not (tabala_tmp.Tables(0).Rows(fila_exa).Item("fecha_acta") Is System.DBNull.Value) Then
                                    ' The cell is converted to String implicitly, and a null
                                    ' fecha_acta is replaced by "".
                                    cadena_fecha_acta = tabala_tmp.Tables(0).Rows(fila_exa).Item("fecha_acta")
                                Else
                                    cadena_fecha_acta = ""
                                End If
                                cadena_fecha_entrega = tabala_tmp.Tables(0).Rows(fila_exa).Item("fecha_entrega_calificaciones")
                                ' acta is written only when NUMERO_ACTA is neither Nothing, null
                                ' nor empty, and the stored value is trimmed. Otherwise acta keeps
                                ' the caller's value.
                                If Not (tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA") Is Nothing) AndAlso Not (tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA") Is System.DBNull.Value) AndAlso tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA") <> "" Then
                                    acta = CType(tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA"), String).Trim
                                End If
                                no_existe_materia_en_examen = False
                                ' Exit For leaves only the inner loop, so the outer loop goes on
                                ' adding the remaining keys.
                                Exit For
                            End If
                        Else
                            ' Without usaMes, the same extraction runs on the first row that
                            ' matches type and subject, with no month test.
                            If Not (tabala_tmp.Tables(0).Rows(fila_exa).Item("fecha_acta") Is System.DBNull.Value) Then
                                cadena_fecha_acta = tabala_tmp.Tables(0).Rows(fila_exa).Item("fecha_acta")
                            Else
                                cadena_fecha_acta = ""
                            End If
                            cadena_fecha_entrega = tabala_tmp.Tables(0).Rows(fila_exa).Item("fecha_entrega_calificaciones")
                            If Not (tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA") Is Nothing) AndAlso Not (tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA") Is System.DBNull.Value) AndAlso tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA") <> "" Then
                                acta = CType(tabala_tmp.Tables(0).Rows(fila_exa).Item("NUMERO_ACTA"), String).Trim
                            End If
                            no_existe_materia_en_examen = False
                            Exit For
                        End If

                    End If
                Next
            Next
        End If

        Return lista_rev_tmp

    End Function


    ''' <summary>
    ''' Runs Regresa_RevalidadasKardex_x_MateriaInscrita and returns its DataSet when table 0 has a
    ''' first row whose first cell is not -1. A -1 there sets [error] to "Error en la BD", and an
    ''' exception sets it to the exception text. A missing or empty table 0 returns Nothing with
    ''' [error] unchanged, which the caller treats as an empty result.
    ''' </summary>
    Private Function Regresa_RevalidadasKardex_x_MateriaInscrita_BD(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal cadena As String, ByRef [error] As String, ByVal ciclo As String, ByVal periodo As String, ByVal plan As Short, ByVal carrera As String, ByVal rpe As String) As DataSet

        Dim sqlconexion As New SqlClient.SqlConnection(cadena)
        Dim comando_sql As New SqlClient.SqlDataAdapter("Regresa_RevalidadasKardex_x_MateriaInscrita", sqlconexion)
        Dim Dataset_Materia As DataSet = Nothing

        Try
            comando_sql.SelectCommand.CommandType = CommandType.StoredProcedure

            ' The string keys clave_materia, rpe and the others are converted to Int when Fill
            ' executes, inside the Try, so a bad value yields the exception text in [error].
            comando_sql.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
            comando_sql.SelectCommand.Parameters("@clave_materia").Value = clave_materia
            comando_sql.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo
            comando_sql.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            comando_sql.SelectCommand.Parameters("@ciclo").Value = ciclo
            comando_sql.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            comando_sql.SelectCommand.Parameters("@periodo").Value = periodo
            comando_sql.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
            ' plan is a Short widened into the Int parameter.
            comando_sql.SelectCommand.Parameters("@plan").Value = plan
            comando_sql.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@carrera").Value = carrera
            comando_sql.SelectCommand.Parameters.Add("@rpe", SqlDbType.Int, 5)
            comando_sql.SelectCommand.Parameters("@rpe").Value = rpe

            comando_sql.SelectCommand.CommandTimeout = 2000

            sqlconexion.Open()
            Dataset_Materia = New DataSet
            comando_sql.Fill(Dataset_Materia)
            comando_sql.Dispose()
            sqlconexion.Close()

            If Not Dataset_Materia Is Nothing AndAlso Dataset_Materia.Tables.Count > 0 AndAlso _
               Not Dataset_Materia.Tables(0) Is Nothing AndAlso Dataset_Materia.Tables(0).Rows.Count > 0 Then
                ' The first column of the first row of table 0 doubles as a status: -1 means the
                ' procedure reported a failure, and any other value means the DataSet is used as
                ' data.
                If Dataset_Materia.Tables(0).Rows(0).Item(0) <> -1 Then
                    Return Dataset_Materia
                ElseIf Dataset_Materia.Tables(0).Rows(0).Item(0) = -1 Then
                    [error] = "Error en la BD"
                End If
            End If

        Catch ex As Exception
            [error] = ex.ToString()

        End Try

        ' Reached only when no DataSet is returned. It closes a connection left open by an
        ' exception and repeats the adapter's Dispose.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        comando_sql.Dispose()

        Return Nothing

    End Function


    ''' <summary>
    ''' Same contract as Regresa_RevalidadasKardex_x_MateriaInscrita_BD, but it calls
    ''' Regresa_RevalidadasKardex_x_AlumnosExamenes. Regresa_Lista_Materias_Revalidadas2 uses it
    ''' when usaMes is True and tests the mesregularizacion column of its table 0 rows.
    ''' </summary>
    Private Function Regresa_RevalidadasKardex_x_AlumnosExamenes_BD(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal cadena As String, ByRef [error] As String, ByVal ciclo As String, ByVal periodo As String, ByVal plan As Short, ByVal carrera As String, ByVal rpe As String) As DataSet

        Dim sqlconexion As New SqlClient.SqlConnection(cadena)
        Dim comando_sql As New SqlClient.SqlDataAdapter("Regresa_RevalidadasKardex_x_AlumnosExamenes", sqlconexion)
        Dim Dataset_Materia As DataSet = Nothing

        Try
            comando_sql.SelectCommand.CommandType = CommandType.StoredProcedure

            comando_sql.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
            comando_sql.SelectCommand.Parameters("@clave_materia").Value = clave_materia
            comando_sql.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo
            comando_sql.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            comando_sql.SelectCommand.Parameters("@ciclo").Value = ciclo
            comando_sql.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            comando_sql.SelectCommand.Parameters("@periodo").Value = periodo
            comando_sql.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
            comando_sql.SelectCommand.Parameters("@plan").Value = plan
            comando_sql.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@carrera").Value = carrera
            comando_sql.SelectCommand.Parameters.Add("@rpe", SqlDbType.Int, 5)
            comando_sql.SelectCommand.Parameters("@rpe").Value = rpe

            comando_sql.SelectCommand.CommandTimeout = 2000

            sqlconexion.Open()
            Dataset_Materia = New DataSet
            comando_sql.Fill(Dataset_Materia)
            comando_sql.Dispose()
            sqlconexion.Close()

            If Not Dataset_Materia Is Nothing AndAlso Dataset_Materia.Tables.Count > 0 AndAlso _
               Not Dataset_Materia.Tables(0) Is Nothing AndAlso Dataset_Materia.Tables(0).Rows.Count > 0 Then
                If Dataset_Materia.Tables(0).Rows(0).Item(0) <> -1 Then
                    Return Dataset_Materia
                ElseIf Dataset_Materia.Tables(0).Rows(0).Item(0) = -1 Then
                    [error] = "Error en la BD"
                End If
            End If

        Catch ex As Exception
            [error] = ex.ToString()

        End Try

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        comando_sql.Dispose()

        Return Nothing

    End Function

    ''' <summary>
    ''' Works on a connection supplied by the caller and opens and closes it itself, so the
    ''' connection must arrive closed: Open on an open connection throws and lands in the Catch.
    ''' Besides the subject filters, it sends the student's plan, career, clave_unica and
    ''' generacion. Unlike the other two kardex helpers, it returns an empty table 0 as a valid
    ''' DataSet instead of Nothing.
    ''' </summary>
    Private Function Regresa_RevalidadasKardex_x_Alumno_BD(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal sqlconexion As System.Data.SqlClient.SqlConnection, ByRef [error] As String, ByVal ciclo As String, ByVal periodo As String, ByVal plan_materia As Short, ByVal carrera_materia As String, ByVal rpe As String, ByVal plan_alumno As String, ByVal carrera_alumno As String, ByVal clave_unica As String, ByVal generacion As Short) As DataSet
        Dim comando_sql As New SqlClient.SqlDataAdapter("Regresa_RevalidadasKardex_x_Alumno", sqlconexion)
        Dim Dataset_alumno As DataSet = Nothing

        Try
            comando_sql.SelectCommand.CommandType = CommandType.StoredProcedure

            comando_sql.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
            comando_sql.SelectCommand.Parameters("@clave_materia").Value = clave_materia
            comando_sql.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo
            comando_sql.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            comando_sql.SelectCommand.Parameters("@ciclo").Value = ciclo
            comando_sql.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            comando_sql.SelectCommand.Parameters("@periodo").Value = periodo
            comando_sql.SelectCommand.Parameters.Add("@plan_materia", SqlDbType.Int, 4)
            comando_sql.SelectCommand.Parameters("@plan_materia").Value = plan_materia
            comando_sql.SelectCommand.Parameters.Add("@carrera_materia", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@carrera_materia").Value = carrera_materia
            comando_sql.SelectCommand.Parameters.Add("@rpe", SqlDbType.Int, 5)
            comando_sql.SelectCommand.Parameters("@rpe").Value = rpe
            comando_sql.SelectCommand.Parameters.Add("@plan_alumno", SqlDbType.Int, 4)
            comando_sql.SelectCommand.Parameters("@plan_alumno").Value = plan_alumno
            comando_sql.SelectCommand.Parameters.Add("@carrera_alumno", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@carrera_alumno").Value = carrera_alumno
            ' clave_unica and plan_alumno are strings bound to Int parameters and are converted
            ' when the command runs.
            comando_sql.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
            comando_sql.SelectCommand.Parameters("@clave_unica").Value = clave_unica
            comando_sql.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
            comando_sql.SelectCommand.Parameters("@generacion").Value = generacion

            comando_sql.SelectCommand.CommandTimeout = 2000

            sqlconexion.Open()
            Dataset_alumno = New DataSet
            comando_sql.Fill(Dataset_alumno)
            comando_sql.Dispose()
            sqlconexion.Close()

            If Not Dataset_alumno Is Nothing AndAlso Dataset_alumno.Tables.Count > 0 AndAlso _
               Not Dataset_alumno.Tables(0) Is Nothing Then
                ' An empty table 0 is returned directly, before Rows(0) is read below.
                If Dataset_alumno.Tables(0).Rows.Count = 0 Then
                    Return Dataset_alumno
                End If
                ' The -1 status convention is the same as in the other kardex helpers.
                If Dataset_alumno.Tables(0).Rows(0).Item(0) <> -1 Then
                    Return Dataset_alumno
                ElseIf Dataset_alumno.Tables(0).Rows(0).Item(0) = -1 Then
                    [error] = "Error en la BD"
                End If
            End If

        Catch ex As Exception
            [error] = ex.ToString()

        End Try

        ' The connection is only closed here; disposing it is left to whoever created it.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        comando_sql.Dispose()

        Return Nothing

    End Function


    ''' <summary>
    ''' Returns the revalidated subject keys for one student's view of a subject and group, taken
    ''' from table 1 of Regresa_RevalidadasKardex_x_Alumno_BD. It does not inspect exam rows, so it
    ''' never writes cadena_fecha_acta or acta although they are ByRef, and cadena_fecha_entrega is
    ''' ByVal. Only the list and [Error] carry results.
    ''' </summary>
    Public Function Regresa_Lista_Materias_Revalidadas3(ByVal clave_materia As String, _
                                            ByVal clave_grupo As String, _
                                            ByVal cadena As String, _
                                            ByRef [Error] As String, _
                                            ByVal clave_ciclo_escolar As String, _
                                            ByVal periodo As String, _
                                            ByVal plan_materia As Short, _
                                            ByVal carrera_materia As String, _
                                            ByVal rpe_profesor As String, _
                                            ByVal clave_tipo_examen As Short, _
                                            ByRef cadena_fecha_acta As String, _
                                            ByVal cadena_fecha_entrega As String, _
                                            ByRef acta As String, _
                                            ByVal plan_alumno As String, _
                                            ByVal carrera_alumno As String, _
                                            ByVal clave_unica As String, _
                                            ByVal generacion As Short) As ArrayList

        ' A new connection is built from cadena for this one call, and the helper opens and closes
        ' it.
        Dim tabla_tmp As DataSet = Regresa_RevalidadasKardex_x_Alumno_BD(clave_materia, clave_grupo, _
                                        New SqlClient.SqlConnection(cadena), _
                                        [Error], clave_ciclo_escolar, periodo, _
                                        plan_materia, carrera_materia, rpe_profesor, _
                                        plan_alumno, carrera_alumno, clave_unica, generacion)

        Dim lista_rev_tmp As New ArrayList

        ' A non-empty [Error] is replaced with a fixed message and an empty list is returned, as
        ' in Regresa_Lista_Materias_Revalidadas2.
        If [Error] <> "" Then
            [Error] = "Ocurrió una excepción al buscar la Materia"
            Return lista_rev_tmp
        End If

        ' A DataSet whose table 0 is empty still reaches this loop, which reads table 1 without
        ' looking at table 0.
        If Not tabla_tmp Is Nothing Then
            Dim fila As Short
            For fila = 0 To tabla_tmp.Tables(1).Rows.Count - 1
                lista_rev_tmp.Add(CInt(tabla_tmp.Tables(1).Rows(fila).Item("clave_materia_revalidada")))
            Next
        End If

        Return lista_rev_tmp

    End Function

    ''' <summary>
    ''' Returns True when AlumnosParciales holds at least one row for the given cycle, period,
    ''' subject and group with numero_parcial 9. No rows or any failure gives False. A failure also
    ''' raises a modal MessageBox instead of setting an error argument.
    ''' </summary>
    Public Function tineParcial9(ByVal ciclo As String, ByVal periodo As String, ByVal materia As String, ByVal grupo As String, ByVal cadena As String) As Boolean
        Dim conn As New SqlClient.SqlConnection(cadena)
        Dim retorno As Boolean = False

        ' Values reach the query only through the @ parameters bound below; none are concatenated
        ' into the text.
        Dim Consulta_sql As String = " SELECT clave_unica" & _
                        " FROM dbo.AlumnosParciales " & _
                        " WHERE (clave_ciclo_escolar = @ciclo)" & _
                        " and (periodo = @periodo)" & _
                        " and (clave_materia = @materia)" & _
                        " and (clave_grupo = @grupo)" & _
                        " And (numero_parcial = 9)"

        Dim Comando_sql As New SqlClient.SqlDataAdapter(Consulta_sql, conn)
        Dim tabla As DataTable = New DataTable

        Comando_sql.SelectCommand.CommandType = CommandType.Text

        ' VarChar parameters with no size take their size from the assigned value. materia and
        ' grupo arrive as strings and are converted to Int when the command runs.
        Comando_sql.SelectCommand.Parameters.Add("@ciclo", SqlDbType.VarChar)
        Comando_sql.SelectCommand.Parameters("@ciclo").Value = ciclo
        Comando_sql.SelectCommand.Parameters.Add("@periodo", SqlDbType.VarChar)
        Comando_sql.SelectCommand.Parameters("@periodo").Value = periodo
        Comando_sql.SelectCommand.Parameters.Add("@materia", SqlDbType.Int)
        Comando_sql.SelectCommand.Parameters("@materia").Value = materia
        Comando_sql.SelectCommand.Parameters.Add("@grupo", SqlDbType.Int)
        Comando_sql.SelectCommand.Parameters("@grupo").Value = grupo

        Try
            conn.Open()
            Comando_sql.Fill(tabla)
            Comando_sql.Dispose()
            conn.Close()
            ' tabla was created before the Try, so it is not Nothing here and the row count alone
            ' decides the result.
            If Not tabla Is Nothing Then
                If tabla.Rows.Count > 0 Then
                    retorno = True
                Else
                    retorno = False
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un Error al buscar los datos", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        Return retorno
    End Function

    ''' <summary>
    ''' Reads the numero_parcial, ponderacion and automatica rows of MateriasPonderaciones for a
    ''' subject, career and study plan. When rows exist it returns the table and sets
    ''' tieneMateriaPonderacion from the automatica column of the first row only. With no rows, or
    ''' on failure, it returns Nothing and the flag stays False.
    ''' </summary>
    Public Function esPonderacionAutomatica(ByVal clave_materia As String, ByVal clave_carrera As Integer, ByVal clave_plan As String, ByRef tieneMateriaPonderacion As Boolean, ByVal cadena As String) As DataTable
        Dim conn As New SqlClient.SqlConnection(cadena)

        ' The flag is reset first, so every exit other than the successful Return leaves it False.
        tieneMateriaPonderacion = False
        Dim Consulta_sql As String = " Select numero_parcial, ponderacion, automatica " & _
                        " FROM dbo.MateriasPonderaciones " & _
                        " WHERE (clave_materia = @clave_materia)" & _
                        " And (clave_carrera = @clave_carrera)" & _
                        " And (clave_plan_estudios = @clave_plan)"

        Dim Comando_sql As New SqlClient.SqlDataAdapter(Consulta_sql, conn)
        Dim tabla As DataTable = New DataTable

        Comando_sql.SelectCommand.CommandType = CommandType.Text

        Comando_sql.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int)
        Comando_sql.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        Comando_sql.SelectCommand.Parameters.Add("@clave_carrera", SqlDbType.Int)
        Comando_sql.SelectCommand.Parameters("@clave_carrera").Value = clave_carrera
        Comando_sql.SelectCommand.Parameters.Add("@clave_plan", SqlDbType.Int)
        Comando_sql.SelectCommand.Parameters("@clave_plan").Value = clave_plan

        Try
            conn.Open()
            Comando_sql.Fill(tabla)
            Comando_sql.Dispose()
            conn.Close()
            If Not tabla Is Nothing Then
                If tabla.Rows.Count > 0 Then
                    ' The cell goes through ToString so that VB's string-to-Boolean conversion
                    ' applies. "True" and "False" from a bit column convert directly, and numeric
                    ' text such as "1" gives True. A null cell gives "", which does not convert,
                    ' so the exception ends in the Catch, the flag stays False and Nothing is
                    ' returned.
                    tieneMateriaPonderacion = CType(tabla.Rows(0).Item("automatica").ToString(), Boolean)
                    Return tabla
                Else
                    tieneMateriaPonderacion = False
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un Error al buscar los datos", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the rows produced by Regresa_Claves_Ingles, but only when there is at least one. An
    ''' empty result returns Nothing with [error] unchanged. An exception sets [error] to a fixed
    ''' message and also returns Nothing.
    ''' </summary>
    Public Function Regresa_Claves_Ingles_TE(ByVal cadena As String, ByRef [error] As String) As DataTable
        Dim sqlconexion As New SqlClient.SqlConnection(cadena)
        Dim Tabla As New DataTable
        Dim comando_sql As New SqlClient.SqlDataAdapter("Regresa_Claves_Ingles", sqlconexion)

        ' CommandType.Text works with just the procedure name because SQL Server runs a batch
        ' whose first statement is a bare procedure name as an EXEC. No parameters are sent.
        comando_sql.SelectCommand.CommandType = CommandType.Text
        comando_sql.SelectCommand.CommandTimeout = 2000

        Try

            sqlconexion.Open()
            comando_sql.Fill(Tabla)

            ' On success the adapter is disposed and set to Nothing and the connection is closed
            ' before the table is returned.
            If Not Tabla Is Nothing AndAlso Tabla.Rows.Count > 0 Then
                If Not comando_sql Is Nothing Then
                    comando_sql.Dispose()
                    comando_sql = Nothing
                End If
                sqlconexion.Close()
                Return Tabla
            End If

        Catch ex As Exception
            [error] = "Ocurrió un error al buscar las claves"

        End Try

        ' On every path that did not return, the table is disposed and dropped, so callers receive
        ' Nothing rather than an empty table.
        If Not Tabla Is Nothing Then
            Tabla.Dispose()
            Tabla = Nothing
        End If

        If Not comando_sql Is Nothing Then
            comando_sql.Dispose()
            comando_sql = Nothing
        End If

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Builds the list of subjects the student clave_unica may count as revalidated for
    ''' clave_materia, by tipo_modalidad. Modality 5 collects the distinct clave_materia_revalidada
    ''' values of table 0. Modality 6 delegates to Regresa_Lista_Mismo_Plan, and any other modality
    ''' returns an empty list. [error] passes through from the helper unchanged, not replaced by a
    ''' fixed message as in the numbered variants.
    ''' </summary>
    Public Function Regresa_Lista_Materias_Revalidadas(ByVal clave_unica As String, _
                                            ByVal clave_materia As String, _
                                            ByVal clave_grupo As String, _
                                            ByVal CADENA As String, _
                                            ByRef [error] As String, _
                                            ByVal ciclo As String, _
                                            ByVal periodo As String, _
                                            ByVal carrera As String, _
                                            ByVal tipo_modalidad As Short, _
                                            ByVal mismo_plan As Short, _
                                            ByVal generacion As Short, _
                                            ByVal plan As Short, _
                                            ByVal plan_materia As String, _
                                            ByRef lista_rev_tmp As ArrayList) As ArrayList

        Dim lista As New ArrayList

        ' CShort(plan_materia) runs before the call and outside any Try, so a non-numeric
        ' plan_materia throws to the caller. A helper failure returns Nothing, which leads to an
        ' empty list.
        Dim tabala_tmp As DataSet = Regresa_Materias_a_RevalidarxClaveUnica_BD(clave_unica, clave_materia, clave_grupo, CADENA, [error], _
                                                                        ciclo, periodo, carrera, _
                                                                        tipo_modalidad, mismo_plan, generacion, plan, CShort(plan_materia))

        If Not tabala_tmp Is Nothing AndAlso tabala_tmp.Tables.Count > 0 Then
            If tipo_modalidad = 5 Then 'Especial
                If tabala_tmp.Tables(0).Rows.Count > 0 Then
                    Dim fila_revalidar As Short
                    For fila_revalidar = 0 To tabala_tmp.Tables(0).Rows.Count - 1
                        ' The first row is added unchecked, and each later value is compared at
                        ' run time against every element already in lista. For example, rows 1001,
                        ' 1002 and 1001 give [1001, 1002]. The raw cell objects are stored, not
                        ' converted to Integer.
                        If fila_revalidar = 0 Then
                            lista.Add(tabala_tmp.Tables(0).Rows(fila_revalidar).Item("clave_materia_revalidada"))
                        Else
                            Dim ya_existe As Boolean = False
                            Dim fila_lista As Short
                            For fila_lista = 0 To lista.Count - 1
                                If lista.Item(fila_lista) = tabala_tmp.Tables(0).Rows(fila_revalidar).Item("clave_materia_revalidada") Then
                                    ya_existe = True
                                    Exit For
                                End If
                            Next
                            If Not ya_existe Then
                                lista.Add(tabala_tmp.Tables(0).Rows(fila_revalidar).Item("clave_materia_revalidada"))
                            End If
                        End If
                    Next
                End If
            ElseIf tipo_modalidad = 6 Then 'Exentar
                ' Both calls pass the still-empty lista, the whole DataSet,
                ' "clave_materia_inscribir", clave_materia and the caller's lista_rev_tmp. They
                ' differ only in the second column name: clave_materia_opcion when mismo_plan is
                ' 1, clave_materia_revalidada otherwise. The returned list replaces lista.
                If mismo_plan = 1 Then 'si se deben de buscar solo las materias que estan activas
                    lista = Regresa_Lista_Mismo_Plan(lista, tabala_tmp, _
                                                "clave_materia_inscribir", _
                                                "clave_materia_opcion", _
                                                clave_materia, lista_rev_tmp)
                Else
                    lista = Regresa_Lista_Mismo_Plan(lista, tabala_tmp, _
                                                "clave_materia_inscribir", _
                                                "clave_materia_revalidada", _
                                                clave_materia, lista_rev_tmp)
                End If
            End If
        End If

        Return lista

    End Function

    ''' <summary>
    ''' Runs Regresa_Materias_a_RevalidarxClaveUnica3 and returns the DataSet whenever it contains
    ''' at least one table. Unlike the kardex helpers, it does not inspect the first cell of table 0
    ''' for a -1 status. On exception [error] gets the exception text and Nothing is returned.
    ''' </summary>
    Private Function Regresa_Materias_a_RevalidarxClaveUnica_BD(ByVal clave_unica As String, _
                                                                ByVal clave_materia As String, _
                                                                ByVal clave_grupo As String, _
                                                                ByVal cadena As String, _
                                                                ByRef [error] As String, _
                                                                ByVal ciclo As String, _
                                                                ByVal periodo As String, _
                                                                ByVal carrera As String, _
                                                                ByVal tipo_modalidad As Short, _
                                                                ByVal mismo_plan As Short, _
                                                                ByVal generacion As Short, _
                                                                ByVal plan As Short, _
                                                                ByVal plan_materia As Short) _
                                                                As DataSet
        Dim sqlconexion As New SqlClient.SqlConnection(cadena)
        Dim comando_sql As New SqlClient.SqlDataAdapter("Regresa_Materias_a_RevalidarxClaveUnica3", sqlconexion)
        Dim Data_Set As DataSet = Nothing

        Try

            comando_sql.SelectCommand.CommandType = CommandType.StoredProcedure

            ' clave_unica and clave_materia are strings bound to Int parameters and are converted
            ' when Fill executes, inside the Try.
            comando_sql.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
            comando_sql.SelectCommand.Parameters("@clave_unica").Value = clave_unica

            comando_sql.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
            comando_sql.SelectCommand.Parameters("@clave_materia").Value = clave_materia

            comando_sql.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
            comando_sql.SelectCommand.Parameters("@carrera").Value = carrera

            comando_sql.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            comando_sql.SelectCommand.Parameters("@ciclo").Value = ciclo

            comando_sql.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            comando_sql.SelectCommand.Parameters("@periodo").Value = periodo

            comando_sql.SelectCommand.Parameters.Add("@tipo_modalidad", SqlDbType.Int, 2)
            comando_sql.SelectCommand.Parameters("@tipo_modalidad").Value = tipo_modalidad

            comando_sql.SelectCommand.Parameters.Add("@mismo_plan", SqlDbType.Int, 1)
            comando_sql.SelectCommand.Parameters("@mismo_plan").Value = mismo_plan

            comando_sql.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
            comando_sql.SelectCommand.Parameters("@generacion").Value = generacion

            comando_sql.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
            comando_sql.SelectCommand.Parameters("@plan").Value = plan

            comando_sql.SelectCommand.Parameters.Add("@plan_materia", SqlDbType.Int, 4)
            comando_sql.SelectCommand.Parameters("@plan_materia").Value = plan_materia

            comando_sql.SelectCommand.CommandTimeout = 2000

            sqlconexion.Open()
            Data_Set = New DataSet
            comando_sql.Fill(Data_Set)
            comando_sql.Dispose()
            sqlconexion.Close()

            ' A DataSet whose tables have no rows is still returned. For modality 5 the caller's
            ' row check then leaves the list empty.
            If Not Data_Set Is Nothing AndAlso _
               Data_Set.Tables.Count > 0 Then
                Return Data_Set
            End If

        Catch ex As Exception
            [error] = ex.ToString()

        End Try

        ' Reached only on an exception. It closes a connection left open after Open and disposes
        ' the adapter again.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        comando_sql.Dispose()

        Return Nothing

    End Function


End Class
