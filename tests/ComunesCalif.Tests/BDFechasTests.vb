Imports System.Data.SqlClient

<Collection("BD")>
Public Class BDFechasTests
    Inherits BDPrueba

    Public Sub New(s As ServidorSql)
        MyBase.New(s)
    End Sub

    Private Function Parciales(fecha As String, Optional conexion As SqlConnection = Nothing, Optional materia As String = MAT) As String
        ' The same date is passed as both the application date and the delivery date. A fresh
        ' connection is made unless one is supplied.
        Return comunes.Valida_Fechas_vs_Otros_Examenes_Parciales(materia, GPO, RPE, CICLO, PER, fecha, fecha, If(conexion, New SqlConnection(cad)), ECO, 2, 3, True)
    End Function

    Private Function Ordinario(fecha As String, facultad As String, tipo As Short, Optional conexion As SqlConnection = Nothing, Optional materia As String = MAT) As String
        Return comunes.Valida_Fechas_vs_Otros_Examenes_Ordinario(materia, GPO, RPE, CICLO, PER, fecha, fecha, If(conexion, New SqlConnection(cad)), facultad, tipo, True)
    End Function

    ' Partial 1 on 30/09/2024 and the extraordinary (type 2) on 10/12/2024.
    Private Sub SembrarFechas()
        ' The seeded dates are ISO text; the messages show them as dd/MM/yyyy.
        Sembrar(Captura(1, MAT, 1, 8, "8", "2024-09-30"), Captura(1, MAT, 0, 2, "8", "2024-12-10"))
    End Sub

    ' J10: a partial may not fall on or before an earlier partial.
    <Fact>
    Public Sub J10_FechaDeParcialContraOtrosExamenes()
        SembrarFechas()
        ' 15/09/2024 falls before partial 1 on 30/09/2024 and is refused. 15/10/2024 falls after
        ' it, and the empty string means it is accepted.
        Assert.Equal("La fecha de aplicación no puede ser MENOR o IGUAL que la del examen parcial no. 1 - 30/09/2024", Parciales("15/09/2024"))
        Assert.Equal("", Parciales("15/10/2024"))
    End Sub

    ' J10, fixed fault: MENOR_IGUAL (ordinary vs extraordinary) rejects a later date, not the same day.
    <Fact>
    Public Sub J10_OrdinarioPosteriorAlExtraordinario()
        SembrarFechas()
        ' The ordinary (type 1) on 15/12 falls after the extraordinary on 10/12 and is refused;
        ' the same day is accepted. With MED and type 9, the same seeded row is named
        ' EXTRAORDINARIO PONDERADO.
        Assert.Equal("La fecha de aplicación no puede ser MAYOR que la del examen : EXTRAORDINARIO - 10/12/2024", Ordinario("15/12/2024", ECO, 1))
        Assert.Equal("", Ordinario("10/12/2024", ECO, 1))
        Assert.Equal("La fecha de aplicación no puede ser MAYOR que la del examen : EXTRAORDINARIO PONDERADO - 10/12/2024", Ordinario("15/12/2024", MED, 9))
    End Sub

    Private Function Abierta() As SqlConnection
        Dim c As New SqlConnection(cad)
        c.Open()
        Return c
    End Function

    ' A failed date query (open connection, non-numeric subject) checks nothing.
    <Fact>
    Public Sub Fechas_ConsultaFallidaNoValida()
        SembrarFechas()
        ' A non-numeric subject and an already-open connection both return the empty string, the
        ' same value an accepted date gets.
        Assert.Equal("", Parciales("15/09/2024", materia:="abc"))
        Assert.Equal("", Ordinario("15/12/2024", ECO, 1, Abierta()))
    End Sub

    ' J11
    <Fact>
    Public Sub J11_CiclosEscolares()
        ' Two periods of one cycle, each with its semester end date.
        Sembrar("INSERT INTO CiclosEscolares VALUES ('2024-2025', 'S1', '2025-01-20 00:00:00')",
                "INSERT INTO CiclosEscolares VALUES ('2024-2025', 'S2', '2025-06-30 00:00:00')")
        Dim mensaje = ""
        Dim dt = comunes.Regresa_CiclosEscolares_BD(mensaje, cad)
        Assert.Equal("S1,S2", Valores(dt, "periodo"))
        ' The rows come back in the order S1, S2. The second row's `fin_semestre` is read as a
        ' Date.
        Assert.Equal(New Date(2025, 6, 30), dt.Rows(1)("fin_semestre"))
        Assert.Equal("", mensaje)
    End Sub

    <Fact>
    Public Sub CiclosEscolares_VaciosOSinServidor()
        Sembrar()
        Dim mensaje = ""
        ' No rows gives Nothing with the no-dates message. The unreachable server gives Nothing
        ' with the error message.
        Assert.Null(comunes.Regresa_CiclosEscolares_BD(mensaje, cad))
        Assert.Equal("No fueron encontradas fechas.", mensaje)
        Assert.Null(comunes.Regresa_CiclosEscolares_BD(mensaje, SIN_SERVIDOR))
        Assert.Equal("Ocurrió un error al consultar las fechas.", mensaje)
    End Sub
End Class
