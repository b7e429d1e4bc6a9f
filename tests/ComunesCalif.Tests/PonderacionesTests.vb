Imports CP = ComunesCalif.Comunes.CASOS_PONDERACION

''' <summary>
''' Tests the weighting routines reached through comunes. Each test builds its weighting rows with
''' Pond and its grade rows in the COLS layout.
''' </summary>
Public Class PonderacionesTests
    Inherits ConCultura

    ' A nonzero first cell means the subject has weightings.
    Private Shared Function Pond(ParamArray filas() As IList) As DataSet
        ' Each row fills the four columns in order, so {1, 2, 50, 0} reads as partial 2 with
        ' weight 50 and fraction flag 0.
        Return Conjunto(Tabla("id_casosponderacion,numero_parcial,ponderacion,es_fraccion", filas))
    End Function

    ''' <summary>
    ''' Column layout shared by the grade tables below: student key, exam type key, partial number
    ''' and the grade as text.
    ''' </summary>
    Private Const COLS = "clave_unica,clave_tipo_Examen,numero_parcial,calificacion"

    ''' <summary>
    ''' Shorthand for an expected list entry: partial number, weight text, published flag and
    ''' fraction flag, in the constructor's order.
    ''' </summary>
    Private Shared Function PX(n As Short, ponderacion As String, publicado As Boolean, fraccion As Boolean) As Comunes.PARCIALXPONDERACION
        Return New Comunes.PARCIALXPONDERACION(n, ponderacion, publicado, fraccion)
    End Function

    ''' <summary>
    ''' Shorthand for a captured partial: its number and its grade text.
    ''' </summary>
    Private Shared Function EP(n As Short, valor As String) As Comunes.ESTRUCT_PONDERACION
        Return New Comunes.ESTRUCT_PONDERACION(n, valor)
    End Function

    ' J26: the weighted partials are listed and the captured partials checked against them.
    <Fact>
    Public Sub J26_ListaYCompruebaParcialesPonderados()
        Dim ds = Pond({1, 1, 50, 0}, {1, 2, 50, 0})
        Assert.Equal(2, comunes.Regresa_lParcialesxPonderacion(ds.Tables(0), 2, "", New ArrayList, Nothing).Count)
        Dim encontrados As New ArrayList, contador As Short
        ' contador is passed by reference and carries the count of distinct partials across both
        ' calls.
        encontrados = comunes.Inserta_Lista_Parciales_Encontrados(EP(1, "8"), encontrados, contador)
        encontrados = comunes.Inserta_Lista_Parciales_Encontrados(EP(2, "7"), encontrados, contador)
        ' Both weighted partials now have a grade, so the check passes for 2 partials.
        Assert.True(comunes.Validar_Examenes_Capturados_vs_Ponderacion_Capturada(encontrados, ds, 2))
        ' A split of 2 comes back as the plain number 50, while 3 comes back as the fraction 1/3.
        Assert.Equal("50", comunes.Convertir_Decimal_Fraccion(2))
        Assert.Equal("1/3", comunes.Convertir_Decimal_Fraccion(3))
    End Sub

    <Fact>
    Public Sub Regresa_lParcialesxPonderacion()
        ' Partial 2 has no row, and partial 3 carries the fraction flag with weight 3.
        Dim pesos = Pond({1, 1, 30, 0}, {1, 3, 3, 1}).Tables(0)
        Dim msg = "x"
        ' With partial 1 in the published table, the gap at partial 2 is filled with weight 0 and
        ' the message is left as it was.
        Dim lista = comunes.Regresa_lParcialesxPonderacion(pesos, 3, msg, New ArrayList, Tabla("numero_parcial", {1}))
        Assert.Equal(New ArrayList From {PX(1, "30", True, False), PX(2, "0", False, False), PX(3, "3", False, True)}, lista)
        Assert.Equal("x", msg)
        ' An empty published table drops the missing partial 2 altogether and clears the message
        ' to empty text.
        lista = comunes.Regresa_lParcialesxPonderacion(pesos, 3, msg, New ArrayList, Tabla("numero_parcial"))
        Assert.Equal(New ArrayList From {PX(1, "30", False, False), PX(3, "3", False, True)}, lista)
        Assert.Equal("", msg)
    End Sub

    <Fact>
    Public Sub Regresa_Parciales_Capturados_Automaticos()
        ' Partial 1 has weight 0 and partial 3 is published, so only partials 2 and 4 come back,
        ' as a comma list.
        Dim lista As New ArrayList From {PX(1, "0", False, True), PX(2, "30", False, True), PX(3, "30", True, True), PX(4, "40", False, True)}
        Dim entro As Boolean
        Assert.Equal("2,4", comunes.Regresa_Parciales_Capturados_Automaticos(entro, lista, 4, 4, True))
        Assert.True(entro)
        ' entro is reset, so the next assertions show that neither of the following calls sets it.
        entro = False
        ' A False last argument, or counts that differ (3 against 4), give empty text.
        Assert.Equal("", comunes.Regresa_Parciales_Capturados_Automaticos(entro, lista, 4, 4, False))
        Assert.Equal("", comunes.Regresa_Parciales_Capturados_Automaticos(entro, lista, 3, 4, True))
        Assert.False(entro)
    End Sub

    <Fact>
    Public Sub RegresaValorPonderacionxParcial()
        Dim automatica As Boolean
        ' Partial 2 is a fraction of weight 3 and partial 3 a fraction of weight 0.
        Dim ds = Pond({1, 1, 30, 0}, {1, 2, 3, 1}, {1, 3, 0, 1})
        Assert.Equal("30", comunes.RegresaValorPonderacionxParcial(ds, 1, automatica))
        Assert.False(automatica)
        ' A fraction weight n is shown as 1 / n with spaces and sets automatica, while a fraction
        ' of 0 is shown as plain 0.
        Assert.Equal("1 / 3", comunes.RegresaValorPonderacionxParcial(ds, 2, automatica))
        Assert.True(automatica)
        Assert.Equal("0", comunes.RegresaValorPonderacionxParcial(ds, 3, automatica))
        ' A partial with no row gives empty text, but a subject whose first cell is 0 gives a
        ' single space.
        Assert.Equal("", comunes.RegresaValorPonderacionxParcial(ds, 4, automatica))
        Assert.Equal(" ", comunes.RegresaValorPonderacionxParcial(Pond({0, 1, 30, 0}), 1, automatica))
    End Sub

    <Fact>
    Public Sub Validar_Examenes_Capturados()
        Dim ds = Pond({1, 1, 30, 0}, {1, 2, 70, 0}, {1, 3, 0, 0})
        Dim valida = Function(e() As Comunes.ESTRUCT_PONDERACION) comunes.Validar_Examenes_Capturados_vs_Ponderacion_Capturada(New ArrayList(e), ds, 3)
        ' The order of the captured list does not matter, and partial 3, with weight 0, needs no
        ' grade.
        Assert.True(valida({EP(2, "7"), EP(1, "8")}))
        ' An empty grade for a weighted partial, or a weighted partial left out, fails the check,
        ' while an empty list passes.
        Assert.False(valida({EP(1, "8"), EP(2, "")}))
        Assert.False(valida({EP(1, "8")}))
        Assert.True(valida({}))
    End Sub

    <Fact>
    Public Sub Inserta_Lista_Parciales_Encontrados()
        Dim contador As Short
        ' A Nothing list gives Nothing back.
        Assert.Null(comunes.Inserta_Lista_Parciales_Encontrados(EP(1, "8"), Nothing, contador))
        Dim lista As New ArrayList
        ' Partial 1 is inserted twice. The duplicate is neither added nor counted, leaving two
        ' entries and a count of 2.
        For Each n As Short In {1, 1, 2}
            lista = comunes.Inserta_Lista_Parciales_Encontrados(EP(n, "8"), lista, contador)
        Next
        Assert.Equal(2, lista.Count)
        Assert.Equal(2S, contador)
    End Sub

    <Fact>
    Public Sub Regresa_Num_NP_SD_Suma_x_Alumno()
        ' The rows for student 2 and for exam type 1 do not appear in the result.
        Dim parciales = Tabla(COLS, {"1", 8, 1, "NP"}, {"1", 8, 2, "sd"}, {"1", 8, 3, "9"}, {"1", 8, 4, " "}, {"2", 8, 1, "8"}, {"1", 1, 1, "7"})
        Dim contador, sds, nps As Short, suma As Double
        ' Only partial 3 has a weight row (30, not a fraction), so its 9 becomes 9 * 30 / 100 =
        ' 2.7. NP and SD are counted apart, sd comes back as SD, and contador ends at 3, one per
        ' partial listed.
        Dim lista = comunes.Regresa_Num_NP_SD_Suma_x_Alumno(parciales, 0, contador, sds, suma, "1", Pond({1, 3, 30, 0}), 3, nps)
        Assert.Equal({3S, 1S, 1S}, {contador, sds, nps})
        Assert.Equal(New ArrayList From {EP(1, "NP"), EP(2, "SD"), EP(3, "2.7")}, lista)
    End Sub

    ''' <summary>
    ''' A plain weight scales the grade by weight / 100 (9 at 30 gives 2.7). A fraction weight n
    ''' divides the grade by n (8 over 4 gives 2). A zero weight or a zero first cell adds nothing
    ''' to suma.
    ''' </summary>
    <Theory>
    <InlineData(1, 30, 0, "9", 2.7)>
    <InlineData(1, 0, 0, "9", 0)>
    <InlineData(1, 4, 1, "8", 2)>
    <InlineData(1, 3, 1, "9", 3)>
    <InlineData(1, 0, 1, "9", 0)>
    <InlineData(0, 30, 0, "9", 0)>
    Public Sub PonderacionxParcial_PorTipo(tiene As Integer, ponderacion As Integer, fraccion As Integer, calificacion As String, esperada As Double)
        Dim parciales = Tabla(COLS, {"1", 8, 1, calificacion})
        Dim contador, sds, nps As Short, suma As Double
        comunes.Regresa_Num_NP_SD_Suma_x_Alumno(parciales, 0, contador, sds, suma, "1", Pond({tiene, 1, ponderacion, fraccion}), 3, nps)
        Assert.Equal(esperada, suma, 6)
    End Sub

    ''' <summary>
    ''' With 5 and 2 as the first arguments, USAR_PONDERACION under HAB, EST or MED returns 2, while
    ''' CAPTURA_PP or faculty DER returns 5.
    ''' </summary>
    <Theory>
    <InlineData(HAB, CP.USAR_PONDERACION, 2)>
    <InlineData(EST, CP.USAR_PONDERACION, 2)>
    <InlineData(MED, CP.USAR_PONDERACION, 2)>
    <InlineData(HAB, CP.CAPTURA_PP, 5)>
    <InlineData(DER, CP.USAR_PONDERACION, 5)>
    Public Sub Regresa_Dato_Comparar(facultad As String, caso As CP, esperado As Short)
        Assert.Equal(esperado, comunes.Regresa_Dato_Comparar(5, 2, caso, facultad))
    End Sub

    <Fact>
    Public Sub Buscar_Dato_Arreglo()
        Dim arreglo As ArrayList = Nothing, menos As ArrayList = Nothing
        ' A Nothing list is created, and the value enters as a Point whose Y counts its
        ' occurrences.
        comunes.Buscar_Dato_Arreglo(arreglo, 3, menos)
        Assert.Equal(New Point(3, 1), arreglo(0))
        ' Repeating the value raises its count instead of adding a second entry.
        comunes.Buscar_Dato_Arreglo(arreglo, 3, menos)
        Assert.Equal({New Point(3, 2)}, arreglo.ToArray)
        ' A value other than the one held in arreglo goes to menos, which is created and counted
        ' the same way.
        comunes.Buscar_Dato_Arreglo(arreglo, 4, menos)
        Assert.Equal(New Point(4, 1), menos(0))
        comunes.Buscar_Dato_Arreglo(arreglo, 4, menos)
        Assert.Equal({New Point(4, 2)}, menos.ToArray)
        Dim mayores As New ArrayList From {New Point(5, 1)}
        ' With 4 below the held 5, mayores gets no new entry.
        comunes.Buscar_Dato_Arreglo(mayores, 4, menos)
        Assert.Equal(1, mayores.Count)
    End Sub

    ' J27: a passing grade is rescaled to its weight, and the weighting grade follows from the best grade.
    <Fact>
    Public Sub J27_AplicaPonderacion()
        ' A grade of 8 with weight 30 on a scale of 10 gives 8 * 30 / 10 = 24, written with two
        ' decimals.
        Assert.Equal("24.00", comunes.Aplicar_Ponderacion("10", "8", "30"))
        Assert.Equal("9", comunes.Regresa_Calificacion_Ponderacion("7.5", 1, ""))
        Assert.Equal("8.5", comunes.Regresa_CalificacionMayor_DeDos("8.5", "7"))
    End Sub

    ' A weighted grade that fails to round gives no list and hands its message on.
    <Fact>
    Public Sub Crea_lPonderaciones_ErrorAlRedondear()
        ' The first table has no rows, and the second holds one grade of 8 for student 1. errores
        ' receives the message by reference.
        comunes.setCiclo("20-21")
        Dim errores = ""
        Dim ds = Conjunto(Tabla("calificacion"), Tabla("clave_unica,calificacion", {"1", "8"}))
        Assert.Null(comunes.Crea_lPonderaciones_Grupos_Periodo_Anterior(ds, "10", ECO, 1, False, "10", "prof", "L", errores))
        Assert.Equal("Ocurrió un error al redondear la calificación", errores)
    End Sub

    ''' <summary>
    ''' Only grades of 6 and above are rescaled (6 * 30 / 10 = 18.00). The grade 5.9, NP, empty text
    ''' and non-numeric text come back as given.
    ''' </summary>
    <Theory>
    <InlineData("6", "18.00")>
    <InlineData("5.9", "5.9")>
    <InlineData("NP", "NP")>
    <InlineData("", "")>
    <InlineData("abc", "abc")>
    Public Sub Aplicar_Ponderacion_SoloAprobatorias(calificacion As String, esperada As String)
        Assert.Equal(esperada, comunes.Aplicar_Ponderacion("10", calificacion, "30"))
    End Sub

    <Fact>
    Public Sub Aplicar_Ponderacion_Extra_Medicina()
        ' A grade above the last argument, 9, is kept and formatted as 9.50, while 8 and 9 itself
        ' are rescaled by 30 / 10. Non-numeric text throws InvalidCastException.
        Assert.Equal("9.50", comunes.Aplicar_Ponderacion_Extra_Medicina("10", "9.5", "30", 9))
        Assert.Equal("24.00", comunes.Aplicar_Ponderacion_Extra_Medicina("10", "8", "30", 9))
        Assert.Equal("27.00", comunes.Aplicar_Ponderacion_Extra_Medicina("10", "9", "30", 9))
        Assert.Throws(Of InvalidCastException)(Function() comunes.Aplicar_Ponderacion_Extra_Medicina("10", "x", "30", 9))
    End Sub

    ''' <summary>
    ''' Type 1 maps 8 to 10, 7 to 9, 6.9 to 8 and 5.9 to 0. Type 2 gives 8 for 8, 7.5 for 6 and 0
    ''' for 8.5. Non-numeric input gives 0 with a message, and type 3 gives 0 with no message.
    ''' </summary>
    <Theory>
    <InlineData("8", 1, "10", False)>
    <InlineData("7", 1, "9", False)>
    <InlineData("6.9", 1, "8", False)>
    <InlineData("5.9", 1, "0", False)>
    <InlineData("x", 1, "0", True)>
    <InlineData("8", 2, "8", False)>
    <InlineData("6", 2, "7.5", False)>
    <InlineData("8.5", 2, "0", False)>
    <InlineData("x", 2, "0", True)>
    <InlineData("9", 3, "0", False)>
    Public Sub Regresa_Calificacion_Ponderacion(mayor As String, tipo As Short, esperada As String, conMensaje As Boolean)
        Dim mensaje = ""
        Assert.Equal(esperada, comunes.Regresa_Calificacion_Ponderacion(mayor, tipo, mensaje))
        Assert.Equal(conMensaje, mensaje <> "")
    End Sub

    <Fact>
    Public Sub Regresa_CalificacionMayor_DeDos()
        ' Equal grades give that grade, and NP loses to a numeric grade.
        Assert.Equal("7", comunes.Regresa_CalificacionMayor_DeDos("7", "7"))
        Assert.Equal("7", comunes.Regresa_CalificacionMayor_DeDos("NP", "7"))
    End Sub

    ' A grade at or above the maximum gives -1 before any index.
    <Fact>
    Public Sub RegresaIndice_Calificacion_Valida_PonderarExtraOrdinario()
        Dim indice = Function(c() As String) comunes.RegresaIndice_Calificacion_Valida_PonderarExtraOrdinario(Columna("calificacion", c), 5, 6)
        Assert.Equal(-1S, indice({"5.5", "7"}))
        ' NP and empty cells are skipped, and the first grade from 5 up but under 6 gives its
        ' index: 2 here, and 1 for {4, 5.5}, since 4 is below 5.
        Assert.Equal(2S, indice({"NP", "", "5"}))
        Assert.Equal(1S, indice({"4", "5.5"}))
        ' A Nothing column also gives -1.
        Assert.Equal(-1S, comunes.RegresaIndice_Calificacion_Valida_PonderarExtraOrdinario(Nothing, 5, 6))
    End Sub
End Class
