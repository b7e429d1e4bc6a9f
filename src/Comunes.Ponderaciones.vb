' Builds and checks per-partial weighting lists for grade capture, counts NP and SD grades for
' each student, and maps final grades to status codes. Weighting rows come from a DataTable or
' DataSet with numero_parcial, ponderacion and es_fraccion columns, where es_fraccion = 1 marks an
' automatic (fraction) weighting. Regresa_lParcialesxPonderacion fills the PARCIALXPONDERACION
' list that Regresa_Parciales_Capturados_Automaticos then scans. RegresaValorPonderacionxParcial
' feeds Regresar_Lista_Ponderacion_Existente, which
' Validar_Examenes_Capturados_vs_Ponderacion_Capturada compares against the list built with
' Inserta_Lista_Parciales_Encontrados. Several methods report results through ByRef counters and
' flags that they add to but never reset, so callers must zero them first.
Imports System.Data.SqlClient
Imports System.Drawing

Partial Public Class Comunes

#Region "VARIABLES PLANES DE ESTUDIO"
    '------------ Claves de los planes de estudios 2015  ------------
#End Region

    'INSERTA LAS PONDERACIONES AUTOMÁTICAS PARA CALIFICA 
    'Metodo que nos sirve para validar que no mande a capturar mas ponderaciones automaticas de las que deben ser
    Public Function Regresa_Parciales_Capturados_Automaticos(ByRef entro As Boolean, ByVal list_parcialesxponderacion As ArrayList, ByVal marcados As Short, ByVal parcialesxmateria As Short,
                                                             ByVal chb_automatica_edo As Boolean) As String
        ' Collects the partial numbers that have a nonzero weighting but no published exam, joined
        ' with commas (entries (1,20,published), (2,30,not), (3,0,not) give "2"). It only does
        ' this when the automatic checkbox is on and every partial is marked (marcados =
        ' parcialesxmateria). entro is set to True when something is found but is never set back
        ' to False.
        Dim msg As String = ""
        For i As Short = 0 To list_parcialesxponderacion.Count - 1
            If chb_automatica_edo AndAlso marcados = parcialesxmateria Then
                If CShort(CType(list_parcialesxponderacion(i), PARCIALXPONDERACION).ponderacion) <> 0 AndAlso CType(list_parcialesxponderacion(i), PARCIALXPONDERACION).existe_parcial_publicado = False Then
                    If msg = "" Then
                        msg = CType(list_parcialesxponderacion(i), PARCIALXPONDERACION).no_parcial.ToString
                        entro = True
                    Else
                        msg = msg & "," & (CType(list_parcialesxponderacion(i), PARCIALXPONDERACION).no_parcial.ToString)
                        entro = True
                    End If

                End If
            End If
        Next
        Return msg
    End Function

    ''' <summary>
    ''' Appends PARCIALXPONDERACION entries to the caller's list and returns that same list. With
    ''' published data there is one entry per partial from 1 to parcialesxmateria, and a partial
    ''' with no weighting row gets weighting 0, not automatic, not published. Without published data
    ''' there is one entry per weighting row, in table order, all unpublished, and msg is cleared.
    ''' </summary>
    Public Function Regresa_lParcialesxPonderacion(ByVal DT_Ponderaciones As DataTable, ByVal parcialesxmateria As Short, ByRef msg As String,
                                                   ByVal list_parcialesxponderacion As ArrayList, ByVal DT_Publicados As DataTable) As ArrayList
        Dim existe_publicado As Boolean = False
        Dim es_automatica As Boolean = False
        Dim ponderacion As Short = 0
        If DT_Publicados IsNot Nothing AndAlso DT_Publicados.Rows.Count > 0 Then
            For i As Short = 1 To parcialesxmateria
                ' Reset for each partial so a partial with no weighting row does not inherit the
                ' previous partial's values.
                existe_publicado = False
                es_automatica = False
                ponderacion = 0

                For j As Short = 0 To DT_Ponderaciones.Rows.Count - 1 'Buscamos el parcial en el datatable de ponderaciones
                    If i = DT_Ponderaciones.Rows(j).Item("numero_parcial") Then
                        ' The published flag is only evaluated for partials that have a weighting
                        ' row; otherwise it stays False.
                        If EstaPublicadoxExamen(DT_Publicados, i) Then ' Revismaos si el parcial esta publicado en BD
                            existe_publicado = True
                        Else
                            existe_publicado = False
                        End If
                        es_automatica = IIf(DT_Ponderaciones.Rows(j).Item("es_fraccion") = 1, True, False) 'revisamos si es automatico
                        ponderacion = DT_Ponderaciones.Rows(j).Item("ponderacion") 'sacmoas la ponderacion
                        ' Only the first weighting row for a given partial number is used.
                        Exit For
                    End If
                Next

                list_parcialesxponderacion.Add(New PARCIALXPONDERACION(i, ponderacion, existe_publicado, es_automatica))
            Next
        Else
            For i As Short = 0 To DT_Ponderaciones.Rows.Count - 1 'Buscamos el parcial en el datatable de ponderaciones
                list_parcialesxponderacion.Add(New PARCIALXPONDERACION(DT_Ponderaciones.Rows(i).Item("numero_parcial"), DT_Ponderaciones.Rows(i).Item("ponderacion"), False, IIf(DT_Ponderaciones.Rows(i).Item("es_fraccion") = 1, True, False)))
            Next
            msg = ""
        End If
        Return list_parcialesxponderacion
    End Function


    ''Funcion que valida que la ponderacion obtenida en sic coincide con lo que existe en la BD
    Public Function Validar_Examenes_Capturados_vs_Ponderacion_Capturada(ByVal lista_parciales_encontrados As ArrayList, ByVal DS_Ponderaciones As DataSet,
                                                                         ByVal parcialesxmateria As Short) As Boolean
        ' Returns True only if every partial with a nonblank, nonzero weighting appears in
        ' lista_parciales_encontrados with a nonempty valor. For example, weightings for partials
        ' 1, 2 and 3 with only 1 and 3 found return False at partial 2. If either list is empty
        ' the check is skipped and the result is True.
        Dim automatica As Boolean = False

        Dim lista_ponderacion As New ArrayList
        lista_ponderacion = Regresar_Lista_Ponderacion_Existente(parcialesxmateria, DS_Ponderaciones, automatica)
        Dim existe_parcial As Boolean = False

        If lista_ponderacion.Count > 0 AndAlso lista_parciales_encontrados.Count > 0 Then
            For i As Short = 0 To lista_ponderacion.Count - 1
                existe_parcial = False

                For j As Short = 0 To lista_parciales_encontrados.Count - 1
                    If CType(lista_ponderacion(i), ESTRUCT_PONDERACION).no_parcial = CType(lista_parciales_encontrados(j), ESTRUCT_PONDERACION).no_parcial AndAlso
                        CType(lista_parciales_encontrados(j), ESTRUCT_PONDERACION).valor <> "" Then
                        existe_parcial = True
                        Exit For
                    End If
                Next
                ' Stops at the first weighted partial that has no captured value.
                If existe_parcial = False Then
                    Return False
                End If
            Next
        End If
        Return True

    End Function

    ''' <summary>
    ''' Builds ESTRUCT_PONDERACION(partial, weighting text) for partials 1 to parcialesxmateria
    ''' whose weighting is neither blank nor "0". Only partial numbers 1 to 6 have a Case, so higher
    ''' numbers are skipped. A " " returned for missing data trims to "" and is skipped too.
    ''' automatica ends up holding whatever the last RegresaValorPonderacionxParcial call set it to.
    ''' </summary>
    Private Function Regresar_Lista_Ponderacion_Existente(ByVal parcialesxmateria As Short, ByVal DS_Ponderaciones As DataSet,
                                                          ByRef automatica As Boolean) As ArrayList
        Dim lista_ponderacion As New ArrayList
        Dim ponderacion As String = ""
        Dim obj_estruct_ponderacion As New ESTRUCT_PONDERACION
        Dim es_parcial As Boolean = False
        automatica = False

        For i As Short = 1 To parcialesxmateria
            ponderacion = ""
            ' A fresh structure on each pass, so an entry already added to the list is not
            ' overwritten.
            obj_estruct_ponderacion = New ESTRUCT_PONDERACION
            es_parcial = False
            Select Case i
                Case 1
                    ponderacion = RegresaValorPonderacionxParcial(DS_Ponderaciones, i, automatica)
                    If ponderacion.Trim <> "" AndAlso ponderacion.Trim <> "0" Then
                        obj_estruct_ponderacion = New ESTRUCT_PONDERACION(1, ponderacion)
                        es_parcial = True
                    End If
                Case 2
                    ponderacion = RegresaValorPonderacionxParcial(DS_Ponderaciones, i, automatica)
                    If ponderacion.Trim <> "" AndAlso ponderacion.Trim <> "0" Then
                        obj_estruct_ponderacion = New ESTRUCT_PONDERACION(2, ponderacion)
                        es_parcial = True
                    End If
                Case 3
                    ponderacion = RegresaValorPonderacionxParcial(DS_Ponderaciones, i, automatica)
                    If ponderacion.Trim <> "" AndAlso ponderacion.Trim <> "0" Then
                        obj_estruct_ponderacion = New ESTRUCT_PONDERACION(3, ponderacion)
                        es_parcial = True
                    End If
                Case 4
                    ponderacion = RegresaValorPonderacionxParcial(DS_Ponderaciones, i, automatica)
                    If ponderacion.Trim <> "" AndAlso ponderacion.Trim <> "0" Then
                        obj_estruct_ponderacion = New ESTRUCT_PONDERACION(4, ponderacion)
                        es_parcial = True
                    End If
                Case 5
                    ponderacion = RegresaValorPonderacionxParcial(DS_Ponderaciones, i, automatica)
                    If ponderacion.Trim <> "" AndAlso ponderacion.Trim <> "0" Then
                        obj_estruct_ponderacion = New ESTRUCT_PONDERACION(5, ponderacion)
                        es_parcial = True
                    End If
                Case 6
                    ponderacion = RegresaValorPonderacionxParcial(DS_Ponderaciones, i, automatica)
                    If ponderacion.Trim <> "" AndAlso ponderacion.Trim <> "0" Then
                        obj_estruct_ponderacion = New ESTRUCT_PONDERACION(6, ponderacion)
                        es_parcial = True
                    End If
            End Select
            If es_parcial Then
                lista_ponderacion.Add(obj_estruct_ponderacion)
            End If
        Next
        Return lista_ponderacion
    End Function

    'METODO QUE NOS REGRESA EL VALOR DE LA PONDERACION DE ACUERDO AL PARCIAL LE ENVIAMOS
    Public Function RegresaValorPonderacionxParcial(ByVal DS_Ponderaciones As DataSet, ByVal i As Short, ByRef automatica As Boolean) As String
        ' Looks up partial i in the first table of the DataSet and returns its weighting as text.
        ' For a fraction row the text becomes "1 / n", so weighting 3 gives "1 / 3", while "0"
        ' stays "0". If no row matches, the result is "" and automatica is False. The guard reads
        ' Rows(0), so the table needs at least one row, and a first cell of 0 makes the method
        ' return a single space.
        Dim valor As String = ""
        automatica = False
        If DS_Ponderaciones IsNot Nothing AndAlso DS_Ponderaciones.Tables(0) IsNot Nothing AndAlso DS_Ponderaciones.Tables(0).Rows(0).Item(0) <> 0 Then
            For k As Short = 0 To DS_Ponderaciones.Tables(0).Rows.Count - 1
                If DS_Ponderaciones.Tables(0).Rows(k).Item("numero_parcial") = i Then
                    valor = DS_Ponderaciones.Tables(0).Rows(k).Item("ponderacion")
                    If DS_Ponderaciones.Tables(0).Rows(k).Item("es_fraccion") = 1 Then
                        automatica = True
                    End If
                    ' Only the first row for the partial is read.
                    Exit For
                End If
            Next
            If automatica = True Then
                If valor <> "0" Then
                    valor = "1 / " & valor
                End If
            End If
        Else
            valor = " "
        End If
        Return valor
    End Function
    'Esta funcion se usa en el proyecto de calificaciones
    Public Function Regresa_Dato_Comparar(ByVal parcialesxmateria As Short, ByVal contador As Short, ByVal obj_caso_ponderacion As CASOS_PONDERACION,
                                          ByVal facultad As String) As Short
        ' HABITAT, ESTOMA and MEDICINA may return contador under USAR_PONDERACION, and
        ' every other faculty always gets parcialesxmateria.
        If facultad = HABITAT OrElse facultad = ESTOMA OrElse facultad = MEDICINA Then
            If obj_caso_ponderacion = CASOS_PONDERACION.USAR_PONDERACION Then
                Return contador
            Else
                Return parcialesxmateria
            End If
        Else
            Return parcialesxmateria
        End If
    End Function

    'Esta funcion se usa en el proyecto de calificaciones
    Public Sub Buscar_Dato_Arreglo(ByRef arreglo_contadores As ArrayList,
                                   ByVal contador As Short, ByRef arreglo_contadores_menos As ArrayList)
        ' arreglo_contadores holds Points where X is a counter value and Y is how many times it
        ' was seen. An empty or Nothing list gets (contador, 1), and because the parameter is
        ' ByRef a new list reaches the caller. Otherwise the scan stops at the first entry that
        ' either matches X, whose Y is then incremented, or has X below contador, in which case
        ' contador is recorded in arreglo_contadores_menos instead. With [(3,2)], contador 3 gives
        ' (3,3), 4 goes to the second list, and 2 changes nothing.
        Dim obj_point As New Point
        If arreglo_contadores Is Nothing OrElse arreglo_contadores.Count = 0 Then
            If arreglo_contadores Is Nothing Then arreglo_contadores = New ArrayList
            arreglo_contadores.Add(New Point(contador, 1))
            Exit Sub
        End If
        Try
            For i As Short = 0 To arreglo_contadores.Count - 1
                obj_point = arreglo_contadores(i)
                If obj_point.X = contador Then
                    ' Point is a structure, so the list element is replaced with a new Point;
                    ' changing obj_point alone would leave the stored value unchanged.
                    arreglo_contadores(i) = New Point(obj_point.X, (obj_point.Y + 1))
                    Exit For
                ElseIf CType(arreglo_contadores(i), Point).X < contador Then
                    Buscar_Dato_Arreglo(arreglo_contadores_menos, contador)
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    'Esta funcion se usa en el proyecto de calificaciones
    Private Sub Buscar_Dato_Arreglo(ByRef arreglo_contadores_menos As ArrayList,
                                    ByVal contador As Short)
        ' Applies the same counting to the second list. The difference is that reaching an entry
        ' with a smaller X before any match appends (contador, 1), so [(2,1)] with contador 4
        ' becomes [(2,1),(4,1)]. An entry with a larger X is passed over.
        Dim obj_point As New Point
        If arreglo_contadores_menos Is Nothing OrElse arreglo_contadores_menos.Count = 0 Then
            If arreglo_contadores_menos Is Nothing Then arreglo_contadores_menos = New ArrayList
            arreglo_contadores_menos.Add(New Point(contador, 1))
            Exit Sub
        End If
        Try
            For i As Short = 0 To arreglo_contadores_menos.Count - 1
                obj_point = arreglo_contadores_menos(i)
                If obj_point.X = contador Then
                    arreglo_contadores_menos(i) = New Point(arreglo_contadores_menos(i).x, arreglo_contadores_menos(i).Y + 1)
                    Exit For
                ElseIf CType(arreglo_contadores_menos(i), Point).X < contador Then
                    arreglo_contadores_menos.Add(New Point(contador, 1))
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds obj only when no entry has the same no_parcial, and increments contador only when
    ''' something is added, so contador counts distinct partials across calls. A Nothing list is
    ''' returned unchanged and contador is not touched.
    ''' </summary>
    Public Function Inserta_Lista_Parciales_Encontrados(ByVal obj As ESTRUCT_PONDERACION, ByVal lista_parciales_encontrados As ArrayList, ByRef contador As Short) As ArrayList
        If lista_parciales_encontrados IsNot Nothing Then
            If lista_parciales_encontrados.Count = 0 Then
                contador += 1
                lista_parciales_encontrados.Add(obj)
            Else
                'Debemos buscar que el parcial no exista 
                For i As Short = 0 To lista_parciales_encontrados.Count - 1
                    If CType(lista_parciales_encontrados(i), ESTRUCT_PONDERACION).no_parcial = obj.no_parcial Then
                        Return lista_parciales_encontrados 'ya existe 
                    End If
                Next
                contador += 1
                lista_parciales_encontrados.Add(obj)
            End If
        End If
        Return lista_parciales_encontrados
    End Function


    'Esta funcion se usa en el proyecto de calificaciones
    Public Function Regresa_Num_NP_SD_Suma_x_Alumno(ByVal DT_Parciales As DataTable, ByVal i As Short, ByRef contador As Short, ByRef contador_sd As Short,
                                                    ByRef suma As Double, ByVal claveUnica As String, ByVal DS_Ponderaciones As DataSet,
                                                    ByVal parcialesxmateria As Short, ByRef contador_np As Short) As ArrayList
        ' Scans the rows of one student (claveUnica) whose exam type is PARCIAL and skips blank
        ' grades. NP and SD bump contador plus their own counter and are listed with that text.
        ' Any other grade bumps contador and adds the row's weighted value from
        ' Regresa_PonderacionxParcial to suma, and the entry stores the running suma at that
        ' point. For example, rows "8", "NP" and "SD" give contador 3, contador_np 1 and
        ' contador_sd 1. The ByRef totals keep adding to whatever the caller passed in.
        Dim lista_ponderaciones As New ArrayList
        Dim obj_estruc_pondera As New ESTRUCT_PONDERACION
        For o As Short = 0 To DT_Parciales.Rows.Count - 1
            If DT_Parciales.Rows(o).Item("clave_unica") = claveUnica AndAlso
                DT_Parciales.Rows(o).Item("clave_tipo_Examen") = TEXAMENPARCIAL.PARCIAL Then
                If CStr(DT_Parciales.Rows(o).Item("calificacion")).Trim <> "" Then
                    If CStr(DT_Parciales.Rows(o).Item("calificacion")).ToUpper.Trim = "NP" Then
                        contador += 1
                        contador_np += 1
                        obj_estruc_pondera = New ESTRUCT_PONDERACION(DT_Parciales.Rows(o).Item("numero_parcial"), "NP")
                        lista_ponderaciones.Add(obj_estruc_pondera)
                    ElseIf CStr(DT_Parciales.Rows(o).Item("calificacion")).ToUpper.Trim = "SD" Then
                        contador += 1
                        contador_sd += 1
                        obj_estruc_pondera = New ESTRUCT_PONDERACION(DT_Parciales.Rows(o).Item("numero_parcial"), "SD")
                        lista_ponderaciones.Add(obj_estruc_pondera)
                    ElseIf CStr(DT_Parciales.Rows(o).Item("calificacion")).ToUpper.Trim <> "SD" Then
                        contador += 1
                        suma = suma + CType(Regresa_PonderacionxParcial(DT_Parciales.Rows(o), DS_Ponderaciones, parcialesxmateria), Double)
                        obj_estruc_pondera = New ESTRUCT_PONDERACION(DT_Parciales.Rows(o).Item("numero_parcial"), suma)
                        lista_ponderaciones.Add(obj_estruc_pondera)
                    End If
                End If
            End If
        Next
        Return lista_ponderaciones
    End Function


    'Funcion para validar que no existan mas SD de los que permite el plan
    Public Function Validar_No_SD_x_No_Parciales(ByVal parcialesxmateria As Short, ByVal contador_sd As Short, ByVal clavePlanEstudios As Short,
                                                 ByVal facultad As String) As Boolean

        ' Returns True when the SD count reaches the plan's limit. For DERECHO with plan 2019 or
        ' later, a single SD is enough. Otherwise the limit is parcialesxmateria - 2 for more than
        ' 4 partials (6 partials, 4 SD gives True) and parcialesxmateria - 1 for 4 or fewer (3
        ' partials, 2 SD gives True).
        If facultad = DERECHO AndAlso clavePlanEstudios >= 2019 Then
            If contador_sd > 0 Then
                Return True
            Else
                Return False
            End If
        End If

        If parcialesxmateria > 4 Then
            If contador_sd >= parcialesxmateria - 2 Then
                Return True
            Else
                Return False
            End If
        ElseIf parcialesxmateria < 5 Then
            If contador_sd >= parcialesxmateria - 1 Then
                Return True
            End If
        End If
        Return False
    End Function

    'Funcion que nos regresa la modalidad de s.d para medicina
    Public Function Regresa_Modalidad_SD_MEDICINA(ByVal calificacion As String) As String 'ESTOMA, HABITAT
        ' Nothing, an empty string or text that cannot convert to Double all return "RM".
        Dim mayor As Double = 0
        If calificacion IsNot DBNull.Value AndAlso calificacion IsNot Nothing AndAlso calificacion <> "" Then
            Try
                mayor = calificacion
                ' Bands: 6 to 10 EO, 5 to below 6 EE, 0 to below 5 ET; a negative value or one
                ' above 10 falls through to RM.
                If mayor >= 6 AndAlso mayor <= 10 Then
                    Return "EO"
                ElseIf mayor >= 5 AndAlso mayor < 6 Then
                    Return "EE"
                ElseIf mayor >= 0 AndAlso mayor < 5 Then
                    Return "ET"
                End If
            Catch ex As Exception
                Return "RM"
            End Try
            ' Only reached when no band matched, so every path from here returns "RM".
            If calificacion > 10 Then
                Return "RM"
            End If
        Else
            Return "RM"
        End If
        Return "RM"
    End Function

    ' Es la funcion que nos dice si el alumno ya la llevo en el mismo plan, carrera y generacion
    Public Function Es_Repetidor(ByVal clave_unica As String, ByVal DT As DataTable, ByVal clavePlanEstudios As Short, ByVal claveCarrera As String,
                                 ByVal generacion As Short) As Boolean
        ' Returns True on the first row matching the student, plan, career and generation all at
        ' once. A Nothing or empty table gives False.
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
            For i As Short = 0 To DT.Rows.Count - 1
                If DT.Rows(i).Item("clave_unica") = clave_unica AndAlso clavePlanEstudios = DT.Rows(i).Item("cve_plan_estudios") AndAlso
                    claveCarrera = DT.Rows(i).Item("cve_carrera") AndAlso generacion = DT.Rows(i).Item("generacion") Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function


    'Funcion que nos regresa la ponderacion final
    Public Function Regresa_Calificacion_Ponderacion(ByVal calificacion_mayor As String, ByVal clave_tipo_examen As Short, ByRef mensaje As String) As String
        ' Maps the best grade to a final weighting returned as text. For type 1, 8 or more gives
        ' 10, [7,8) gives 9 and [6,7) gives 8. For type 2, [7,8] gives 8 and [6,7) gives 7.5.
        ' Anything else gives "0". Text that cannot convert sets mensaje and also returns "0".
        If clave_tipo_examen = 1 Then
            Try
                If CType(calificacion_mayor, Double) >= 8 Then
                    Return 10
                ElseIf CType(calificacion_mayor, Double) >= 7 AndAlso CType(calificacion_mayor, Double) < 8 Then
                    Return 9
                ElseIf CType(calificacion_mayor, Double) >= 6 AndAlso CType(calificacion_mayor, Double) < 7 Then
                    Return 8
                End If
            Catch ex As Exception
                mensaje = "Ocurrió un error al generar la ponderación del ordinario."
            End Try

        ElseIf clave_tipo_examen = 2 Then
            Try
                If CType(calificacion_mayor, Double) >= 7 AndAlso CType(calificacion_mayor, Double) <= 8 Then
                    Return 8
                ElseIf CType(calificacion_mayor, Double) >= 6 AndAlso CType(calificacion_mayor, Double) < 7 Then
                    Return 7.5
                End If
            Catch ex As Exception
                mensaje = "Ocurrió un error al generar la ponderación del extraordinario"
            End Try
        End If
        Return 0
    End Function


    'Regresa calificaciones con ponderaciones
    Public Function Regresa_CalificacionesxClaveMateria_BD(ByVal clave_ciclo_escolar As String, ByVal periodo As String,
                                                           ByRef errore As String, ByVal cadena As String, ByVal clave_tipo_examen As Short,
                                                           ByVal dataTablee As DataTable) As DataSet
        ' Runs the stored procedure with the DataTable as @param plus the cycle, period and exam
        ' type. It returns the filled DataSet only when its first table has rows. An empty result
        ' returns Nothing, and an exception puts its text in errore and also returns Nothing.
        Dim conexion As New SqlClient.SqlConnection(cadena)
        Dim da As New SqlClient.SqlDataAdapter("Regresa_CalificacionesxClaveMateria2", conexion)
        Dim ds As DataSet = Nothing
        Try
            da.SelectCommand.CommandType = CommandType.StoredProcedure
            da.SelectCommand.Parameters.AddWithValue("@param", dataTablee)

            da.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            da.SelectCommand.Parameters("@ciclo").Value = clave_ciclo_escolar

            da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            da.SelectCommand.Parameters("@periodo").Value = periodo

            da.SelectCommand.Parameters.Add("@clave_tipo_examen", SqlDbType.Int, 2)
            da.SelectCommand.Parameters("@clave_tipo_examen").Value = clave_tipo_examen

            ' CommandTimeout is in seconds, so the procedure may run for a long time before the
            ' call fails.
            da.SelectCommand.CommandTimeout = 2000
            conexion.Open()
            ds = New DataSet
            da.Fill(ds)
            da.Dispose()
            conexion.Close()
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Return ds
            End If
        Catch ex As Exception
            errore = ex.ToString
        End Try
        ' Reached after an empty result or an exception; it closes the connection if the failure
        ' left it open.
        If conexion.State = ConnectionState.Open Then conexion.Close() : da.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts only digits and dots, so "8.5" and also "1.2.3" pass, and an empty string returns
    ''' True. Nothing causes an exception inside the loop, which is caught and gives False.
    ''' </summary>
    Public Function Validar_Calificacion_Numerica(ByVal calificacion As String) As Boolean
        Try
            For i As Short = 0 To calificacion.Length - 1
                If Char.IsDigit(calificacion(i)) = False AndAlso calificacion(i) <> "." Then
                    Return False
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Applies the same rule as Validar_Calificacion_Numerica: any character other than a digit or
    ''' a dot gives False.
    ''' </summary>
    Public Function Validar_Calificacion_NumericaWEB(ByVal calificacion As String) As Boolean
        Try
            For i As Short = 0 To calificacion.Length - 1
                If Char.IsDigit(calificacion(i)) = False Then
                    If calificacion(i) = "." Then
                        'NO HACER NADA
                    Else
                        Return False
                    End If

                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns "R" for SD, NP or NA, "A" for AC, and otherwise compares the grade as a number. The
    ''' pass mark is 6 for grade L and 7 for any other grade, so "6.5" gives "A" with L and "R"
    ''' otherwise. Text that cannot be compared numerically is caught and gives "R".
    ''' </summary>
    Public Function Regresa_EdoMateriaxCalificacion(ByVal calificacion As String, ByVal clave_grado As Char) As Char
        Try
            If calificacion.Trim.ToUpper = "SD" OrElse calificacion.Trim.ToUpper = "NP" OrElse calificacion.Trim.ToUpper = "NA" Then
                Return "R"
            ElseIf calificacion.Trim.ToUpper = "AC" Then
                Return "A"
            Else
                If calificacion < 6 And clave_grado = "L" Then
                    Return "R"
                ElseIf calificacion < 7 And clave_grado <> "L" Then
                    Return "R"
                Else
                    Return "A"
                End If
            End If
        Catch ex As Exception
            Return "R"
        End Try
    End Function
End Class
