' Checks a proposed exam application date against the dates already stored for other exams and
' returns a Spanish error message, or an empty string when no rule is broken.
' Valida_Fechas_vs_Otros_Examenes_Ordinario loads the stored dates once through
' Regresa_Fechas_Examenes_BD. It then picks a fixed sequence of Compara_Fechas calls from two
' things: whether facultad equals MEDICINA, and the value of clave_tipo_examen. Each call tests
' one table of the DataSet with its own comparison direction, and the sequence stops at the first
' message. Compara_Fechas reads only the first row of its table and names the exam through
' Regresa_Cadena_Tabla_Fechas. Compara_FechasxNumeroParcial instead locates one row by
' numero_parcial through Regresa_Datos_Parcial and reads its dates by column position.
Partial Public Class Comunes

    ''' <summary>
    ''' Compares the proposed application date with the stored date of one specific partial exam,
    ''' found by numero_parcial, and returns a message naming that partial number and its stored
    ''' date. It returns an empty string in three cases: the table is absent or empty, no row
    ''' matches the partial, or the stored date is null or blank. The four comparison modes use the
    ''' same rules as Compara_Fechas.
    ''' </summary>
    Private Function Compara_FechasxNumeroParcial(ByVal DS As DataSet, _
                                         ByVal obj_tabla_fechas As TABLA_FECHAS, ByVal fecha_entrega_Calificaciones As String _
                                         , ByVal fecha_aplicacion_examen As String, ByVal OBJ_TIPO_COMPARACION As TIPO_COMPARACION _
                                         , ByVal facultad As String, ByVal numero_parcial As Short _
                                         , ByVal validarFechaEntrega As Boolean) As String

        ' Stays empty unless the application-date check in the selected case fails, so an empty
        ' return means the partial produced no conflict.
        Dim mensaje As String = ""

        'ESTA FUNCION REALIZA UNA VALIDACION POR CADA NUMERO PARCIAL EXISTENTE PARA UN EXAMEN ORDINARIO
        'SOLO REALIZA LA VALIDACION EN CASO DE EXISTIR UN PARCIAL ALTERNATIVO PARA EL SEGUNDO PARCIAL

        If DS.Tables(obj_tabla_fechas) IsNot Nothing AndAlso DS.Tables(obj_tabla_fechas).Rows.Count > 0 Then

            ' Regresa_Datos_Parcial scans the table for the first row whose numero_parcial equals
            ' the requested one, and returns Nothing when there is none, so a missing partial is
            ' not treated as an error.
            Dim dataRowResultado As DataRow = Regresa_Datos_Parcial(DS.Tables(obj_tabla_fechas), numero_parcial)
            ' Columns are read by position, not by name. The table handed in must therefore hold
            ' the application date in column 0 and the grade-delivery date in column 1.
            Dim campo_fecha_aplicacion_examen As Short = 0
            Dim campo_fecha_entrega_calificaciones As Short = 1

            ' With no matching partial row there is nothing to compare against, and the function
            ' falls through to return the empty message.
            If dataRowResultado IsNot Nothing Then

                ' Each mode says how the proposed date must relate to the stored one. MENOR needs
                ' strictly before, MENOR_IGUAL needs on or before, MAYOR needs strictly after, and
                ' MAYOR_IGUAL needs on or after.
                Select Case OBJ_TIPO_COMPARACION

                    Case TIPO_COMPARACION.MENOR

                        If validarFechaEntrega Then

                            If dataRowResultado(campo_fecha_entrega_calificaciones) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_entrega_calificaciones).ToString <> "" Then

                                If Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_entrega_calificaciones)).ToShortDateString)) < 0 Then
                                Else

                                End If

                            End If

                        End If


                        ' A stored application date that is DBNull or converts to an empty string
                        ' skips the check entirely. This guard keeps CDate from being called on a
                        ' null or blank value.
                        If dataRowResultado(campo_fecha_aplicacion_examen) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_aplicacion_examen).ToString <> "" Then

                            ' Both sides go through CDate, then ToShortDateString, then CDate
                            ' again. This strips the time of day, so only calendar days are
                            ' compared. Two values on the same day but at different hours give
                            ' Date.Compare = 0.
                            If Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString)) < 0 Then

                            Else
                                ' Reached when the proposed day is equal to or later than the
                                ' stored day. For example, a proposal on the 10th against a stored
                                ' 10th gives Compare = 0, which is not < 0, so this message is
                                ' set.
                                mensaje = "La fecha de aplicación no puede ser MAYOR o IGUAL que la del examen parcial no. " & numero_parcial & " - " & CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString
                            End If

                        End If

                    Case TIPO_COMPARACION.MENOR_IGUAL

                        If validarFechaEntrega Then
                            If dataRowResultado(campo_fecha_entrega_calificaciones) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_entrega_calificaciones).ToString <> "" Then

                                If Not (Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_entrega_calificaciones)).ToShortDateString)) > 0) Then
                                Else

                                End If

                            End If
                        End If


                        ' Same null-or-blank guard as in the MENOR case: a partial with no stored
                        ' application date imposes no limit.
                        If dataRowResultado(campo_fecha_aplicacion_examen) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_aplicacion_examen).ToString <> "" Then

                            ' The negated > 0 test accepts both equal and earlier days. A proposal
                            ' on the 10th against a stored 10th gives 0 and passes, while the 11th
                            ' gives 1 and fails.
                            If Not (Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString)) > 0) Then

                            Else
                                ' Only a strictly later day reaches this branch, which matches the
                                ' wording "MAYOR" without "IGUAL".
                                mensaje = "La fecha de aplicación no puede ser MAYOR que la del examen parcial no. " & numero_parcial & " - " & CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString
                            End If

                        End If
                    Case TIPO_COMPARACION.MAYOR

                        If validarFechaEntrega Then
                            If dataRowResultado(campo_fecha_entrega_calificaciones) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_entrega_calificaciones).ToString <> "" Then

                                If Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_entrega_calificaciones)).ToShortDateString)) > 0 Then
                                Else

                                End If

                            End If
                        End If
                        ' Again, a partial row whose application date is null or blank is skipped
                        ' without a message.
                        If dataRowResultado(campo_fecha_aplicacion_examen) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_aplicacion_examen).ToString <> "" Then

                            ' Only a strictly later proposed day passes. A proposal on the same
                            ' day as the stored date gives Compare = 0 and falls to the Else
                            ' branch.
                            If Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString)) > 0 Then

                            Else
                                ' Both an equal and an earlier day land here, which is why the
                                ' text reads "MENOR o IGUAL".
                                mensaje = "La fecha de aplicación no puede ser MENOR o IGUAL que la del examen parcial no. " & numero_parcial & " - " & CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString
                            End If

                        End If

                    Case TIPO_COMPARACION.MAYOR_IGUAL

                        If validarFechaEntrega Then

                            If dataRowResultado(campo_fecha_entrega_calificaciones) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_entrega_calificaciones).ToString <> "" Then

                                If Not (Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_entrega_calificaciones)).ToShortDateString)) < 0) Then
                                Else

                                End If

                            End If

                        End If

                        ' The null-or-blank guard applies here too, before any CDate conversion of
                        ' the stored value.
                        If dataRowResultado(campo_fecha_aplicacion_examen) IsNot System.DBNull.Value AndAlso dataRowResultado(campo_fecha_aplicacion_examen).ToString <> "" Then

                            ' The negated < 0 test lets equal and later days pass. Only a proposed
                            ' day strictly before the stored one fails.
                            If Not (Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString)) < 0) Then

                            Else
                                ' Reached only when the proposed day is strictly earlier than the
                                ' partial's stored application date.
                                mensaje = "La fecha de aplicación no puede ser MENOR que la del examen parcial no. " & numero_parcial & " - " & CDate(dataRowResultado(campo_fecha_aplicacion_examen)).ToShortDateString
                            End If

                        End If

                End Select
            End If

        End If
        ' Returns the single message from whichever check failed, or an empty string when none
        ' failed.
        Return mensaje
    End Function


    ''' <summary>
    ''' Compares the proposed application date with the date stored in the first row of the chosen
    ''' table, using the direction given by OBJ_TIPO_COMPARACION. On failure it returns a message
    ''' that names the exam type through Regresa_Cadena_Tabla_Fechas and shows the stored date.
    ''' Unlike the per-partial version, it reads columns by name and has no null or blank guard on
    ''' the stored value. The first row must therefore hold a value CDate can convert.
    ''' </summary>
    Private Function Compara_Fechas(ByVal DS As DataSet, _
                                       ByVal obj_tabla_fechas As TABLA_FECHAS, ByVal fecha_entrega_Calificaciones As String _
                                       , ByVal fecha_aplicacion_examen As String, ByVal OBJ_TIPO_COMPARACION As TIPO_COMPARACION _
                                       , ByVal facultad As String, ByVal validarFechaEntrega As Boolean) As String

        ' An empty result tells the caller in Valida_Fechas_vs_Otros_Examenes_Ordinario to go on
        ' to the next table in its sequence.
        Dim mensaje As String = ""

        ' An absent or empty table means that exam has no stored dates, so the check is skipped
        ' and an empty string is returned.
        If DS.Tables(obj_tabla_fechas) IsNot Nothing AndAlso DS.Tables(obj_tabla_fechas).Rows.Count > 0 Then

            ' Only Rows(0) of the table is consulted in every mode; any further rows never affect
            ' the outcome.
            Select Case OBJ_TIPO_COMPARACION

                Case TIPO_COMPARACION.MENOR

                    'PROMEDIO PARCIAL, EXAMEN ORDINARIO, ORDINARIO, EXTRAORDINARIO, TÍTULO

                    If validarFechaEntrega Then

                        If Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_entrega_Calificaciones")).ToShortDateString)) < 0 Then

                        Else

                        End If

                    End If


                    ' Dates are normalised to whole days by the CDate and ToShortDateString round
                    ' trip. For a stored 20th, a proposed 19th gives Compare = -1 and passes,
                    ' while the 20th or 21st sets the message.
                    If Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString)) < 0 Then

                    Else
                        ' The exam label comes from the table identifier and the faculty. That is
                        ' why facultad is passed through even though it plays no part in the
                        ' comparison itself.
                        mensaje = "La 'fecha de aplicación' no puede ser MAYOR O IGUAL que la del examen : " & Regresa_Cadena_Tabla_Fechas(obj_tabla_fechas, facultad) & " - " & CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString
                    End If

                Case TIPO_COMPARACION.MENOR_IGUAL

                    ' EXAMEN ORDINARIO
                    If validarFechaEntrega Then

                        If Not (Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_entrega_Calificaciones")).ToShortDateString)) > 0) Then
                        Else

                        End If

                    End If

                    ' This mode passes on the same day or earlier. For a stored 20th, the 20th
                    ' passes (0) and the 21st fails (1).
                    If Not (Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString)) > 0) Then

                    Else
                        ' Set only when the proposed day is strictly after the stored day of this
                        ' exam.
                        mensaje = "La fecha de aplicación no puede ser MAYOR que la del examen : " & Regresa_Cadena_Tabla_Fechas(obj_tabla_fechas, facultad) & " - " & CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString
                    End If

                Case TIPO_COMPARACION.MAYOR


                    ' ORDINARIO, EXTRAORDINARIO, TÍTULO
                    If validarFechaEntrega Then

                        If Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_entrega_Calificaciones")).ToShortDateString)) > 0 Then

                        Else

                        End If

                    End If

                    ' This mode passes only on a strictly later day. For a stored 10th, the 11th
                    ' passes while the 10th itself fails.
                    If Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString)) > 0 Then

                    Else
                        ' Also set on an equal day, because an equal day fails the > 0 test above.
                        mensaje = "La fecha de aplicación no puede ser MENOR que la del examen : " & Regresa_Cadena_Tabla_Fechas(obj_tabla_fechas, facultad) & " - " & CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString

                    End If

                Case TIPO_COMPARACION.MAYOR_IGUAL

                    'PROMEDIO PARCIAL
                    If validarFechaEntrega Then

                        If Not (Date.Compare(CDate(CDate(fecha_entrega_Calificaciones).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_entrega_Calificaciones")).ToShortDateString)) < 0) Then

                        Else

                        End If

                    End If

                    ' This mode passes on the same day or later; only a strictly earlier day
                    ' fails.
                    If Not (Date.Compare(CDate(CDate(fecha_aplicacion_examen).ToShortDateString), CDate(CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString)) < 0) Then

                    Else
                        ' Reached only when the proposed day is strictly before the stored day.
                        mensaje = "La fecha de aplicación no puede ser MENOR o IGUAL que la del examen : " & Regresa_Cadena_Tabla_Fechas(obj_tabla_fechas, facultad) & " - " & CDate(DS.Tables(obj_tabla_fechas).Rows(0)("fecha_aplicacion_examen")).ToShortDateString

                    End If

            End Select

        End If
        ' Returns the message from whichever application-date test failed in the chosen case, or
        ' an empty string when it passed.
        Return mensaje
    End Function

    ''' <summary>
    ''' Linear search for the row of a given partial number. It returns the first match in row
    ''' order, so if numbers repeat, the later rows are never seen.
    ''' </summary>
    Private Function Regresa_Datos_Parcial(ByVal DT As DataTable, ByVal numero_parcial As Short) As DataRow
        Dim longitud_datatable As Short
        Dim cont As Short
        ' For an empty table this is -1, so the loop body never runs and the function returns
        ' Nothing.
        longitud_datatable = DT.Rows.Count - 1

        'c. Hay más de un parcial
        'Se debe buscar el parcial al que corresponda en la tabla de fechas_exámenes
        'con la clave de tipo de examen y la clave numérica de parcial +1.
        'Después con las fecha obtenidas se realizan las validaciones
        For cont = 0 To longitud_datatable
            ' The cell is compared late-bound against the Short argument, so the column must hold
            ' a value comparable to a number.
            If DT.Rows(cont)("numero_parcial") = numero_parcial Then
                ' Returning from inside the loop is what makes the first matching row win.
                Return DT.Rows(cont)
            End If
        Next

        ' Callers treat Nothing as "no such partial" and skip the comparison.
        Return Nothing

    End Function

    ''' <summary>
    ''' Maps a table identifier to the exam name used in messages. For ORD and EXTRA the name
    ''' depends on whether facultad equals MEDICINA. Any identifier not listed yields an empty
    ''' string, which leaves the message with a blank exam name.
    ''' </summary>
    Private Function Regresa_Cadena_Tabla_Fechas(ByVal obj_tabla_fechas As TABLA_FECHAS, ByVal facultad As String) As String
        Dim cadena As String = ""
        Select Case obj_tabla_fechas

            Case TABLA_FECHAS.PP
                cadena = "PROMEDIO PARCIAL"

            Case TABLA_FECHAS.EO
                ' This label comes from the shared constant NOMBRE_PARCIAL_ORDINARIO and not from
                ' a literal, so its text is defined elsewhere in the class.
                cadena = NOMBRE_PARCIAL_ORDINARIO

            Case TABLA_FECHAS.ORD
                ' The same table identifier gets the "PONDERADO" name only when the faculty
                ' matches MEDICINA exactly as a string.
                If facultad = MEDICINA Then
                    cadena = "ORDINARIO PONDERADO"
                Else
                    cadena = "ORDINARIO"
                End If
            Case TABLA_FECHAS.EE
                cadena = "EXAMEN EXTRAORDINARIO"

            Case TABLA_FECHAS.EXTRA
                ' Mirrors the ORD case: the EXTRA table is labelled as weighted only for the
                ' MEDICINA faculty.
                If facultad = MEDICINA Then
                    cadena = "EXTRAORDINARIO PONDERADO"
                Else
                    cadena = "EXTRAORDINARIO"
                End If

            Case TABLA_FECHAS.TITULO
                cadena = "TITULO"

        End Select

        ' Returns the label chosen above, or the initial empty string when no Case matched.
        Return cadena

    End Function

    ''' <summary>
    ''' Entry point for validating a proposed exam date against the other exams of the same load. It
    ''' fetches all stored dates once, then applies the rule set for the faculty and
    ''' clave_tipo_examen. The result is either the first conflicting message or an empty string.
    ''' Any combination not listed below returns an empty string, and so does a failed load.
    ''' </summary>
    Public Function Valida_Fechas_vs_Otros_Examenes_Ordinario(ByVal clave_materia As String, _
                                                    ByVal clave_grupo As String, _
                                                    ByVal rpe_profesor As String, _
                                                    ByVal clave_ciclo_escolar As String, _
                                                    ByVal periodo As String, ByVal fecha_entrega_Calificaciones As String, _
                                                    ByVal fecha_aplicacion_examen As String, _
                                                    ByVal sqlconexion As SqlClient.SqlConnection, _
                                                    ByVal facultad As String, ByVal clave_tipo_examen As Short, _
                                                    ByVal validarFechaEntrega As Boolean) As String

        Dim mensaje As String = ""
        ' Passed to Regresa_Fechas_Examenes_BD together with the key fields and connection; its
        ' content is not inspected afterwards.
        Dim mensaje_excepcion As String = ""
        Dim DS As DataSet
        ' Every later comparison reads from this one DataSet, so each table is loaded once per
        ' validation and not once per comparison.
        DS = Regresa_Fechas_Examenes_BD(clave_materia, clave_grupo, rpe_profesor, clave_ciclo_escolar, periodo, mensaje_excepcion, sqlconexion)

        ' With no DataSet or no tables there is nothing to compare, and the empty message is
        ' returned as a pass.
        If DS IsNot Nothing AndAlso DS.Tables.Count > 0 Then

            ' Two separate rule sets follow. The MEDICINA branch handles six clave_tipo_examen
            ' values against up to six tables, and the other branch handles three values against
            ' the ORD, EXTRA and TITULO tables.
            If facultad = MEDICINA Then
                '******************************************************************
                'Realiza las validaciones de las fechas vs las de otros exámenes
                'para las facultades de medicina.
                '******************************************************************
                Select Case clave_tipo_examen

                    'EXAMEN ORDINARIO
                    Case 9
                        '**********************************PARA MEDICINA******************************
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.EO,
                                                fecha_entrega_Calificaciones, fecha_aplicacion_examen,
                                                TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)

                        ' Each later check runs only while the message is still empty. The first
                        ' table that rejects the date decides the reported message, and the later
                        ' tables are never checked.
                        If mensaje = "" Then
                            ' With clave_tipo_examen 9, the proposed date must be on or before the
                            ' stored date of each of the EO, ORD, EE, EXTRA and TITULO tables,
                            ' tested in that order.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EE, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones,
                                            fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        '**********************************PARA MEDICINA******************************

                    Case 10
                        '**********************************PARA MEDICINA******************************
                        '' ORDINARIO PONDERADO
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones,
                                                fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)

                        'EXTRAORDINARIO ALTERNATIVO      
                        If mensaje = "" Then
                            ' With clave_tipo_examen 10, the first four checks (ORD, EE, EXTRA,
                            ' TITULO) require on or before. The final PP check reverses the
                            ' direction and requires on or after.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EE, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        '' EXTRAORDINARIO PONDERADO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        'TITULO    
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        'PARCIAL
                        If mensaje = "" Then
                            ' Here the date must not fall before the stored date of the PP table.
                            ' A proposal that passed all the earlier upper limits can still fail
                            ' this lower limit.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.PP, fecha_entrega_Calificaciones,
                                                fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR_IGUAL, facultad, validarFechaEntrega)
                        End If
                        '**********************************PARA MEDICINA******************************
                        'FIN ORDINARIO PONDERADO CON EXTRAORDINARIO ALTERNATIVO 

                    Case 1

                        '**********************************PARA MEDICINA******************************

                        'EXTRAORDINARIO ALTERNATIVO
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.EE, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)

                        '' EXTRAORDINARIO PONDERADO
                        If mensaje = "" Then
                            ' With clave_tipo_examen 1 for MEDICINA, EE, EXTRA and TITULO are
                            ' upper limits (on or before), while PP and EO further down are lower
                            ' limits (on or after).
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones,
                                                    fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        'TITULO     
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        ' PARCIAL
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.PP, fecha_entrega_Calificaciones,
                                                fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        'ORDINARIO ALTERNATIVO
                        If mensaje = "" Then
                            ' The last lower limit: a proposed day strictly earlier than the EO
                            ' table's stored day fails here.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EO, fecha_entrega_Calificaciones,
                                                 fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                        '**********************************PARA MEDICINA******************************
                        'FIN EXTRAORDINARIO PONDERADO - EXTRAORDINARIO ALTERNATIVO 

                    Case 11
                        '**********************************PARA MEDICINA******************************
                        '   FIX2011
                        'Se obtienen las fechas de los exámenes existentes para la carga
                        'y se comparan contra las fechas de los exámenes habilitados para
                        'capturar

                        'Capítulo 4: Fechas

                        'Las fechas proporcionadas PARA ESTE EXAMEN deben ser menor o igual que la fecha de:
                        'Otro examen de tipo ORDINARIO
                        'EXTRAORDINARIO PONDERADO
                        ' TITULO

                        'Si se proporciona una fecha para este examen es obligatorio capturar una fecha para cada uno de los otros tipos de exámenes
                        'y el tipo de examen después de los 3 anteriores en el que se capturó fecha para cada uno de los parciales

                        ' EXTRAORDINARIO PONDERADO
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones, _
                        fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)

                        'TITULO     
                        If mensaje = "" Then
                            ' With clave_tipo_examen 11, EXTRA allows the same day, but TITULO
                            ' uses MENOR, so a proposal on the TITULO day itself fails.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)
                        End If

                        ' PARCIAL
                        If mensaje = "" Then
                            ' From here on, PP, EO and ORD use MAYOR, so the proposed day must be
                            ' strictly later than each of their stored days; an equal day is
                            ' rejected.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.PP, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        '  ORDINARIO ALTERNATIVO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EO, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        '  ORDINARIO PONDERADO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        '   FIX2011
                        '**********************************PARA MEDICINA******************************


                    Case 2
                        '**********************************PARA MEDICINA******************************
                        'TITULO
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones, _
                        fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)

                        'PARCIAL     
                        If mensaje = "" Then
                            ' With clave_tipo_examen 2 for MEDICINA, TITULO is a strict upper
                            ' limit. PP, EO and ORD are strict lower limits, and EE is checked
                            ' last as an inclusive lower limit.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.PP, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        'ORDINARIO ALTERNATIVO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EO, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        'ORDINARIO PONDERADO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        'EXTRAORDINARIO ALTERNATIVO
                        If mensaje = "" Then
                            ' EE alone uses MAYOR_IGUAL in this case, so a proposal on the EE
                            ' table's own day still passes.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EE, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR_IGUAL, facultad, validarFechaEntrega)
                        End If
                        '**********************************PARA MEDICINA******************************

                    Case 3
                        '**********************************PARA MEDICINA******************************

                        'PARCIAL     
                        If mensaje = "" Then
                            ' With clave_tipo_examen 3 for MEDICINA, every listed table is a
                            ' strict lower limit. The proposed day must come after the stored day
                            ' of PP, EO, ORD, EE and EXTRA alike. The message is always empty at
                            ' this first check, so the guard never skips it.
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.PP, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        'ORDINARIO ALTERNATIVO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EO, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        'ORDINARIO PONDERADO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        'EXTRAORDINARIO ALTERNATIVO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EE, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                        'EXTRAORDINARIO PONDERADO
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                    ' Any other clave_tipo_examen for MEDICINA runs no comparison and returns an
                    ' empty message.
                    Case Else

                        '**********************************PARA MEDICINA******************************

                End Select
                '******************************************************************
            Else

                '******************************************************************
                'Realiza las validaciones de las fechas vs las de otros exámenes
                'para las facultades EXCEPTO medicina.
                '******************************************************************
                Select Case clave_tipo_examen

                    ' Outside MEDICINA, clave_tipo_examen 1 must be on or before both the EXTRA
                    ' and TITULO days, checked in that order.
                    Case 1
                        '*********************************************************************
                        ' EXTRAORDINARIO
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones, _
                        fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)

                        ' TITULO 
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MENOR_IGUAL, facultad, validarFechaEntrega)
                        End If

                    ' Outside MEDICINA, clave_tipo_examen 2 must fall strictly between ORD and
                    ' TITULO. For example, with ORD on the 10th and TITULO on the 20th, the 15th
                    ' passes both checks. The 20th fails at TITULO, so ORD is not checked. The
                    ' 10th passes TITULO and then fails at ORD.
                    Case 2
                        '*********************************************************************
                        ' TITULO
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.TITULO, fecha_entrega_Calificaciones, _
                        fecha_aplicacion_examen, TIPO_COMPARACION.MENOR, facultad, validarFechaEntrega)

                        ' ORDINARIO 
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                    ' Outside MEDICINA, clave_tipo_examen 3 must be strictly after both the ORD
                    ' and EXTRA days. A proposal equal to either day is rejected.
                    Case 3
                        '*********************************************************************
                        ' ORDINARIO
                        mensaje = Compara_Fechas(DS, TABLA_FECHAS.ORD, fecha_entrega_Calificaciones, _
                        fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)

                        ' EXTRAORDINARIO 
                        If mensaje = "" Then
                            mensaje = Compara_Fechas(DS, TABLA_FECHAS.EXTRA, fecha_entrega_Calificaciones, _
                            fecha_aplicacion_examen, TIPO_COMPARACION.MAYOR, facultad, validarFechaEntrega)
                        End If

                End Select
            End If

        End If
        ' Returns the first conflict found, or an empty string when all applicable checks passed,
        ' the load produced no tables, or the clave_tipo_examen has no rule set.
        Return mensaje
    End Function


End Class
