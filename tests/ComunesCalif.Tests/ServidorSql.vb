Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer, built with the solution) once for the tests
''' of the "BD" collection, on a free port of this machine.
''' </summary>
Public Class ServidorSql
    Implements IDisposable

    ''' <summary>
    ''' Server process, started in the constructor and killed in Dispose if it is still running.
    ''' </summary>
    Private ReadOnly proceso As Process
    ''' <summary>
    ''' Connection string to the started server, built once the port is known.
    ''' </summary>
    Public ReadOnly Cadena As String

    Public Sub New()
        ' Port 0 lets the system pick a free port. The listener is stopped right away so the child
        ' process can bind that port.
        Dim escucha As New TcpListener(IPAddress.Loopback, 0)
        escucha.Start()
        Dim puerto As Integer = CType(escucha.LocalEndpoint, IPEndPoint).Port
        escucha.Stop()
        ' tests/ComunesCalif.Tests/bin/CONFIGURACION/net48 (CodeBase: the runner may run a shadow copy)
        Dim salida As New DirectoryInfo(Path.GetDirectoryName(New Uri(GetType(ServidorSql).Assembly.CodeBase).LocalPath))
        ' Five levels above the output folder is the solution root, and the configuration folder
        ' name is reused to find the server build.
        Dim raiz As String = salida.Parent.Parent.Parent.Parent.Parent.FullName
        Dim dll As String = Path.Combine(raiz, "stubs", "SqlServer", "bin", salida.Parent.Name, "net10.0", "SqlServer.dll")
        ' Standard output is redirected so the constructor can wait for the readiness line.
        proceso = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & puerto) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reads lines until one contains listening. End of output means the process exited, which
        ' throws an error naming the dll.
        Do
            Dim linea As String = proceso.StandardOutput.ReadLine()
            If linea Is Nothing Then Throw New InvalidOperationException("The SQL Server stand-in did not start: " & dll)
            If linea.Contains("listening") Then Exit Do
        Loop
        Cadena = "Data Source=127.0.0.1," & puerto & ";Initial Catalog=Calificaciones;User ID=captura;Password=captura"
    End Sub

    ''' <summary>Empties every table, then runs the test's seeding SQL.</summary>
    Public Sub Sembrar(sql As String)
        Using conn As New SqlConnection(Cadena)
            conn.Open()
            Dim tablas As New DataTable
            ' The table names are read first, so every table is emptied in the same batch, ahead
            ' of the seed SQL.
            Using da As New SqlDataAdapter("SELECT name FROM sqlite_master WHERE type = 'table'", conn)
                da.Fill(tablas)
            End Using
            Dim texto As String = ""
            For Each fila As DataRow In tablas.Rows
                texto &= "DELETE FROM " & fila(0) & "; "
            Next
            Using cmd As New SqlCommand(texto & sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proceso.HasExited Then proceso.Kill()
    End Sub
End Class

''' <summary>
''' Tests in the BD collection share one ServidorSql instance, which xUnit disposes after they all
''' finish.
''' </summary>
<CollectionDefinition("BD")>
Public Class ColeccionBD
    Implements ICollectionFixture(Of ServidorSql)
End Class
