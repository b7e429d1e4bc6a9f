''' <summary>
''' Tests the capture date checks against one-row cycle tables and the ordering of two dates. Dates
''' are written with ToShortDateString under the es-MX culture set by the base class, so they are
''' day first. Valida builds a cycle key "y-(y+1)", puts the period and its fin_semestre into a
''' table, and passes "x" as the field label used in the messages.
''' </summary>
Public Class FechasTests
    Inherits ConCultura

    ' The term row of the cycle starting in year inicio, ending on fin.
    Private Function Valida(fecha As Date, periodo As String, inicio As Integer, fin As Date) As String
        Dim ciclo = inicio & "-" & (inicio + 1)
        ' The cycle key passed in matches the table row, so the lookup finds the term.
        Return comunes.Valida_Fecha(fecha.ToShortDateString, Tabla("clave_ciclo_escolar,periodo,fin_semestre", {ciclo, periodo, fin}), ciclo, periodo, "x")
    End Function

    ' J9: a past date inside the term is accepted, and delivery may not precede application.
    <Fact>
    Public Sub J9_ValidaFechasDeCaptura()
        Dim ayer = Date.Today.AddDays(-1)
        ' Yesterday falls inside an S2 term of the cycle that began last year and ends today.
        Assert.Equal("", Valida(ayer, "S2", ayer.Year - 1, Date.Today))
        Assert.Equal("", comunes.Compara_Fecha(ayer.ToShortDateString, "aplicación", Date.Today.ToShortDateString, "entrega"))
    End Sub

    <Fact>
    Public Sub Valida_Fecha_Rechazos()
        ' Using last year's cycle keeps the generated S1 and S2 terms around the current date.
        Dim hoy = Date.Today, ayer = hoy.AddDays(-1), y = hoy.Year - 1
        Assert.Equal("Es necesario seleccionar la fecha de x", comunes.Valida_Fecha("", Nothing, "", "S2", "x"))
        Assert.EndsWith("posterior a la fecha actual.", Valida(hoy.AddDays(1), "S2", y, hoy))
        Assert.Equal("No fué posible cargar las fechas del ciclo escolar.", comunes.Valida_Fecha(ayer.ToShortDateString, Nothing, "", "S2", "x"))
        ' 31 December is before the S2 term of that cycle, while 31 July is before S1 and 2 August
        ' is past an S1 end of 1 August.
        Assert.Contains("no puede ser menor que", Valida(New Date(ayer.Year - 1, 12, 31), "S2", ayer.Year - 1, hoy))
        Assert.Contains("mayor que el fin de semestre", Valida(ayer, "S2", ayer.Year - 1, ayer.AddDays(-1)))
        Assert.Contains("no puede ser menor que", Valida(New Date(y, 7, 31), "S1", y, hoy))
        Assert.Contains("mayor que el fin de semestre", Valida(New Date(y, 8, 2), "S1", y, New Date(y, 8, 1)))
        ' An unknown period "XX" and an impossible date such as 31 February both give the
        ' invalid-date message.
        Assert.Equal("La fecha de x no es válida.", Valida(ayer, "XX", y, hoy))
        Assert.Equal("La fecha de x no es válida.", comunes.Valida_Fecha("31/02/2020", Nothing, "", "S2", "x"))
        ' The cycle named here is not in the table, yet the expected result is "".
        Assert.Equal("", comunes.Valida_Fecha("01/01/2000", Tabla("clave_ciclo_escolar,periodo,fin_semestre", {"2020-2021", "S2", hoy}), "1999-2000", "S2", "x"))
    End Sub

    <Fact>
    Public Sub Compara_Fecha_DiaPrimero()
        ' Day first, "02/01/2026" is 2 January, earlier than 1 February, so it passes. Equal dates
        ' also pass. Only a first date after the second produces the message.
        Assert.Equal("", comunes.Compara_Fecha("02/01/2026", "a", "01/02/2026", "b"))
        Assert.Equal("", comunes.Compara_Fecha("01/02/2026", "a", "01/02/2026", "b"))
        Assert.Equal("No es posible seleccionar la fecha a posterior a la fecha b", comunes.Compara_Fecha("01/02/2026", "a", "02/01/2026", "b"))
        ' Unparseable text gives the general error message.
        Assert.Equal("error al validar las fechas", comunes.Compara_Fecha("x", "a", "02/01/2026", "b"))
    End Sub
End Class
