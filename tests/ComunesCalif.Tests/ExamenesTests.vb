Imports TE = ComunesCalif.Comunes.TIPOSEXAMEN_MEDICINA
Imports TX = ComunesCalif.Comunes.TIPO_EXAM
Imports SD = ComunesCalif.Comunes.TIPO_SD

''' <summary>
''' Checks how summed partial grades pick the exam type, which grades each exam accepts, and how
''' grades map to SD modality codes for each faculty and plan.
''' </summary>
Public Class ExamenesTests
    Inherits ConCultura

    ' J6: summed partials decide the exam a student goes to.
    <Fact>
    Public Sub J6_DecideExamen()
        ' With no literals, a sum of 16 lies between the 14.9 that gives TIT and the 18 that gives
        ' ORDINARIO, so the result is EXT.
        Assert.Equal(TX.EXT, comunes.Valida_Tipo_Examen_Derecho2(0, 16, 2019))
        Assert.True(comunes.Valida_Calificacion_ExtraOrdinario2("5.5", 3, 3, 0, 16.5, ECO, 2019, "001"))
        Assert.True(comunes.Valida_Calificacion_Ordinario_para_Titulo("4", 3, 3, 0, 12, 0, ECO, "", TE.PARCIAL1, 2019, "001"))
    End Sub

    ''' <summary>
    ''' Without literals, 18 is ordinary, 17.9 is extraordinary and 14.9 goes to title. 30.5 gives
    ''' 0. One literal moves 25 to EXT, two literals give REG, and a negative count gives 0.
    ''' </summary>
    <Theory>
    <InlineData(0, 18, TX.ORDINARIO)>
    <InlineData(0, 17.9, TX.EXT)>
    <InlineData(0, 14.9, TX.TIT)>
    <InlineData(0, 30.5, 0)>
    <InlineData(1, 25, TX.EXT)>
    <InlineData(1, 14, TX.TIT)>
    <InlineData(2, 25, TX.REG)>
    <InlineData(-1, 25, 0)>
    Public Sub Valida_Tipo_Examen_PorRecepcion(literales As Short, suma As Double, esperado As TX)
        ' The same table is expected from both plans of Derecho2 and from the Medicina rule.
        Assert.Equal(esperado, comunes.Valida_Tipo_Examen_Derecho2(literales, suma, 2016))
        Assert.Equal(esperado, comunes.Valida_Tipo_Examen_Derecho2(literales, suma, 2019))
        Assert.Equal(esperado, comunes.Valida_Tipo_Examen_Medicina(literales, suma))
    End Sub

    <Fact>
    Public Sub Valida_Tipo_Examen_Promedio_Parcial()
        ' With three partials, the cut points match the no-literal table: 18, 16.5 and 14.9. A
        ' negative sum gives 0, compared as an Integer.
        Assert.Equal(TX.ORDINARIO, comunes.Valida_Tipo_Examen_Promedio_Parcial(3, 18))
        Assert.Equal(TX.EXT, comunes.Valida_Tipo_Examen_Promedio_Parcial(3, 16.5))
        Assert.Equal(TX.TIT, comunes.Valida_Tipo_Examen_Promedio_Parcial(3, 14.9))
        Assert.Equal(0, CInt(comunes.Valida_Tipo_Examen_Promedio_Parcial(3, -1)))
    End Sub

    ''' <summary>
    ''' A passing "6" is refused and "5" is accepted. NP is accepted for ECO but not for MED.
    ''' Lowercase "np" is accepted for DER. SD is accepted for DER only with three partials read and
    ''' a sum of 16; a sum of 20, or only two partials read, refuses it.
    ''' </summary>
    <Theory>
    <InlineData("5", ECO, 3, 0, True)>
    <InlineData("6", ECO, 3, 0, False)>
    <InlineData("NP", ECO, 3, 0, True)>
    <InlineData("NP", MED, 3, 0, False)>
    <InlineData("", ECO, 3, 0, False)>
    <InlineData("x", ECO, 3, 0, False)>
    <InlineData("SD", DER, 3, 16, True)>
    <InlineData("SD", DER, 3, 20, False)>
    <InlineData("SD", DER, 2, 16, False)>
    <InlineData("np", DER, 3, 0, True)>
    <InlineData("5.95", DER, 3, 0, True)>
    Public Sub Valida_Calificacion_ExtraOrdinario2(calificacion As String, facultad As String, leidas As Short, suma As Double, esperado As Boolean)
        ' Only the grade, the partials read, the sum and the faculty vary; the other arguments are
        ' held fixed.
        Assert.Equal(esperado, comunes.Valida_Calificacion_ExtraOrdinario2(calificacion, leidas, 3, 0, suma, facultad, 2019, "001"))
    End Sub

    ''' <summary>
    ''' For DER, the RA code decides between "8" with ET and "4" with EE. ECO accepts 4.9 but not 5.
    ''' NP is accepted only for HAB here. SD needs three partials and a sum of 10 for DER, and for
    ''' MED the case with modalidad 3.
    ''' </summary>
    <Theory>
    <InlineData("8", DER, "ET", 0, 3, 0, True)>
    <InlineData("4", DER, "EE", 0, 3, 0, False)>
    <InlineData("4.9", ECO, "", 0, 3, 0, True)>
    <InlineData("5", ECO, "", 0, 3, 0, False)>
    <InlineData("NP", HAB, "", 0, 3, 0, True)>
    <InlineData("NP", ECO, "", 0, 3, 0, False)>
    <InlineData("SD", ECO, "", 0, 3, 0, False)>
    <InlineData("SD", DER, "", 0, 3, 10, True)>
    <InlineData("SD", DER, "", 0, 3, 16, False)>
    <InlineData("SD", DER, "", 0, 2, 10, False)>
    <InlineData("SD", MED, "", 4, 3, 10, False)>
    <InlineData("SD", MED, "", 3, 3, 10, True)>
    <InlineData("SD", MED, "", 1, 3, 10, False)>
    <InlineData("NP", DER, "", 0, 3, 0, False)>
    <InlineData("5", DER, "", 0, 3, 0, False)>
    <InlineData("4.9", MED, "", 0, 3, 0, True)>
    Public Sub Valida_Calificacion_Ordinario_para_Titulo(calificacion As String, facultad As String, RA As String, modalidad As Short, leidas As Short, suma As Double, esperado As Boolean)
        ' A non-empty RA code is tested as PARCIAL3, otherwise as PARCIAL1.
        Dim tipo = If(RA = "", TE.PARCIAL1, TE.PARCIAL3)
        Assert.Equal(esperado, comunes.Valida_Calificacion_Ordinario_para_Titulo(calificacion, leidas, 3, 0, suma, modalidad, facultad, RA, tipo, 2019, "001"))
    End Sub

    ''' <summary>
    ''' 5.9 is accepted and 6 is refused. SD is refused for ECO, accepted for MED at a sum of 10 but
    ''' not at 16, and accepted for DER only with three partials read. An empty grade is refused.
    ''' </summary>
    <Theory>
    <InlineData("5.9", ECO, 3, 0, True)>
    <InlineData("6", ECO, 3, 0, False)>
    <InlineData("NP", ECO, 3, 0, True)>
    <InlineData("SD", ECO, 3, 10, False)>
    <InlineData("SD", MED, 3, 10, True)>
    <InlineData("SD", MED, 3, 16, False)>
    <InlineData("SD", DER, 3, 10, True)>
    <InlineData("SD", DER, 2, 10, False)>
    <InlineData("NP", DER, 3, 0, True)>
    <InlineData("5", MED, 3, 0, True)>
    <InlineData("7", DER, 3, 0, False)>
    <InlineData("", DER, 3, 0, False)>
    Public Sub Valida_Calificacion_ExtraOrdinario_para_Titulo2(calificacion As String, facultad As String, leidas As Short, suma As Double, esperado As Boolean)
        Assert.Equal(esperado, comunes.Valida_Calificacion_ExtraOrdinario_para_Titulo2(calificacion, leidas, 3, 0, suma, facultad, 2019, "001"))
    End Sub

    ' J7: the SD modality (RA) code of a grade, and its numeric form.
    <Fact>
    Public Sub J7_CodigoModalidadSD()
        ' A 5.5 grade with no modality gives EE. Code ET and number 3 convert both ways. Under
        ' plan 2016, Derecho turns "4" into ET.
        Assert.Equal(SD.EE, comunes.Regresa_TipoSDxCalificacion("5.5", Nothing))
        Assert.Equal(3S, comunes.Regresa_TipoSD("ET"))
        Assert.Equal("ET", comunes.Regresa_CadenaTipoSD(3))
        Assert.Equal("ET", comunes.Regresa_Modalidad_SD_DERECHO("4", False, 2016, 0, ""))
    End Sub

    ''' <summary>
    ''' Without a modality, lowercase "sd" gives RM, NP and 5 give EE, 6 gives EO, 4.9 gives ET, and
    ''' AC or text give NA. A given modality wins over the grade, and an unknown one gives NA.
    ''' </summary>
    <Theory>
    <InlineData("sd", Nothing, SD.RM)>
    <InlineData("NP", Nothing, SD.EE)>
    <InlineData("AC", Nothing, SD.NA)>
    <InlineData("6", Nothing, SD.EO)>
    <InlineData("5", Nothing, SD.EE)>
    <InlineData("4.9", Nothing, SD.ET)>
    <InlineData("x", Nothing, SD.NA)>
    <InlineData("9", "ET", SD.ET)>
    <InlineData("9", "zz", SD.NA)>
    Public Sub Regresa_TipoSDxCalificacion(calificacion As String, modalidad As String, esperado As SD)
        Assert.Equal(esperado, comunes.Regresa_TipoSDxCalificacion(calificacion, modalidad))
    End Sub

    <Theory>
    <InlineData("EO", 1, "EO")>
    <InlineData("EE", 2, "EE")>
    <InlineData("ET", 3, "ET")>
    <InlineData("RM", 4, "RM")>
    <InlineData("NA2", 0, "NA")>
    <InlineData("zz", 0, "NA")>
    Public Sub Regresa_TipoSD(codigo As String, numero As Short, vuelta As String)
        ' The unknown codes "NA2" and "zz" both give 0, which converts back to "NA", so the round
        ' trip only restores the four known codes.
        Assert.Equal(numero, comunes.Regresa_TipoSD(codigo))
        Assert.Equal(vuelta, comunes.Regresa_CadenaTipoSD(numero))
        ' The Derecho 2019 variant, for subject 401 with grade 8, is expected to give the same
        ' numbers.
        Assert.Equal(numero, comunes.Regresa_TipoSD_DERECHO_2019(codigo, 2019, DER, "001", "401", "8"))
    End Sub

    ''' <summary>
    ''' Unlike the general mapping, which gives RM for "sd", Derecho maps SD to ET. Lowercase "np"
    ''' gives EE.
    ''' </summary>
    <Theory>
    <InlineData("SD", SD.ET)>
    <InlineData("np", SD.EE)>
    <InlineData("6", SD.EO)>
    <InlineData("5.5", SD.EE)>
    <InlineData("4.9", SD.ET)>
    <InlineData("x", SD.NA)>
    Public Sub Regresa_TipoSDxCalificacion_DERECHO(calificacion As String, esperado As SD)
        Assert.Equal(esperado, comunes.Regresa_TipoSDxCalificacion_DERECHO(calificacion))
    End Sub

    ''' <summary>
    ''' For subjects 430 and 437, SD, NP and 5.5 all give RM, while 6 still gives EO and AC gives
    ''' NA. For 401, SD and NP give RM and the numeric grades follow the 6, 5 and 4.9 cut points.
    ''' </summary>
    <Theory>
    <InlineData("SD", 430, SD.RM)>
    <InlineData("np", 437, SD.RM)>
    <InlineData("AC", 430, SD.NA)>
    <InlineData("6", 430, SD.EO)>
    <InlineData("5.5", 437, SD.RM)>
    <InlineData("SD", 401, SD.RM)>
    <InlineData("NP", 401, SD.RM)>
    <InlineData("NA", 401, SD.NA)>
    <InlineData("6", 401, SD.EO)>
    <InlineData("5", 401, SD.EE)>
    <InlineData("4.9", 401, SD.ET)>
    <InlineData("x", 401, SD.NA)>
    Public Sub Regresa_TipoSDxCalificacion_DERECHO_2019(calificacion As String, materia As Integer, esperado As SD)
        Assert.Equal(esperado, comunes.Regresa_TipoSDxCalificacion_DERECHO_2019(calificacion, materia))
    End Sub

    ''' <summary>
    ''' Empty, negative and non-numeric grades all give RM, while 0 counts as ET.
    ''' </summary>
    <Theory>
    <InlineData("", "RM")>
    <InlineData("6", "EO")>
    <InlineData("5", "EE")>
    <InlineData("0", "ET")>
    <InlineData("-1", "RM")>
    <InlineData("x", "RM")>
    Public Sub Regresa_Modalidad_SD_MEDICINA(calificacion As String, esperado As String)
        Assert.Equal(esperado, comunes.Regresa_Modalidad_SD_MEDICINA(calificacion))
    End Sub

    ''' <summary>
    ''' Plan 2016 maps the grade itself, and the exception flag turns EO into EE. Plan 2019 maps
    ''' sinPonderar instead: 7 gives EO, 5.5 EE, 3 ET and text RM. One literal gives EE and two give
    ''' RM, whatever the grade.
    ''' </summary>
    <Theory>
    <InlineData("NP", False, 2016, 0, "", "EE")>
    <InlineData("6.5", False, 2016, 0, "", "EO")>
    <InlineData("6.5", True, 2016, 0, "", "EE")>
    <InlineData("5.5", False, 2016, 0, "", "EE")>
    <InlineData("4.9", False, 2016, 0, "", "ET")>
    <InlineData("-1", False, 2016, 0, "", "RM")>
    <InlineData("SD", False, 2019, 1, "", "EE")>
    <InlineData("SD", False, 2019, 2, "", "RM")>
    <InlineData("8", False, 2019, 0, "7", "EO")>
    <InlineData("8", False, 2019, 1, "7", "EE")>
    <InlineData("8", True, 2019, 0, "7", "EE")>
    <InlineData("8", False, 2019, 2, "7", "RM")>
    <InlineData("8", False, 2019, 0, "5.5", "EE")>
    <InlineData("8", False, 2019, 0, "3", "ET")>
    <InlineData("8", False, 2019, 0, "x", "RM")>
    Public Sub Regresa_Modalidad_SD_DERECHO(calificacion As String, excepcion As Boolean, plan As Short, literales As Short, sinPonderar As String, esperado As String)
        Assert.Equal(esperado, comunes.Regresa_Modalidad_SD_DERECHO(calificacion, excepcion, plan, literales, sinPonderar))
    End Sub

    ' J8: Derecho plan 2019 careers and exception subjects.
    <Fact>
    Public Sub J8_ReglasPlanDerecho()
        ' Both columns are strings, so keys are looked up as text.
        Dim materias = Tabla("clave_materia,nombre", {"430", "CLINICA PROCESAL"}, {"437", "PRACTICA FORENSE"})
        Assert.True(comunes.ValidaCarreras_DERECHO_2019(2019, "001"))
        Assert.True(comunes.ValidaMateriasExcepciones_DERECHO_2019("437"))
        Assert.True(comunes.ValidaMateriasExcepciones_DERECHO_2019(materias, "437"))
        Assert.Equal("PRACTICA FORENSE", comunes.Busca_Nombre_Materia(materias, "437"))
        ' Three partials with one SD pass for DER under plan 2019.
        Assert.True(comunes.Validar_No_SD_x_No_Parciales(3, 1, 2019, DER))
    End Sub

    ''' <summary>
    ''' Career "006" passes under plans 2016 and 2020 but not 2018. "6" fails, so the key is
    ''' compared as written.
    ''' </summary>
    <Theory>
    <InlineData(2020, "006", True)>
    <InlineData(2016, "006", True)>
    <InlineData(2016, "001", False)>
    <InlineData(2019, "6", False)>
    <InlineData(2018, "006", False)>
    Public Sub ValidaCarreras_DERECHO_2019(plan As Short, carrera As String, esperado As Boolean)
        Assert.Equal(esperado, comunes.ValidaCarreras_DERECHO_2019(plan, carrera))
    End Sub

    <Fact>
    Public Sub MateriasDerecho_ListaFijaYTabla()
        ' Each of these twelve keys is expected in the fixed exception list.
        For Each clave In {"430", "437", "424", "425", "426", "427", "433", "444", "446", "448", "459", "460"}
            Assert.True(comunes.ValidaMateriasExcepciones_DERECHO_2019(clave), clave)
        Next
        ' "0430" is refused, so leading zeros are not stripped.
        Assert.False(comunes.ValidaMateriasExcepciones_DERECHO_2019("0430"))
        Dim materias = Tabla("clave_materia,nombre", {"430", "CLINICA PROCESAL"})
        ' The table overload and the name lookup only see the given rows. A missing key or a
        ' Nothing table gives False or "" with no exception.
        Assert.False(comunes.ValidaMateriasExcepciones_DERECHO_2019(materias, "431"))
        Assert.False(comunes.ValidaMateriasExcepciones_DERECHO_2019(Nothing, "430"))
        Assert.Equal("", comunes.Busca_Nombre_Materia(materias, "431"))
        Assert.Equal("", comunes.Busca_Nombre_Materia(Nothing, "430"))
    End Sub

    ''' <summary>
    ''' For ECO, six partials need four SDs and three need two. DER under plan 2019 passes with one
    ''' SD but not with none, and plan 2016 refuses one SD.
    ''' </summary>
    <Theory>
    <InlineData(3, 0, 2019, DER, False)>
    <InlineData(3, 1, 2016, DER, False)>
    <InlineData(6, 4, 2019, ECO, True)>
    <InlineData(6, 3, 2019, ECO, False)>
    <InlineData(3, 2, 2019, ECO, True)>
    <InlineData(3, 1, 2019, ECO, False)>
    Public Sub Validar_No_SD_x_No_Parciales(parciales As Short, sds As Short, plan As Short, facultad As String, esperado As Boolean)
        Assert.Equal(esperado, comunes.Validar_No_SD_x_No_Parciales(parciales, sds, plan, facultad))
    End Sub
End Class
