Imports TE = ComunesCalif.Comunes.TIPOSEXAMEN_MEDICINA

Public Class CalificacionesTests
    Inherits ConCultura

    ' J1: a typed grade is checked and padded to the NN.N capture form.
    <Fact>
    Public Sub J1_FormateaCalificacion()
        ' The web validator accepts "8.5", while the plain numeric validator rejects the comma
        ' decimal "8,5".
        Assert.True(comunes.Validar_Calificacion_NumericaWEB("8.5"))
        Assert.False(comunes.Validar_Calificacion_Numerica("8,5"))
        Assert.True(comunes.EsValida_Formatear("8.5"))
        Assert.Equal("08.5", comunes.Formatear_Calificacion_WEB("8.5", DER, TE.PARCIAL1, False))
    End Sub

    ''' <summary>
    ''' Typed grades are trimmed and padded to NN.N. Literals are uppercased (" np" becomes "NP")
    ''' and anything above 10 becomes "-1". Three-digit fractions round to one decimal (7.466 gives
    ''' 07.5, 6.105 gives 06.1), while ".55" and "7.55" keep "5". "10.00" is returned as typed,
    ''' whereas "00.00" collapses to "00.0".
    ''' </summary>
    <Theory>
    <InlineData(" np", "NP")>
    <InlineData("11", "-1")>
    <InlineData("7", "07.0")>
    <InlineData("7.", "07.0")>
    <InlineData(".5", "00.5")>
    <InlineData("10", "10.0")>
    <InlineData("10.", "10.0")>
    <InlineData("010.", "10.0")>
    <InlineData("7.5", "07.5")>
    <InlineData(".55", "00.5")>
    <InlineData("7.55", "07.5")>
    <InlineData("07.5", "07.5")>
    <InlineData("0000", "00.0")>
    <InlineData("7.466", "07.5")>
    <InlineData("7.500", "07.5")>
    <InlineData("6.105", "06.1")>
    <InlineData("10.00", "10.00")>
    <InlineData("00.00", "00.0")>
    <InlineData("7 ", "07.0")>
    <InlineData(" 7", "07.0")>
    Public Sub Formatear_Rellena(tecleada As String, esperada As String)
        Assert.Equal(esperada, comunes.Formatear_Calificacion_WEB(tecleada, ECO, TE.PARCIAL1, False))
    End Sub

    <Fact>
    Public Sub Formatear_VaciosYRedondeo()
        ' Nothing stays Nothing and a blank string is returned untouched rather than padded.
        Assert.Null(comunes.Formatear_Calificacion_WEB(Nothing, ECO, TE.PARCIAL1, True))
        Assert.Equal("  ", comunes.Formatear_Calificacion_WEB("  ", ECO, TE.PARCIAL1, True))
        comunes.setCiclo("2020-2021")
        ' Under the 2020-2021 cycle, 7.3 becomes 07.5 only in some combinations. ECO rounds when
        ' the ordinary flag is set, even with redondear False. MED needs both ordinary and
        ' redondear. A MED PROMEDIO_PARCIAL keeps 07.3 even with both set.
        Dim f = Function(fac As String, tipo As TE, ordinario As Boolean, redondear As Boolean) comunes.Formatear_Calificacion_WEB("7.3", fac, tipo, ordinario, redondear)
        Assert.Equal("07.5", f(ECO, TE.PARCIAL1, True, False))
        Assert.Equal("07.3", f(ECO, TE.PARCIAL1, False, True))
        Assert.Equal("07.5", f(MED, TE.PARCIAL1, True, True))
        Assert.Equal("07.3", f(MED, TE.PARCIAL1, True, False))
        Assert.Equal("07.3", f(MED, TE.PROMEDIO_PARCIAL, True, True))
    End Sub

    ''' <summary>
    ''' Valid values are numbers from 0 to 10 inclusive; "sd", letters, negatives, values above 10
    ''' and Nothing all fail.
    ''' </summary>
    <Theory>
    <InlineData("10", True)>
    <InlineData("10.1", False)>
    <InlineData("-0.5", False)>
    <InlineData("sd", False)>
    <InlineData("x", False)>
    <InlineData(Nothing, False)>
    Public Sub EsValida_Formatear_De0a10(calificacion As String, esperado As Boolean)
        Assert.Equal(esperado, comunes.EsValida_Formatear(calificacion))
    End Sub

    ' J2: a grade of a cycle up to 2021 is rounded to the half point.
    <Fact>
    Public Sub J2_RedondeaSegunCiclo()
        comunes.setCiclo("2020-2021")
        Assert.Equal("2020-2021", comunes.getCiclo())
        Assert.True(comunes.verificaCiclo())
        Assert.Equal("07.5", comunes.Redondea_Calificacion("7.3", ""))
    End Sub

    <Fact>
    Public Sub verificaCiclo_Hasta2021()
        ' With the starting cycle verificaCiclo is False. Among the cycles set here only 2021-2022
        ' gives True, and 2022-2023 gives False. The two-character cycle "20" makes the check
        ' throw ArgumentOutOfRangeException.
        Assert.False(comunes.verificaCiclo())
        comunes.setCiclo("2021-2022")
        Assert.True(comunes.verificaCiclo())
        comunes.setCiclo("2022-2023")
        Assert.False(comunes.verificaCiclo())
        comunes.setCiclo("20")
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() comunes.verificaCiclo())
    End Sub

    ''' <summary>
    ''' Half-point rounding under 2020-2021: 7.2 gives 07.0, 7.3 gives 07.5, 7.8 gives 08.0 and 9.9
    ''' carries to 10.0. Whole numbers, NP and padded input come back trimmed but not reformatted,
    ''' while "10.00" becomes "10.0". errore stays empty throughout.
    ''' </summary>
    <Theory>
    <InlineData("7.2", "07.0")>
    <InlineData("7.3", "07.5")>
    <InlineData("7.8", "08.0")>
    <InlineData("9.9", "10.0")>
    <InlineData("8", "8")>
    <InlineData("10.00", "10.0")>
    <InlineData(" 5.5 ", "5.5")>
    <InlineData("NP", "NP")>
    Public Sub Redondea_Calificacion_MedioPunto(calificacion As String, esperada As String)
        comunes.setCiclo("2020-2021")
        Dim errore = ""
        Assert.Equal(esperada, comunes.Redondea_Calificacion(calificacion, errore))
        Assert.Equal("", errore)
    End Sub

    <Fact>
    Public Sub Redondea_Calificacion_SinRedondeoYError()
        ' Outside the rounding cycle the grade is only trimmed. Inside it, a non-numeric grade
        ' comes back unchanged with error text set.
        comunes.setCiclo("2022-2023")
        Assert.Equal("7.3", comunes.Redondea_Calificacion(" 7.3 ", ""))
        comunes.setCiclo("2020-2021")
        Dim errore = ""
        Assert.Equal("abc", comunes.Redondea_Calificacion("abc", errore))
        Assert.NotEqual("", errore)
    End Sub

    <Fact>
    Public Sub Redondea_Calificacion_Posgrado_DesdeSiete()
        ' With the starting cycle the input is returned as is, leading space included. Under
        ' 2020-2021, grades below 7 stay as typed, 7.4 and 9.8 round to the half point, and whole
        ' numbers and SD pass through, while "abc" throws InvalidCastException.
        Dim r = Function(c As String) comunes.Redondea_Calificacion_Posgrado(c)
        Assert.Equal(" 7.4", r(" 7.4"))
        comunes.setCiclo("2020-2021")
        Assert.Equal({"6.8", "07.5", "10.0", "8", "SD"}, {r("6.8"), r("7.4"), r("9.8"), r("8"), r("SD")})
        Assert.Throws(Of InvalidCastException)(Function() r("abc"))
    End Sub

    ''' <summary>
    ''' Rounds to one decimal: 7.46 gives 07.5 but 7.45 gives 07.4, and a two-digit integer part is
    ''' kept (12.34 gives 12.3). "10" gains ".0", "0" becomes "0.00", and "8" and NP are returned as
    ''' given.
    ''' </summary>
    <Theory>
    <InlineData("7.46", "07.5")>
    <InlineData("7.45", "07.4")>
    <InlineData("12.34", "12.3")>
    <InlineData("10", "10.0")>
    <InlineData("0", "0.00")>
    <InlineData("8", "8")>
    <InlineData("NP", "NP")>
    Public Sub Redondea_Calificacion_Decimales(calificacion As String, esperada As String)
        Assert.Equal(esperada, comunes.Redondea_Calificacion_Decimales(calificacion))
    End Sub

    ' J3: a final grade is validated and gives the subject's pass/fail state.
    <Fact>
    Public Sub J3_ValidaFinalYEstado()
        Assert.True(comunes.EsValida_Final("8.5"))
        Assert.Equal("A"c, comunes.Regresa_EdoMateriaxCalificacion("8.5", "L"c))
        Assert.False(comunes.Calificacion_Ordinario_para_Bloquear("8.5"))
    End Sub

    ' Social service (area 5 = area_ss) also takes AC and NA.
    <Theory>
    <InlineData("10", 10, True)>
    <InlineData("10.5", 10, False)>
    <InlineData("SD", 10, True)>
    <InlineData("", 10, True)>
    <InlineData("x", 10, False)>
    <InlineData("AC", 10, False)>
    <InlineData(Nothing, 10, False)>
    <InlineData("AC", 5, True)>
    <InlineData("8", 5, True)>
    <InlineData("11", 5, False)>
    <InlineData("NP", 5, False)>
    <InlineData("", 5, False)>
    <InlineData("abc", 5, False)>
    Public Sub EsValida_Final_PorArea(calificacion As String, area As Short, esperado As Boolean)
        ' The trailing 3, 3, 5 stay fixed, so only the area changes the rule. Area 10 accepts 0 to
        ' 10, SD and empty. Area 5 accepts AC and numbers but rejects NP, empty, text and 11.
        Assert.Equal(esperado, comunes.EsValida_Final(calificacion, area, 3, 3, 5))
    End Sub

    ''' <summary>
    ''' insertar is preset per case to show that it is overwritten. It ends False only for the
    ''' numeric "8", and True for empty, SD and invalid grades alike, whether or not the grade
    ''' validates.
    ''' </summary>
    <Theory>
    <InlineData("", False, False, True)>
    <InlineData("8", True, True, False)>
    <InlineData("SD", True, True, True)>
    <InlineData("11", False, True, True)>
    <InlineData("x", False, True, True)>
    Public Sub EsValida_Final_Titulo_Insertar(calificacion As String, valida As Boolean, antes As Boolean, despues As Boolean)
        Dim insertar = antes
        Assert.Equal(valida, comunes.EsValida_Final_Titulo(calificacion, insertar))
        Assert.Equal(despues, insertar)
    End Sub

    ''' <summary>
    ''' Level M asks more than level L: 6 passes under L but 6.5 fails under M. SD and unreadable
    ''' text fail, and AC passes.
    ''' </summary>
    <Theory>
    <InlineData("SD", "L"c, "R"c)>
    <InlineData("AC", "M"c, "A"c)>
    <InlineData("6", "L"c, "A"c)>
    <InlineData("5.9", "L"c, "R"c)>
    <InlineData("6.5", "M"c, "R"c)>
    <InlineData("x", "L"c, "R"c)>
    Public Sub Regresa_EdoMateriaxCalificacion(calificacion As String, grado As Char, esperado As Char)
        Assert.Equal(esperado, comunes.Regresa_EdoMateriaxCalificacion(calificacion, grado))
    End Sub

    ''' <summary>
    ''' Both blocking checks agree on these inputs: SD, a failing 5.9 and unreadable text block,
    ''' while a passing 6 does not.
    ''' </summary>
    <Theory>
    <InlineData("SD", True)>
    <InlineData("5.9", True)>
    <InlineData("6", False)>
    <InlineData("x", True)>
    Public Sub Calificacion_para_Bloquear(calificacion As String, bloquea As Boolean)
        Assert.Equal(bloquea, comunes.Calificacion_ExtraOrdinaria_para_Bloquear(calificacion))
        Assert.Equal(bloquea, comunes.Calificacion_Ordinario_para_Bloquear(calificacion))
    End Sub

    ' J5: the grade of an ordinary exam is validated before it is stored.
    <Fact>
    Public Sub J5_ValidaCalificacionAGuardar()
        Dim es_valida As Boolean
        ' A valid ordinary ECO grade comes back as typed, without padding, and es_valida is set.
        Assert.Equal("8.5", comunes.Regresa_CalificacionxTipoExamen_Final(TE.PARCIAL1, "8.5", es_valida, False, "", ECO, False, "L"c))
        Assert.True(es_valida)
        Assert.True(comunes.Es_Ordinario(TE.PARCIAL1, True))
        Assert.False(comunes.Es_Parcial(True))
    End Sub

    ''' <summary>
    ''' Traced cases: "ac" as social service is kept and inserted yet marked invalid, and "8" as MED
    ''' social service is dropped. 7.3 rounds to 07.5 for MED but stays 7.3 for ECO at level L,
    ''' while 7.4 at level M rounds to 07.5. "11" is dropped as invalid.
    ''' </summary>
    <Theory>
    <InlineData("ac", ECO, True, "L"c, "ac", True, False)>
    <InlineData("8", MED, True, "L"c, "", False, False)>
    <InlineData("7.3", MED, False, "L"c, "07.5", False, True)>
    <InlineData("7.3", ECO, False, "L"c, "7.3", False, True)>
    <InlineData("7.4", ECO, False, "M"c, "07.5", False, True)>
    <InlineData("11", ECO, False, "L"c, "", False, False)>
    Public Sub Regresa_CalificacionxTipoExamen_Final_Parcial1(calificacion As String, facultad As String, servicio As Boolean, grado As Char, esperada As String, insertarEsp As Boolean, validaEsp As Boolean)
        comunes.setCiclo("2020-2021")
        Dim es_valida, insertar As Boolean
        Assert.Equal(esperada, comunes.Regresa_CalificacionxTipoExamen_Final(TE.PARCIAL1, calificacion, es_valida, insertar, "", facultad, servicio, grado))
        Assert.Equal({insertarEsp, validaEsp}, {insertar, es_valida})
    End Sub

    ''' <summary>
    ''' For every numbered partial a MED 7.3 rounds to 07.5, but the partial average keeps 7.3. With
    ''' a Nothing grade the result is "", and insertar, preset to the opposite value, becomes True
    ''' for partials and False for the average.
    ''' </summary>
    <Theory>
    <InlineData(TE.PARCIAL1, "07.5", True)>
    <InlineData(TE.PARCIAL2, "07.5", True)>
    <InlineData(TE.PARCIAL3, "07.5", True)>
    <InlineData(TE.PARCIAL4, "07.5", True)>
    <InlineData(TE.PARCIAL5, "07.5", True)>
    <InlineData(TE.PROMEDIO_PARCIAL, "7.3", False)>
    Public Sub Regresa_CalificacionxTipoExamen_Final_PorTipo(tipo As TE, esperada As String, insertarSinCalificacion As Boolean)
        comunes.setCiclo("2020-2021")
        Dim es_valida As Boolean, insertar = Not insertarSinCalificacion
        Assert.Equal(esperada, comunes.Regresa_CalificacionxTipoExamen_Final(tipo, " 7.3", es_valida, False, "", MED, False, "L"c).Trim)
        Assert.Equal("", comunes.Regresa_CalificacionxTipoExamen_Final(tipo, Nothing, es_valida, insertar, "", MED, False, "L"c))
        Assert.Equal(insertarSinCalificacion, insertar)
    End Sub

    ''' <summary>
    ''' This path pads without half-point rounding even in 2020-2021 (7.3 gives 07.3). An empty or
    ''' Nothing grade still sets insertar True, and an invalid 11 gives "" with insertar False. In
    ''' the ordinary web path a MED first partial is refused while DER and ECO accept it.
    ''' </summary>
    <Theory>
    <InlineData(False, True, 0, TE.PARCIAL2, ECO, "8", "08.0", True)>
    <InlineData(False, True, 0, TE.PARCIAL2, ECO, "", "", True)>
    <InlineData(False, True, 0, TE.PARCIAL2, ECO, "11", "", False)>
    <InlineData(False, False, 4, TE.PARCIAL2, ECO, "7.3", "07.3", True)>
    <InlineData(False, False, 3, TE.PARCIAL2, ECO, "8", "08.0", True)>
    <InlineData(False, False, 3, TE.PARCIAL2, ECO, Nothing, "", True)>
    <InlineData(True, True, 0, TE.PROMEDIO_PARCIAL, MED, "7.3", "07.3", True)>
    <InlineData(True, True, 0, TE.PARCIAL1, MED, "7.3", "", False)>
    <InlineData(True, True, 0, TE.PARCIAL1, DER, "7.3", "07.3", True)>
    <InlineData(True, True, 0, TE.PARCIAL2, ECO, "7.3", "07.3", True)>
    Public Sub Regresa_CalificacionxParcial_Final2(ordinario As Boolean, web As Boolean, columna As Short, tipo As TE, facultad As String, calificacion As String, esperada As String, insertarEsp As Boolean)
        comunes.setCiclo("2020-2021")
        Dim es_valida, insertar As Boolean
        Assert.Equal(esperada, comunes.Regresa_CalificacionxParcial_Final2(tipo, calificacion, es_valida, insertar, 0, 20, 10, tipo, ordinario, facultad, web, columna, 2019, "001"))
        Assert.Equal(insertarEsp, insertar)
    End Sub

    ' Social service (area 5, level equal to the service level) takes no NP.
    <Fact>
    Public Sub Regresa_CalificacionxParcial_Final2_ServicioSocialNP()
        ' Area 5 with level and service level both 3: NP is rejected and es_valida, which starts
        ' True, is set False.
        Dim es_valida = True, insertar As Boolean
        Assert.Equal("", comunes.Regresa_CalificacionxParcial_Final2(TE.PARCIAL2, "NP", es_valida, insertar, 3, 3, 5, TE.PARCIAL2, False, ECO, True, 0, 2019, "001"))
        Assert.False(es_valida)
    End Sub

    ' A social-service subject (area 5, its level that of social service) takes AC.
    <Fact>
    Public Sub Regresa_CalificacionxParcial_Final2_ServicioSocial()
        Dim es_valida, insertar As Boolean
        Assert.Equal("AC", comunes.Regresa_CalificacionxParcial_Final2(TE.PARCIAL2, "AC", es_valida, insertar, 20, 20, 5, TE.PARCIAL2, False, ECO, True, 0, 2019, "001"))
        Assert.True(insertar)
    End Sub

    <Fact>
    Public Sub Es_Faltas_Es_Ordinario_Es_Parcial()
        ' FP1 counts as an absence column only when the flag is False, and P1 does not count in
        ' the case shown. Es_Ordinario is True for PARCIAL1 with True and False in the two other
        ' cases tried, and Es_Parcial returns the opposite of its flag in both cases tried.
        Assert.True(comunes.Es_Faltas(Comunes.COLUMNAS.FP1, False))
        Assert.False(comunes.Es_Faltas(Comunes.COLUMNAS.P1, False))
        Assert.False(comunes.Es_Faltas(Comunes.COLUMNAS.FP1, True))
        Assert.False(comunes.Es_Ordinario(TE.PARCIAL2, True))
        Assert.False(comunes.Es_Ordinario(TE.PARCIAL1, False))
        Assert.True(comunes.Es_Parcial(False))
    End Sub
End Class
