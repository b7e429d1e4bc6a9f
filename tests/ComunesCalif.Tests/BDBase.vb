''' <summary>Base of the database tests: the stand-in's connection string and the seeding SQL.</summary>
Public MustInherit Class BDPrueba
    Inherits ConCultura

    ''' <summary>
    ''' Fixed keys shared by the seeding helpers and the library calls. The helpers below also write
    ''' group 1 and teacher 5001 as literals, so changing GPO or RPE alone would no longer match the
    ''' seeded rows.
    ''' </summary>
    Protected Const CICLO = "2024-2025", PER = "S1", MAT = "1001", GPO = "001", RPE = "5001"
    ''' <summary>
    ''' Points at port 1 of the local host with a two-second timeout, so a connection attempt fails
    ''' quickly and the error paths can be reached.
    ''' </summary>
    Protected Const SIN_SERVIDOR = "Data Source=127.0.0.1,1;Connect Timeout=2;User ID=a;Password=b"
    Protected ReadOnly servidor As ServidorSql
    Protected ReadOnly cad As String

    ''' <summary>
    ''' The server comes in through the constructor. `cad` keeps its connection string for the
    ''' library calls.
    ''' </summary>
    Protected Sub New(s As ServidorSql)
        servidor = s
        cad = s.Cadena
    End Sub

    ''' <summary>
    ''' Joins all statements into one batch, separated by a semicolon and a line feed, and sends it
    ''' in a single call. With no arguments the batch is empty.
    ''' </summary>
    Protected Sub Sembrar(ParamArray sql() As String)
        servidor.Sembrar(String.Join(";" & vbLf, sql))
    End Sub

    ' Student cu enrolled in group 1 of the subject (career 020, plan 2005, generation 2020).
    Protected Shared Function Inscrito(cu As Integer, Optional materia As String = MAT, Optional periodo As String = PER) As String
        ' No column list is given, so the values must follow the table's own column order.
        ' `materia` and `cu` go in unquoted and so must be numeric text.
        Return $"INSERT INTO Inscripciones VALUES ({cu}, {materia}, 1, '{CICLO}', '{periodo}', '020', 2005, 2020)"
    End Function

    ' A grade captured in group 1 (partial np of type 8, or another exam type with np 0).
    Protected Shared Function Captura(cu As Integer, materia As String, np As Integer, tipo As Integer, calif As String, Optional fecha As String = Nothing) As String
        ' Both date columns get the same value. Without a date both are NULL; "2024-09-30" becomes
        ' '2024-09-30 00:00:00'.
        Dim f = If(fecha Is Nothing, "NULL", $"'{fecha} 00:00:00'")
        Return "INSERT INTO AlumnosParciales (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, numero_parcial, clave_tipo_examen, calificacion, fecha_aplicacion_examen, fecha_entrega_calificaciones) " &
               $"VALUES ({cu}, {materia}, 1, '{CICLO}', '{PER}', {np}, {tipo}, '{calif}', {f}, {f})"
    End Function

    ' A kardex row of student cu in career 020, plan 2005, generation 2020, group 1, teacher 5001.
    Protected Shared Function Kardex(cu As Integer, materia As String, ciclo As String, periodo As String, tipo As Integer, calif As String, estado As String) As String
        Return "INSERT INTO Kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, clave_tipo_examen, calificacion, estado_materia, rpe_profesor, id_modalidad_sd) " &
               $"VALUES ({cu}, '020', 2005, 2020, {materia}, 1, '{ciclo}', '{periodo}', {tipo}, '{calif}', '{estado}', 5001, 0)"
    End Function

    Protected Shared Function Lista(ParamArray valores() As Object) As ArrayList
        Return New ArrayList(valores)
    End Function

    Protected Shared Function Texto(valores As IEnumerable) As String
        ' Any sequence becomes comma-joined text, e.g. {"2001","2002"} gives "2001,2002", so one
        ' assertion compares a whole list.
        Return String.Join(",", valores.Cast(Of Object))
    End Function

    Protected Shared Function Valores(dt As DataTable, nombre As String) As String
        ' A Nothing table gives Nothing, so an assertion on a missing result reports a mismatch
        ' instead of throwing.
        If dt Is Nothing Then Return Nothing
        Return Texto(dt.Rows.Cast(Of DataRow).Select(Function(r) r(nombre)))
    End Function
End Class
