' Part of the Comunes class: it holds the enumerations and small structures shared by the
' grade-capture code, plus standalone helpers. The helpers check that a grid of partial grades is
' filled in, map grades or modality codes for the Derecho 2019/2016 plans to TIPO_SD outcomes,
' look up subjects in a catalog table or a fixed list, and write a capture log row through a
' stored procedure. The helpers share no state: each one receives its grid, table or connection
' string as an argument. Several enums give one number to more than one name, so turning a stored
' number back into a name is ambiguous.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Security.Cryptography

Partial Public Class Comunes



#Region "funciones del examen parcial"

    ''' <summary>
    ''' Dice si todos los parciales tienen calificacion
    ''' </summary>
    ''' <param name="dgv">datagridview de los parciales</param>
    ''' <param name="indice"> columna de las calificaciones</param>
    ''' <returns>true o false</returns>
    '''     
    Public Function ValidaListaParcialesCompletos(ByVal dgv As DataGridView, ByVal indice As Short) As Boolean
        ' Counts the rows with a grade, starting at the top and stopping at the first blank one,
        ' so the result is True only when the count reaches the row total; e.g. with 5 rows and
        ' row 3 blank, validos = 2 and it returns False, while an empty grid gives 0 = 0 and
        ' returns True.
        Dim validos As Short = 0
        ' Any exception, such as an indice outside the columns, is swallowed, and the partial
        ' count then falls short of Rows.Count, so the method returns False.
        Try
            For i As Short = 0 To dgv.Rows.Count - 1
                ' AndAlso keeps CStr from running on DBNull; a cell holding Nothing also counts as
                ' blank, because VB string comparison treats Nothing as equal to "".
                If dgv.Rows(i).Cells(indice).Value IsNot DBNull.Value AndAlso CStr(dgv.Rows(i).Cells(indice).Value) <> "" Then
                    validos += 1
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

        If validos = dgv.Rows.Count Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Derecho Planes 2019 y 2016"

    ''' <summary>
    ''' Inside a Structure, Dim fields are Public, so callers can read and set every member
    ''' directly.
    ''' </summary>
    Public Structure PARCIALXPONDERACION
        Dim no_parcial As Short
        Dim ponderacion As String
        Dim existe_parcial_publicado As Boolean
        Dim es_fraccion As Boolean

        Public Sub New(no_parcial_l As Short, ponderacion_l As String, existe_parcial_publicado_l As Boolean, es_fraccion_l As Boolean)
            no_parcial = no_parcial_l
            ponderacion = ponderacion_l
            existe_parcial_publicado = existe_parcial_publicado_l
            es_fraccion = es_fraccion_l
        End Sub
    End Structure

    ''' <summary>
    ''' Serializable lets values of this structure, or lists of them, pass through .NET
    ''' serialization; the grade and the weighting are kept as text, not as numbers.
    ''' </summary>
    <Serializable>
    Public Structure LISTA_PONDERADA
        Public clave_unica As String
        Public calificacion As String
        Public ponderacion As String

        Public Sub New(ByVal clave As String, ByVal calif As String, ByVal ponde As String)
            clave_unica = clave
            calificacion = calif
            ponderacion = ponde
        End Sub

    End Structure

    Public Structure ESTRUCT_PONDERACION
        Dim no_parcial As Short
        Dim valor As String

        Public Sub New(no_parcial As Short, valor As String)
            Me.no_parcial = no_parcial
            Me.valor = valor
        End Sub
    End Structure


    Public Enum TIPO_PONDERACION
        NINGUNA = 0
        NORMAL = 1
        TOTAL = 2
        ERRORE = 3
        TOTAL_PERO_SIN_GRUPO_ANTERIOR = 4
        TOTAL_PERO_CALIFICACIONES_ANTERIORES = 5
    End Enum

    ''' <summary>
    ''' Maps a raw grade to a TIPO_SD outcome: "SD" and "NP" give RM, "AC" and "NA" give NA, and a
    ''' numeric 6 or above gives EO. For subjects 430 and 437 anything below 6 is RM; for other
    ''' subjects 5 up to below 6 is EE and below 5 is ET. The numeric tests rely on late-bound
    ''' conversion of the string to a number, so non-numeric text or Nothing throws and the Catch
    ''' returns NA. Example: "5.5" gives RM for 430 and EE for 100, and "4" gives ET for 100.
    ''' </summary>
    Public Function Regresa_TipoSDxCalificacion_DERECHO_2019(ByVal calificacion As String, ByVal claveMateria As Integer) As TIPO_SD
        Try
            ' claveMateria is an Integer here, unlike the String keys used by the other Derecho
            ' helpers.
            If claveMateria = 430 OrElse claveMateria = 437 Then
                If calificacion.Trim.ToUpper = "SD" Then
                    Return TIPO_SD.RM
                ElseIf calificacion.Trim.ToUpper = "NP" Then
                    Return TIPO_SD.RM
                ElseIf calificacion.Trim.ToUpper = "AC" OrElse calificacion.Trim.ToUpper = "NA" Then
                    Return TIPO_SD.NA
                ElseIf calificacion >= 6 Then
                    Return TIPO_SD.EO
                Else
                    Return TIPO_SD.RM
                End If
            Else
                If calificacion.Trim.ToUpper = "SD" Then
                    Return TIPO_SD.RM
                ElseIf calificacion.Trim.ToUpper = "NP" Then
                    Return TIPO_SD.RM
                ElseIf calificacion.Trim.ToUpper = "AC" OrElse calificacion.Trim.ToUpper = "NA" Then
                    Return TIPO_SD.NA
                ElseIf calificacion >= 6 Then
                    Return TIPO_SD.EO
                ElseIf calificacion >= 5 AndAlso calificacion < 6 Then
                    Return TIPO_SD.EE
                ElseIf calificacion < 5 Then
                    Return TIPO_SD.ET
                Else
                    Return TIPO_SD.NA
                End If
            End If
        Catch ex As Exception
            Return TIPO_SD.NA
        End Try
    End Function

    ''' <summary>
    ''' Only tipo_modalidad_sd decides the result, compared exactly and case-sensitively: "NA2" and
    ''' "NA" both give NA, and Nothing, lowercase codes or unknown codes fall through to NA. The
    ''' enum value comes back widened to Short.
    ''' </summary>
    Public Function Regresa_TipoSD_DERECHO_2019(ByVal tipo_modalidad_sd As String, planEstudios As Short, facultad As String, carrera As String, claveMateria As String, calificacion As String) As Short
        Try
            Select Case tipo_modalidad_sd
                Case "EO"
                    Return TIPO_SD.EO
                Case "EE"
                    Return TIPO_SD.EE
                Case "ET"
                    Return TIPO_SD.ET
                Case "NA2", "NA"
                    Return TIPO_SD.NA
                Case "RM"
                    Return TIPO_SD.RM
            End Select
        Catch ex As Exception

        End Try
        Return TIPO_SD.NA
    End Function

    ''' <summary>
    ''' Plans 2019 and later accept carreras "001" and "006"; plan 2016 accepts only "006". Example:
    ''' (2016, "001") gives False and (2022, "001") gives True. Any other plan gives False.
    ''' </summary>
    Public Function ValidaCarreras_DERECHO_2019(ByVal clavePlanEstudios As Short, ByVal carrera As String) As Boolean
        If clavePlanEstudios >= 2019 AndAlso (carrera = "001" OrElse carrera = "006") Then
            Return True
        ElseIf clavePlanEstudios = 2016 AndAlso carrera = "006" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Retornar el nombre de la materia dado su clave
    ''' </summary>
    ''' <param name="DT">tabla que contiene el catalogo de materias del periodo</param>
    ''' <param name="claveMateria">clave de la materia a buscar</param>
    ''' <returns>Nombre de la materia o vacio si no existe</returns>
    Public Function Busca_Nombre_Materia(ByVal DT As DataTable, ByVal claveMateria As String) As String
        ' Does a linear scan and returns the "nombre" of the first row whose clave_materia
        ' matches. It returns "" when the table is Nothing, is empty or has no match. The
        ' comparison is late-bound, so the column's stored type decides whether it compares as
        ' text or as a number.
        Dim nombre As String = ""
        If DT IsNot Nothing Then
            If DT.Rows.Count > 0 Then
                For i As Short = 0 To DT.Rows.Count - 1 Step 1
                    If DT.Rows(i)("clave_materia") = claveMateria Then
                        Return DT.Rows(i)("nombre")
                    End If
                Next
            End If
        End If
        Return nombre
    End Function


    ''' <summary>
    ''' Uses the same scan as Busca_Nombre_Materia but returns only whether the subject is in the
    ''' given table. The overload below checks a fixed list instead.
    ''' </summary>
    Public Function ValidaMateriasExcepciones_DERECHO_2019(ByVal DT As DataTable, ByVal claveMateria As String) As Boolean
        If DT IsNot Nothing Then
            If DT.Rows.Count > 0 Then
                For i As Short = 0 To DT.Rows.Count - 1 Step 1
                    If DT.Rows(i)("clave_materia") = claveMateria Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Valida 430,437,424,425,426,427,433,444,446,448, 459 , 460
    ''' </summary>
    ''' <param name="claveMateria"></param>
    ''' <returns></returns>
    Public Function ValidaMateriasExcepciones_DERECHO_2019(ByVal claveMateria As String) As Boolean
        ' Uses exact string comparison against twelve fixed codes, so padded or zero-prefixed keys
        ' such as " 430" or "0430" are not recognised.
        If claveMateria <> "430" AndAlso
            claveMateria <> "437" AndAlso
            claveMateria <> "424" AndAlso
            claveMateria <> "425" AndAlso
            claveMateria <> "426" AndAlso
            claveMateria <> "427" AndAlso
            claveMateria <> "444" AndAlso
            claveMateria <> "446" AndAlso
            claveMateria <> "448" AndAlso
            claveMateria <> "433" AndAlso
            claveMateria <> "459" AndAlso
            claveMateria <> "460" Then
            Return False
        End If

        Return True
    End Function


