' Stand-in for the university's Calcular_No_Oportunidad assembly, which can't be had here: it
' computes a student's opportunity number for a subject from the Kardex table of the SQL Server
' stand-in (stubs/SqlServer), so that Comunes.Regresa_Datos_Necesarios_Kardex can run.
Imports System.Data.SqlClient

Public Class CCalcularNoOportunidad
    Private ReadOnly clave_unica As String
    Private ReadOnly clave_materia As String
    Private ReadOnly ciclo As String
    Private ReadOnly periodo As String
    Private ReadOnly cadena_conexion As String
    Private ReadOnly clave_tipo_examen As Int16
    Private ReadOnly carrera As String
    Private ReadOnly plan As Int16

    Public Sub New(ByVal clave_unica As String, ByVal clave_materia As String, ByVal ciclo As String, ByVal periodo As String, ByVal cadena_conexion As String, ByVal clave_tipo_examen As Int16, ByVal carrera As String, ByVal plan As Int16, ByVal parcialesxmateria As Int16)
        Me.clave_unica = clave_unica
        Me.clave_materia = clave_materia
        Me.ciclo = ciclo
        Me.periodo = periodo
        Me.cadena_conexion = cadena_conexion
        Me.clave_tipo_examen = clave_tipo_examen
        Me.carrera = carrera
        Me.plan = plan
    End Sub

    ''' <summary>
    ''' esta_kardex is 1 when the kardex already holds a row of this cycle, period and exam type;
    ''' oportunidad is one more than the student's rows for the subject that come before them.
    ''' On a database failure mensaje says so and both stay 0.
    ''' </summary>
    Public Sub Calcula_Oportunidad_Nueva(ByRef mensaje As String, ByRef oportunidad As Int16, ByRef esta_kardex As Int16, ByVal no_usado As String, ByVal generacion As Int16)
        oportunidad = 0 : esta_kardex = 0
        Dim tabla As New DataTable
        Try
            Using conn As New SqlConnection(cadena_conexion)
                Dim da As New SqlDataAdapter("SELECT clave_ciclo_escolar, periodo, clave_tipo_examen FROM Kardex " &
                                             "WHERE clave_unica = @clave_unica AND clave_materia = @clave_materia AND cve_carrera = @carrera " &
                                             "AND cve_plan_estudios = @plan AND generacion = @generacion", conn)
                da.SelectCommand.Parameters.AddWithValue("@clave_unica", clave_unica)
                da.SelectCommand.Parameters.AddWithValue("@clave_materia", clave_materia)
                da.SelectCommand.Parameters.AddWithValue("@carrera", carrera)
                da.SelectCommand.Parameters.AddWithValue("@plan", plan)
                da.SelectCommand.Parameters.AddWithValue("@generacion", generacion)
                da.Fill(tabla)
            End Using
        Catch ex As Exception
            mensaje = "Ocurrió un error al calcular el número de oportunidad: " & ex.Message
            Return
        End Try
        Dim anteriores As Int16 = 0
        Dim actual As String = ciclo.Trim & "|" & periodo.Trim
        For Each fila As DataRow In tabla.Rows
            Dim fila_ciclo As String = fila("clave_ciclo_escolar").ToString.Trim & "|" & fila("periodo").ToString.Trim
            Dim comparacion As Integer = String.CompareOrdinal(fila_ciclo, actual)
            If comparacion = 0 AndAlso CInt(fila("clave_tipo_examen")) = clave_tipo_examen Then
                esta_kardex = 1
            ElseIf comparacion < 0 OrElse (comparacion = 0 AndAlso CInt(fila("clave_tipo_examen")) < clave_tipo_examen) Then
                anteriores += 1
            End If
        Next
        oportunidad = anteriores + 1
    End Sub
End Class
