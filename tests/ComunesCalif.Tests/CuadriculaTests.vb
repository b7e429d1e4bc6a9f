Imports TE = ComunesCalif.Comunes.TIPOSEXAMEN_MEDICINA

' Desktop capture grids (DataGridView) need a display: run under Xvfb.
Public Class CuadriculaTests
    Inherits ConCultura

    ''' <summary>
    ''' Builds a grid whose four text columns are, in index order, ordinario, extraordinario, titulo
    ''' and regularizacion, and adds each argument as one row. AllowUserToAddRows is off so the grid
    ''' has no trailing blank new-row. Without that, Rows.Count and any code that walks every row
    ''' would also see an empty row.
    ''' </summary>
    Private Shared Function Rejilla(ParamArray filas()() As Object) As DataGridView
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False}
        ' The column order fixes the index that the theory's columna argument points at: 0 is
        ' ordinario and 3 is regularizacion.
        For Each c In {"ordinario", "extraordinario", "titulo", "regularizacion"}
            dgv.Columns.Add(c, c)
        Next
        ' Values fill cells by position. A shorter array, such as {"8"}, fills only the ordinario
        ' cell and leaves the others empty.
        For Each f In filas : dgv.Rows.Add(f) : Next
        Return dgv
    End Function

    ' J4: the desktop grid's grade for the exam type is read, validated and rounded.
    <Fact>
    Public Sub J4_LeeCalificacionDeRejilla()
        comunes.setCiclo("2020-2021")
        Dim dgv = Rejilla({"7.3", Nothing, "8.8", Nothing}, {"9", Nothing, Nothing, Nothing})
        Dim es_valida, insertar As Boolean
        ' Row 0 holds 7.3 in ordinario. The expected "07.5" means rounding is on by default and
        ' the result is padded to two integer digits. The second row is not read here.
        Assert.Equal("07.5", comunes.Regresa_CalificacionxTipoExamen_Final_WIN(TE.PARCIAL1, dgv.Rows(0), es_valida, insertar, "", MED, False, "L"c))
        Assert.True(es_valida And insertar)
        ' PARCIAL3 reads the titulo cell of row 0: 8.8 comes back as "09.0".
        Assert.Equal("09.0", comunes.Regresa_CalificacionxTipoExamen_Titulo_WIN(TE.PARCIAL3, dgv.Rows(0), "", "2020-2021"))
        ' Both rows have an ordinario value in column 0, so the list is expected to be complete.
        Assert.True(comunes.ValidaListaParcialesCompletos(dgv, 0))
    End Sub

    ''' <summary>
    ''' Each case puts one value into one column of an otherwise empty row. "11" is rejected and
    ''' yields no insert. A value outside the column that the exam type reads, such as PARCIAL2 with
    ''' column 0, yields "" but still inserts. ECO with PARCIAL3 keeps "7.3" unrounded.
    ''' PROMEDIO_PARCIAL trims " 8 " to "8".
    ''' </summary>
    <Theory>
    <InlineData(TE.PARCIAL1, 0, Nothing, MED, False, True, "", True)>
    <InlineData(TE.PARCIAL1, 0, "AC", MED, True, True, "AC", True)>
    <InlineData(TE.PARCIAL1, 0, "8", ECO, True, True, "", False)>
    <InlineData(TE.PARCIAL1, 0, "7.3", MED, False, False, "7.3", True)>
    <InlineData(TE.PARCIAL1, 0, "11", MED, False, True, "", False)>
    <InlineData(TE.PARCIAL2, 1, "7.3", MED, False, True, "07.5", False)>
    <InlineData(TE.PARCIAL2, 0, "7.3", MED, False, True, "", True)>
    <InlineData(TE.PARCIAL3, 2, "7.3", ECO, False, True, "7.3", False)>
    <InlineData(TE.PARCIAL4, 3, "7.3", MED, False, True, "07.5", False)>
    <InlineData(TE.PARCIAL5, 3, "7.3", MED, False, True, "07.5", False)>
    <InlineData(TE.PROMEDIO_PARCIAL, 0, " 8 ", MED, False, True, "8", True)>
    <InlineData(TE.PROMEDIO_PARCIAL, 1, "8", MED, False, True, "", False)>
    Public Sub Regresa_CalificacionxTipoExamen_Final_WIN(tipo As TE, columna As Integer, valor As String, facultad As String, servicioSocial As Boolean, redondear As Boolean, esperada As String, insertarEsperado As Boolean)
        comunes.setCiclo("2020-2021")
        ' Four slots, indexes 0 to 3, match the four columns. Slots left unset stay Nothing.
        Dim fila(3) As Object
        fila(columna) = valor
        Dim es_valida, insertar As Boolean
        ' es_valida is filled but not checked in this theory; only the returned text and insertar
        ' are compared.
        Assert.Equal(esperada, comunes.Regresa_CalificacionxTipoExamen_Final_WIN(tipo, Rejilla(fila).Rows(0), es_valida, insertar, "", facultad, servicioSocial, "L"c, redondear:=redondear))
        Assert.Equal(insertarEsperado, insertar)
    End Sub

    <Fact>
    Public Sub Regresa_CalificacionxTipoExamen_Titulo_WIN()
        comunes.setCiclo("2020-2021")
        ' Builds a fresh one-row grid on each call. The same cycle string is given to setCiclo and
        ' to the call.
        Dim titulo = Function(tipo As TE, f As Object()) comunes.Regresa_CalificacionxTipoExamen_Titulo_WIN(tipo, Rejilla(f).Rows(0), "", "2020-2021")
        ' PARCIAL4 reads the regularizacion cell, so 7.8 there rounds to "08.0". The same cell
        ' gives "" for PARCIAL3. An ordinario-only row gives "" for PARCIAL4.
        Assert.Equal("08.0", titulo(TE.PARCIAL4, {Nothing, Nothing, Nothing, "7.8"}))
        Assert.Equal("", titulo(TE.PARCIAL3, {Nothing, Nothing, Nothing, "7.8"}))
        Assert.Equal("", titulo(TE.PARCIAL4, {"8", Nothing, Nothing, Nothing}))
    End Sub

    <Fact>
    Public Sub ValidaListaParcialesCompletos()
        ' The blank ordinario cell in the middle row makes the list incomplete.
        Assert.False(comunes.ValidaListaParcialesCompletos(Rejilla({"8"}, {""}, {"9"}), 0))
        ' Index 7 is past the four columns; the expected result is False rather than an exception.
        ' An empty grid counts as complete.
        Assert.False(comunes.ValidaListaParcialesCompletos(Rejilla({"8"}), 7))
        Assert.True(comunes.ValidaListaParcialesCompletos(Rejilla(), 0))
    End Sub
End Class