#End Region

#Region "Estructura de la correcion"

    Public Enum LISTACORRECCIONES
        PP = 0
        PO = 1
        OP = 2
    End Enum

    ''' <summary>
    ''' Holds one correction's clave_unica, grade and reg_adm, all as strings.
    ''' </summary>
    Public Structure CORRECIONES
        Dim clave_unica As String
        Dim calificacion As String
        Dim reg_adm As String

        Public Sub New(ByVal clave_unica As String, ByVal calificacion As String, ByVal reg_adm As String)
            Me.clave_unica = clave_unica
            Me.calificacion = calificacion
            Me.reg_adm = reg_adm
        End Sub

    End Structure

#End Region

#Region "Enumeraciones"

    ''' <summary>
    ''' ORD = 6 and EXT = 5 are the same cut-offs that Regresa_TipoSDxCalificacion_DERECHO_2019
    ''' writes as literals (6 or above gives EO, 5 up to below 6 gives EE).
    ''' </summary>
    Public Enum CAL
        ORD = 6
        EXT = 5
    End Enum

    Public Enum CASOS_PONDERACION
        NADA = 0
        USAR_PONDERACION = 1
        CAPTURA_PP = 2
        CAPTURA_PO = 3
        CAPTURA_O = 4
        COMPLETO_COMPLETAR = 5
    End Enum

    ''' <summary>
    ''' USAR_PONDERACION shares the value 1 with PARC_POND, so the two cannot be told apart at run
    ''' time, and ToString on 1 may give either name.
    ''' </summary>
    Public Enum CASO_ACTUAL
        UNKNOW = 0
        PARC_POND = 1
        PARC_POND_UNKNOW = 2
        ORD_POND = 3
        SIN_PONDERACION = 4
        ORD_POND_UNKNOW = 5
        EXAM_PUBLICADO = 6
        ORD_POND_MAL = 7
        USAR_PONDERACION = 1
    End Enum

    ''' <summary>
    ''' FP/P pairs run from 3 to 14, and ORD..REG reuse 9–12, which are also FP4, P4, FP5 and P5.
    ''' The same number therefore names two different columns, and which meaning applies depends on
    ''' the grid the caller indexes.
    ''' </summary>
    Public Enum COLUMNAS
        FP1 = 3
        P1 = 4
        FP2 = 5
        P2 = 6
        FP3 = 7
        P3 = 8
        FP4 = 9
        P4 = 10
        FP5 = 11
        P5 = 12
        FP6 = 13
        P6 = 14
        ORD = 9
        EXTR = 10
        TIT = 11
        REG = 12
    End Enum

    Public Enum ESTADO_PROGRAMA
        NORMAL = 1
        CORRECION = 2
    End Enum

    ''' <summary>
    ''' PAR, PP and PO (8, 9, 10) carry the same numbers as TEXAMENPARCIAL's PARCIAL, PROM_PARCIAL
    ''' and PARCIAL_ORDINARIO.
    ''' </summary>
    Public Enum EXAMEN_PUBLICADO
        NADA = 0
        ORD = 1
        PP = 9
        PO = 10
        PAR = 8
    End Enum

    Public Enum HAY_PARCIALES
        NO_HAY = 0
        INCOMPLETOS = 1
        COMPLETOS = 2
    End Enum

    Public Enum INSERCION
        BIEN = 1
        MAL = 2
        EXTRAMAL = 3
    End Enum

    Public Enum INSERTO_PONDERACION
        NO_SE = 0
        [ERROR] = 1
        INSERTO_IGUAL = 2
        INSERTO_PONDERADO = 3
    End Enum

    Public Enum REG_CALIFxCVEMAT
        PARCIALES = 0
        GPO_PROFMAT = 1
        GPO_PARCIALES = 2
        MAT_REPETIDAS = 3
        TIENE_PONDERACION = 4
    End Enum

    Public Enum REG_CVE_MAT_BUS_KARDEX
        MOD_4 = 0
        MOD_5 = 1
        MOD_6 = 2
        PLAN = 3
        REV_TEMP = 4
        TODAS_MOD = 5
    End Enum

    Public Enum RET_VAL
        INCORRECTO = 0
        CORRECTO = 1
        CONDICION = 2
        CORRECTO_LETRA = 3
    End Enum

    Public Enum SALIDA
        no_salir = 0
        salir_boton = 1
        salir_cerrar = 2
        saltar = 3
    End Enum

    ''' <summary>
    ''' The values skip 8 to 10, so a TABLAS number must not be treated as a dense index.
    ''' </summary>
    Public Enum TABLAS
        INSCRIP = 0
        PARCIAL_PUB = 1
        CALIF_NO_PUB = 2
        KARDEX = 3
        AREA = 4
        NO_CLASES = 5
        INSCRIP_REV = 6
        FALTAS = 7
        CAMB_SINOO = 11
        GPOSXRPE = 12
        INSCRIPXMATT = 13
        MATERIAS_UN_EXAMEN = 14
        PAGOCOMPLETO = 15
        ALUMNOSPAGO = 16
    End Enum

    Public Enum TABLA_FECHAS
        ORD = 0
        EXTRA = 1
        TITULO = 2
        PP = 3
        EO = 4
        EE = 5
        PARC = 6
    End Enum

    Public Enum TEXAMENPARCIAL
        PARCIAL = 8
        PROM_PARCIAL = 9
        PARCIAL_ORDINARIO = 10
        PARCIAL_EXTRAORDINARIO = 11
    End Enum

    ''' <summary>
    ''' Many names share a value: 1 is PARCIAL1, ORDINARIO and ORDINARIO_PONDERADO; 10 is
    ''' EXAMEN_ORDINARIO and FALTAS_P1; 11 is EXAMEN_EXTRAORDINARIO and FALTAS_P2. Since the log
    ''' stores only the number, a logged entry cannot tell them apart.
    ''' </summary>
    Public Enum TIPOSEXAMEN_MEDICINA
        NADA = 0
        PARCIAL1 = 1
        ORDINARIO = 1
        PARCIAL2 = 2
        EXTRAORDINARIO = 2
        PARCIAL3 = 3
        PARCIAL4 = 4
        PARCIAL5 = 5
        PARCIAL6 = 6
        ORDINARIO_PONDERADO = 1
        EXTRA_PONDERADO = 2
        TITULO = 3
        REGULAR = 4
        PASANTIA = 5
        PROMEDIO_PARCIAL = 9
        EXAMEN_ORDINARIO = 10
        EXAMEN_EXTRAORDINARIO = 11
        FALTAS_P1 = 10
        FALTAS_P2 = 11
        FALTAS_P3 = 12
        FALTAS_P4 = 13
        FALTAS_P5 = 14
        FALTAS_P6 = 15
        PROMEDIO_PARCIAL_RA = 100
        PARCIAL_ORDINARIO_RA = 101
        ORDINARIO_RA = 102
    End Enum

    ''' <summary>
    ''' NO_INSERTO and NO_HUBO_CAMBIO are both 4, so a caller checking one also matches the other.
    ''' </summary>
    Public Enum TIPOS_INSERCION_CAL
        NO_SE = -1
        [ERROR] = 0
        NO_INSERTO = 4
        SOLO_INSERTO = 1
        INSERTO_Y_EXISTE = 2
        APROBADA = 3
        NO_HUBO_CAMBIO = 4
    End Enum

    Public Enum TIPO_COMPARACION
        MENOR = 0
        MENOR_IGUAL = 1
        MAYOR = 2
        MAYOR_IGUAL = 3
    End Enum

    Public Enum TIPO_EXAM
        ORDINARIO = 1
        EXT = 2
        TIT = 3
        REG = 4
        DER = 5
    End Enum

    ''' <summary>
    ''' This is the outcome set returned by both Derecho mapping functions; one of them returns it
    ''' as Short.
    ''' </summary>
    Public Enum TIPO_SD
        NA = 0
        EO = 1
        EE = 2
        ET = 3
        RM = 4
    End Enum

    Public Enum TIPO_VALIDACION
        ALPHA_NUMERO = 1
        ENTEROS = 2
        LETRAS = 3
    End Enum

#End Region

#Region "FUNCIONES DE BITACORA"

    ''' <summary>
    ''' Sets maquina to the local host name and ip to the last address DNS returns for that name;
    ''' whether that address is IPv4 or IPv6 depends on resolver order. If any step fails, including
    ''' an empty address list, the ByRef arguments keep whatever was assigned before the error.
    ''' </summary>
    Private Sub RegresaNomnbreDireccion(ByRef maquina As String, ByRef ip As String)
        Try
            maquina = System.Net.Dns.GetHostName
            Dim iphe As System.Net.IPHostEntry
            iphe = System.Net.Dns.GetHostEntry(maquina)
            ip = Convert.ToString(iphe.AddressList(iphe.AddressList.Length - 1))
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Runs the stored procedure InsertaLogCapturaCalificaciones on a new connection built from
    ''' cadena, with one parameter per argument. It returns True only when the first column of the
    ''' first result row equals 1. Any other result, and any failure (connection, procedure error,
    ''' no rows, bad conversion), returns False.
    ''' </summary>
    Public Function InsertaLogCapturaCalificaciones_BD(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal rpeProfesor As String, ByVal plan As Short, ByVal carrera As String, ByVal ciclo As String, ByVal periodo As String, ByVal tipoExamen As TIPOSEXAMEN_MEDICINA, ByVal ordinario As Boolean, ByVal capturo As String, Log As String, ByVal aplicacion As Short, capturaFinal As Boolean, otros As String, ByVal ip As String, ByVal maquina As String, ByVal cadena As String) As Boolean

        Dim DT As DataTable = Nothing
        Dim CONEXION As SqlClient.SqlConnection = New SqlClient.SqlConnection(cadena)
        Dim dataADA As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("InsertaLogCapturaCalificaciones", CONEXION)
        ' CommandTimeout is in seconds, so 20000 allows about five and a half hours.
        dataADA.SelectCommand.CommandTimeout = 20000
        ' The Int parameter receives a String; ADO.NET converts it when the command runs, so a
        ' non-numeric clave_materia, or rpeProfesor below, makes Fill throw, and the method
        ' returns False.
        dataADA.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        dataADA.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        dataADA.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        dataADA.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo
        dataADA.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
        dataADA.SelectCommand.Parameters("@rpe_profesor").Value = rpeProfesor
        dataADA.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        dataADA.SelectCommand.Parameters("@plan").Value = plan
        dataADA.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        dataADA.SelectCommand.Parameters("@carrera").Value = carrera
        dataADA.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        dataADA.SelectCommand.Parameters("@ciclo").Value = ciclo
        dataADA.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        dataADA.SelectCommand.Parameters("@periodo").Value = periodo
        dataADA.SelectCommand.Parameters.Add("@examen", SqlDbType.Int, 2)
        ' Only the enum's number reaches the database, so the duplicate TIPOSEXAMEN_MEDICINA names
        ' are stored the same way.
        dataADA.SelectCommand.Parameters("@examen").Value = tipoExamen
        dataADA.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Bit)
        ' IIf gives 1 or 0 for the Bit parameter, while @captura_final below receives the Boolean
        ' directly; both produce a bit value.
        dataADA.SelectCommand.Parameters("@ordinario").Value = IIf(ordinario, 1, 0)
        dataADA.SelectCommand.Parameters.Add("@capturo", SqlDbType.VarChar, 256)
        dataADA.SelectCommand.Parameters("@capturo").Value = capturo
        dataADA.SelectCommand.Parameters.Add("@log", SqlDbType.VarChar, 300)
        dataADA.SelectCommand.Parameters("@log").Value = Log
        dataADA.SelectCommand.Parameters.Add("@aplicacion", SqlDbType.Int, 1)
        dataADA.SelectCommand.Parameters("@aplicacion").Value = aplicacion
        dataADA.SelectCommand.Parameters.Add("@captura_final", SqlDbType.Bit)
        dataADA.SelectCommand.Parameters("@captura_final").Value = capturaFinal
        dataADA.SelectCommand.Parameters.Add("@ip", SqlDbType.VarChar, 40)
        dataADA.SelectCommand.Parameters("@ip").Value = ip

        dataADA.SelectCommand.Parameters.Add("@maquina", SqlDbType.VarChar, 120)
        dataADA.SelectCommand.Parameters("@maquina").Value = maquina

        dataADA.SelectCommand.Parameters.Add("@otros", SqlDbType.VarChar, 180)
        dataADA.SelectCommand.Parameters("@otros").Value = otros

        dataADA.SelectCommand.CommandType = CommandType.StoredProcedure

        Try
            ' Opening the connection before Fill means Fill leaves it open, which is why the code
            ' closes it on both the success path and the fallback path.
            CONEXION.Open()
            DT = New DataTable
            dataADA.Fill(DT)

            ' Rows(0) throws when the procedure returns no rows; the Catch then leads to the False
            ' path. The comparison with 1 is late-bound on the returned cell.
            If DT.Rows(0).Item(0) = 1 Then
                CONEXION.Close()
                dataADA.Dispose()
                dataADA = Nothing
                Return True
            End If


        Catch ex As Exception

        End Try

        ' This covers both a result other than 1 and an exception, closing the connection only if
        ' it is still open.
        If CONEXION.State = ConnectionState.Open Then
            CONEXION.Close()
        End If

        dataADA.Dispose()
        dataADA = Nothing

        Return False

    End Function

#End Region

End Class
