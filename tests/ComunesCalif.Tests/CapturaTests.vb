Imports TE = ComunesCalif.Comunes.TIPOSEXAMEN_MEDICINA
Imports HP = ComunesCalif.Comunes.HAY_PARCIALES

Public Class CapturaTests
    Inherits ConCultura

    ''' <summary>
    ''' Builds a partial-capture table of student, exam type, partial number and grade, where each
    ''' argument is one row.
    ''' </summary>
    Private Shared Function P(ParamArray filas() As IList) As DataTable
        Return Tabla("clave_unica,clave_tipo_examen,numero_parcial,calificacion", filas)
    End Function

    ''' <summary>
    ''' One-column table of the group's student keys; with no arguments the group is empty.
    ''' </summary>
    Private Shared Function Alumnos(ParamArray claves() As String) As DataTable
        Return Columna("clave_unica", claves)
    End Function

    Private Shared Function Kardex(ParamArray filas() As IList) As DataTable
        Return Tabla("clave_unica,cve_plan_estudios,cve_carrera,generacion,clave_materia,clave_tipo_examen,calificacion,id_modalidad_sd", filas)
    End Function

    ''' <summary>
    ''' One kardex row for alumno (student "1" by default) in subject "401" with fixed plan values;
    ''' tipo is the exam type and modalidad the SD modality id.
    ''' </summary>
    Private Shared Function K(tipo As Integer, calificacion As String, modalidad As Integer, Optional alumno As String = "1") As IList
        Return New Object() {alumno, 2019, "001", 2020, "401", tipo, calificacion, modalidad}
    End Function

    ' J37: a group whose students all have their partials is complete.
    <Fact>
    Public Sub J37_ParcialesCompletos()
        ' Only exam-type 8 rows count as partial captures here, and SD counts as captured, so both
        ' students have partials 1 and 2.
        Dim parciales = P({"1", 8, 1, "8"}, {"1", 8, 2, "7"}, {"2", 8, 1, "9"}, {"2", 8, 2, "SD"})
        Assert.Equal(HP.COMPLETOS, comunes.Regresa_HayParciales(Conjunto(Alumnos("1", "2"), parciales), 2))
        Assert.Equal("", comunes.Checar_Numero_Parciales_Completos(parciales, Alumnos("1", "2"), 2, False, Nothing, False))
        Assert.Equal("", comunes.tieneCalificacionesCapturadasdeParcialesNoPonderados(parciales, New ArrayList From {1, 2}))
    End Sub

    <Fact>
    Public Sub Regresa_HayParciales()
        ' Student 1's partial 2 is stored under exam type 1, so it is not counted and the group is
        ' INCOMPLETOS. A group with the unknown student 3, or with no students, gives NO_HAY.
        Dim parciales = P({"1", 8, 1, "8"}, {"1", 1, 2, "7"}, {"2", 8, 1, "9"}, {"2", 8, 2, "9"})
        Assert.Equal(HP.INCOMPLETOS, comunes.Regresa_HayParciales(Conjunto(Alumnos("1", "2"), parciales), 2))
        Assert.Equal(HP.NO_HAY, comunes.Regresa_HayParciales(Conjunto(Alumnos("3", "2"), parciales), 2))
        Assert.Equal(HP.NO_HAY, comunes.Regresa_HayParciales(Conjunto(Alumnos(), parciales), 2))
    End Sub

    ''' <summary>
    ''' Runs either checker variant on the same two-student group expecting 2 partials, so the
    ''' theory shows both report alike.
    ''' </summary>
    Private Function Checar(segunda As Boolean, p As DataTable, web As Boolean, ByRef mas As Boolean, ByRef menos As ArrayList) As String
        If segunda Then Return comunes.Checar_Numero_Parciales_Completos2(p, Alumnos("1", "2"), 2, mas, menos, web)
        Return comunes.Checar_Numero_Parciales_Completos(p, Alumnos("1", "2"), 2, mas, menos, web)
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Checar_Numero_Parciales_Completos(segunda As Boolean)
        Dim mas As Boolean, menos As ArrayList = Nothing
        ' The blank grade " " makes student 1 miss partial 2, while student 2's extra partial 3 is
        ' null and not counted, so only "1" lands in menos.
        Dim corto = P({"1", 8, 1, "8"}, {"1", 8, 2, " "}, {"2", 8, 1, "9"}, {"2", 8, 2, "9"}, {"2", 8, 3, DBNull.Value})
        ' Off the web the message adds a question about computing the average anyway; the web
        ' variant returns only the first sentence.
        Assert.EndsWith("PARCIALES." & vbCrLf & vbCrLf & "¿ Desea, aún así, calcular el PROMEDIO ?", Checar(segunda, corto, False, mas, menos))
        Assert.Equal(New ArrayList From {"1"}, menos)
        Assert.Equal("Existen Alumnos que NO tienen TODOS los PARCIALES.", Checar(segunda, corto, True, mas, menos))
        ' Student 1 has three partials where 2 are expected, which gives an error message and sets
        ' mas True.
        Dim largo = P({"1", 8, 1, "8"}, {"1", 8, 2, "8"}, {"1", 8, 3, "8"}, {"2", 8, 1, "9"}, {"2", 8, 2, "9"})
        Assert.Equal("Existen errores.", Checar(segunda, largo, True, mas, menos))
        Assert.True(mas)
        ' A table without the partial columns makes the checker catch the exception and return its
        ' text.
        Assert.StartsWith("Ocurrió una excepción", Checar(segunda, Alumnos("1"), True, mas, menos))
    End Sub

    <Fact>
    Public Sub Checar_Numero_Parciales_CompletosXParcialesPonderados()
        Dim menos As ArrayList = Nothing
        ' Counts per partial come pre-aggregated as numero_parcial and capturados for a group of
        ' three. The return stays empty, while menos receives one message naming only partial 2.
        Assert.Equal("", comunes.Checar_Numero_Parciales_CompletosXParcialesPonderados(Tabla("numero_parcial,capturados", {1, 2}, {2, 1}), Alumnos("1", "2", "3"), False, menos, New ArrayList From {1, 2}, 1))
        Assert.Equal(New ArrayList From {"Es necesario tener capturados todas las calificaciones del parcial: 2"}, menos)
    End Sub

    <Fact>
    Public Sub Checar_Numero_Parciales_CompletosXParcialesPonderados2()
        Dim mas As Boolean, menos As ArrayList = Nothing, buscar As New ArrayList From {1, 2}
        ' buscar lists weighted partials 1 and 2, the only ones the check expects.
        Dim checar = Function(p As DataTable) comunes.Checar_Numero_Parciales_CompletosXParcialesPonderados2(p, Alumnos("1", "2"), 2, mas, menos, True, buscar)
        ' Student 2 lacks partial 2, so that student's key goes into menos.
        Assert.Equal("Existen Alumnos que NO tienen TODOS los PARCIALES.", checar(P({"1", 8, 1, "8"}, {"1", 8, 2, "8"}, {"2", 8, 1, "9"})))
        Assert.Equal(New ArrayList From {"2"}, menos)
        ' A duplicate partial 2 for student 1 still returns "" but sets mas.
        Assert.Equal("", checar(P({"1", 8, 1, "8"}, {"1", 8, 2, "8"}, {"1", 8, 2, "7"}, {"2", 8, 1, "9"}, {"2", 8, 2, "9"})))
        Assert.True(mas)
        ' A capture of partial 3, outside buscar, yields the message about grades of other
        ' partials.
        Assert.StartsWith("Existen Alumnos Con Calificaciones de Parciales", checar(P({"1", 8, 3, "8"})))
    End Sub

    <Fact>
    Public Sub tieneCalificacionesCapturadasdeParcialesNoPonderados()
        ' A type 1 row, or a type 8 row with an empty grade, gives a non-empty message; a table
        ' with no rows gives "".
        Dim revisa = Function(p As DataTable) comunes.tieneCalificacionesCapturadasdeParcialesNoPonderados(p, New ArrayList From {1, 2})
        Assert.NotEqual("", revisa(P({"1", 1, 1, "8"})))
        Assert.NotEqual("", revisa(P({"1", 8, 1, ""})))
        Assert.Equal("", revisa(P()))
    End Sub

    ' J38: a student's partials are counted by kind and the numbers summed.
    <Fact>
    Public Sub J38_CuentaYSumaParciales()
        Dim suma As Double, leidas, literales As Short
        ' For student 1 only type 8 rows count: 8 + 7 = 15, three partials read and one literal
        ' (NP). Student 2's row and the type 1 row are skipped.
        comunes.Busca_DatosParciales_DERECHOxClaveUnica(P({"1", 8, 1, "8"}, {"1", 8, 2, "NP"}, {"1", 8, 3, "7"}, {"2", 8, 1, "9"}, {"1", 1, 1, "6"}), "1", suma, leidas, literales)
        Assert.Equal(15.0, suma)
        Assert.Equal({3S, 1S}, {leidas, literales})
        ' The outputs are ByRef accumulators and are not reset. The second call adds 9 to 15 for
        ' 24, and leidas rises from 3 to 5 because the null partial 4 is counted as read.
        comunes.Busca_DatosParciales_DERECHOxClaveUnica(P({"1", 8, 4, DBNull.Value}, {"1", 8, 5, "9"}), "1", suma, leidas, literales)
        Assert.Equal(24.0, suma)
        Assert.Equal({5S, 1S}, {leidas, literales})
    End Sub

    <Fact>
    Public Sub Busca_DatosParciales_para_Titulo_MEDICINA()
        Dim parciales = P({"1", 8, 3, DBNull.Value}, {"1", 8, 1, "8"}, {"1", 8, 2, "SD"}, {"2", 8, 1, "9"})
        ' suma starts at 1 to show what each call adds to it.
        Dim suma As Double = 1, leidas, literales As Short
        ' Up to PARCIAL2 nothing is added. Up to PARCIAL3 the sum becomes 9 (1 + 8), with three
        ' partials read, the null one included, and SD as the one literal.
        comunes.Busca_DatosParciales_para_Titulo_MEDICINAxClaveUnica(parciales, "1", TE.PARCIAL2, suma, leidas, literales)
        Assert.Equal(1.0, suma)
        comunes.Busca_DatosParciales_para_Titulo_MEDICINAxClaveUnica(parciales, "1", TE.PARCIAL3, suma, leidas, literales)
        Assert.Equal(9.0, suma)
        Assert.Equal({3S, 1S}, {leidas, literales})
    End Sub

    <Fact>
    Public Sub Acumula_Tipo_Calificacion()
        Dim lit, num, err As Short, suma As Double
        ' Each call returns the numeric value to add and bumps one counter. 8.5 is the only
        ' numeric grade; of the other seven, two count as literals and five as errors.
        For Each c In {"8.5", "NP", "sd", "NA", "ac", "nada", " ", "x"}
            suma += comunes.Acumula_Tipo_Calificacion(c, lit, num, err)
        Next
        Assert.Equal(8.5, suma)
        Assert.Equal({2S, 1S, 5S}, {lit, num, err})
    End Sub

    ' Weighted cases keep the raw sum apart; Medicina only counts.
    <Fact>
    Public Sub Contadores_SD_Suma_Calificacion()
        Dim filas = Tabla("numero_parcial,calificacion", {1, "8"}, {2, "SD"}, {3, "7"}, {4, "NP"}, {5, " "})
        ' Partials 1 and 3 carry a weighting of 30 with es_fraccion 0.
        Dim pond = Conjunto(Tabla("id,numero_parcial,ponderacion,es_fraccion", {1, 1, 30, 0}, {1, 3, 30, 0}))
        ' Runs one faculty and case over all five rows and returns the count, SD count, rounded
        ' sum and unweighted sum. Rounding to 6 places strips floating noise from the weighted
        ' products.
        Dim cuenta = Function(facultad As String, caso As Comunes.CASOS_PONDERACION) As Double()
                         Dim c, sds As Short, suma, sinPond As Double
                         For Each fila As DataRow In filas.Rows
                             comunes.Contadores_SD_Suma_Calificacion(fila, facultad, pond, 5, c, sds, suma, caso, sinPond)
                         Next
                         Return {c, sds, Math.Round(suma, 6), sinPond}
                     End Function
        ' Each case counts four non-blank rows and one SD. Plain capture sums 8 + 7 = 15. With
        ' weighting, the sum is 8 × 30/100 + 7 × 30/100 = 2.4 + 2.1 = 4.5, and the raw 15 goes to
        ' the unweighted total. MED counts rows but sums nothing.
        Assert.Equal({4, 1, 15, 0.0}, cuenta(ECO, Comunes.CASOS_PONDERACION.CAPTURA_O))
        Assert.Equal({4, 1, 4.5, 15}, cuenta(ECO, Comunes.CASOS_PONDERACION.USAR_PONDERACION))
        Assert.Equal({4, 1, 0, 0.0}, cuenta(MED, Comunes.CASOS_PONDERACION.CAPTURA_O))
        Dim n, s As Short, sm As Double
        For Each fila As DataRow In filas.Rows
            ' The Derecho counter puts both SD and NP into its second total, giving 2, with the
            ' same sum of 15.
            comunes.Contadores_SD_Suma_Calificacion_DERECHO(fila, n, s, sm)
        Next
        Assert.Equal({4.0, 2.0, 15.0}, {n, s, sm})
    End Sub

    <Fact>
    Public Sub Busca_Faltas_Calificaciones_ParcialesxClaveUnica2()
        ' Student 1 has type 8 partials 1 (grade 8, 2 absences) and 2 (NP, 0 absences), plus a
        ' type 1 row that stays out of the filled row.
        Dim parciales = Tabla("clave_tipo_examen,clave_unica,numero_parcial,calificacion,numero_faltas", {8, "1", 1, "8", 2}, {8, "1", 2, "NP", 0}, {8, "2", 1, "9", 1}, {1, "1", 1, "7", 0})
        For Each facultad In {DER, ECO}
            Dim renglon = Tabla("parcial_1,faltas_parcial_1,parcial_2,faltas_parcial_2").NewRow
            Dim existen = False, suma = 0.0, leidas As Short = 0, literales As Short = 0
            ' Both faculties fill the grade and absence columns the same way, but only DER
            ' accumulates: sum 8, two partials read, one literal. ECO leaves the counters at 0.
            comunes.Busca_Faltas_Calificaciones_ParcialesxClaveUnica2(parciales, "1", renglon, TE.PARCIAL2, existen, suma, leidas, literales, facultad, False, False, "", 2019, "001")
            Assert.Equal({"8", "2", "NP", "0"}, renglon.ItemArray)
            Assert.True(existen)
            Assert.Equal(If(facultad = DER, {8.0, 2, 1}, {0.0, 0, 0}), {suma, leidas, literales})
        Next
        ' A row lacking the partial 2 columns still gets partial 1 filled before the error text is
        ' set.
        Dim corto = Tabla("parcial_1,faltas_parcial_1").NewRow, e = ""
        comunes.Busca_Faltas_Calificaciones_ParcialesxClaveUnica2(parciales, "1", corto, TE.PARCIAL2, False, 0, 0, 0, ECO, False, False, e, 2019, "001")
        Assert.Equal("Error al buscar calificaciones", e)
        Assert.Equal("8", corto(0))
        ' A partial not yet graded (null) counts as blank and the later partials still fill.
        Dim nulo = Tabla("clave_tipo_examen,clave_unica,numero_parcial,calificacion,numero_faltas", {8, "1", 1, DBNull.Value, 0}, {8, "1", 2, "7", 1})
        Dim fila = Tabla("parcial_1,faltas_parcial_1,parcial_2,faltas_parcial_2").NewRow, s = 0.0, n As Short = 0
        e = ""
        comunes.Busca_Faltas_Calificaciones_ParcialesxClaveUnica2(nulo, "1", fila, TE.PARCIAL2, False, s, n, 0, DER, False, False, e, 2019, "001")
        Assert.Equal({"", 7.0, 2S}, {e, s, n})
        Assert.Equal("7", fila(2))
    End Sub

    ''' <summary>
    ''' Runs ValidaCasosOrdinario_DERECHO2 against 3 expected partials and a one-row kardex table,
    ''' then returns both rows. Index 0 is the grade row (ordinario, reg_adm); index 1 is the
    ''' separate row the web path writes its RA into.
    ''' </summary>
    Private Function Ordinario(leidas As Short, ordinario_ As Boolean, lit As Short, suma As Double, cal As String, modalidad As Object, facultad As String, grado As Char, web As Boolean) As DataRow()
        Dim t = Tabla("ordinario,reg_adm")
        Dim filas = {t.NewRow, t.NewRow}
        comunes.ValidaCasosOrdinario_DERECHO2(leidas, 3, ordinario_, lit, suma, Tabla("calificacion,id_modalidad_sd", {cal, modalidad}).Rows(0), facultad, grado, web, filas(0), filas(1), 2019, "001")
        Return filas
    End Function

    ''' <summary>
    ''' Same two-row layout, filled by CasoFinal_Busca_Calificaciones_DERECHO.
    ''' </summary>
    Private Function Final(leidas As Short, lit As Short, suma As Double, web As Boolean) As DataRow()
        Dim t = Tabla("ordinario,reg_adm")
        Dim filas = {t.NewRow, t.NewRow}
        comunes.CasoFinal_Busca_Calificaciones_DERECHO(leidas, 3, lit, suma, web, filas(0), filas(1), 2019)
        Return filas
    End Function

    ' J39: a Derecho ordinary row is filled from the kardex grade and the summed partials.
    <Fact>
    Public Sub J39_LlenaRenglonDerecho()
        ' With all three partials read in the ordinary case, the kardex 8 with modality 1 is
        ' copied with RA "EO". In the final case, three partials summing 16 give SD with "EE".
        Assert.Equal({"8", "EO"}, Ordinario(3, True, 0, 20, "8", 1, DER, "L"c, False)(0).ItemArray)
        Assert.Equal({"SD", "EE"}, Final(3, 0, 16, False)(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ValidaCasosOrdinario_DERECHO2_KardexSD()
        ' Complete partials with an SD kardex grade of modality 2 leave the grade empty and the RA
        ' null. With only two of three partials read, the row becomes SD with "EE".
        Dim r = Ordinario(3, True, 0, 20, "SD", 2, DER, "L"c, False)
        Assert.Equal({"", DBNull.Value, ""}, {r(0)(0), r(0)(1), r(1)(1)})
        r = Ordinario(2, False, 0, 16, "SD", 2, DER, "L"c, False)
        Assert.Equal({"SD", "EE", DBNull.Value}, {r(0)(0), r(0)(1), r(1)(1)})
        ' Web: the RA goes to the RA row; with no modality it is the grade's own.
        r = Ordinario(2, False, 0, 16, "SD", DBNull.Value, DER, "L"c, True)
        Assert.Equal({"SD", DBNull.Value, "RM"}, {r(0)(0), r(0)(1), r(1)(0)})
    End Sub

    ' A kardex row with no SD modality gives the RA of the grade alone.
    <Fact>
    Public Sub ValidaCasosOrdinario_DERECHO2_SinModalidad()
        Dim t = Tabla("ordinario,reg_adm")
        Dim renglon = t.NewRow
        comunes.ValidaCasosOrdinario_DERECHO2(3, 3, True, 0, 20, Tabla("calificacion,id_modalidad_sd", {"8", DBNull.Value}).Rows(0), DER, "L"c, False, renglon, t.NewRow, 2019, "001")
        Assert.Equal({"8", "EO"}, renglon.ItemArray)
    End Sub

    <Theory>
    <InlineData(DER, "L"c, False, 0, 16, "SD", "EE")>
    <InlineData(DER, "L"c, False, 2, 16, "SD", "RM")>
    <InlineData(DER, "L"c, True, 1, 10, "SD", "ET")>
    <InlineData(DER, "M"c, False, 0, 16, Nothing, Nothing)>
    <InlineData(MED, "M"c, False, 0, 20, "SD", "EO")>
    <InlineData(ECO, "L"c, False, 0, 16, "SD", Nothing)>
    Public Sub ValidaCasosOrdinario_DERECHO2_Incompletos(facultad As String, grado As Char, web As Boolean, lit As Short, suma As Double, calificacion As String, RA As String)
        ' Two of three partials are read in every case. DER level L gives SD with EE, or RM with
        ' two literals; on the web, one literal and a sum of 10 put ET in the second row. DER
        ' level M and ECO's RA stay null, while MED level M gives SD with EO.
        Dim r = Ordinario(2, True, lit, suma, "8", 1, facultad, grado, web)
        Assert.Equal(If(calificacion, DBNull.Value), r(0)(0))
        Assert.Equal(If(RA, DBNull.Value), If(web, r(1)(0), r(0)(1)))
    End Sub

    <Fact>
    Public Sub CasoFinal_Busca_Calificaciones_DERECHO()
        ' On the web SD goes to the grade row and ET to the second, and with two literals the RA
        ' is RM. A sum of 20 over three partials, or only two partials read, leaves the row empty.
        Dim r = Final(3, 0, 10, True)
        Assert.Equal({"SD", "ET"}, {r(0)(0), r(1)(0)})
        Assert.Equal("RM", Final(3, 2, 10, False)(0)(1))
        Assert.Equal({DBNull.Value, DBNull.Value}, Final(3, 0, 20, False)(0).ItemArray)
        Assert.Equal({DBNull.Value, DBNull.Value}, Final(2, 0, 10, False)(0).ItemArray)
    End Sub

    ' J40: a student is shown for extra or title capture when the ordinary sends them there.
    <Fact>
    Public Sub J40_AlumnosParaExtraYTitulo()
        Dim existen, mostrar As Boolean
        ' An ordinary 5.5 in ECO returns no grade but marks the student to be shown.
        Assert.Equal("", comunes.Busca_Calif_Kardex_Extra_ClaveUnica(Kardex(K(1, "5.5", 0)), existen, mostrar, 0, 3, ECO, 3, 0, New ArrayList From {"401"}, "", "1", 2019, "001", 2020))
        Assert.True(mostrar)
        Titulo(Kardex(K(1, "4", 0)), ECO, Nothing, mostrar, existen)
        Assert.True(mostrar)
    End Sub

    <Theory>
    <InlineData(ECO, 1, "8", 0, "", False, False)>
    <InlineData(ECO, 2, "7", 0, "7", True, True)>
    <InlineData(CAR, 1, "8", 2, "", True, True)>
    <InlineData(ENF, 2, "8", 2, "8", True, True)>
    <InlineData(HUA, 1, "8", 2, "", False, True)>
    <InlineData(MED, 3, "8", 2, "", False, True)>
    Public Sub Busca_Calif_Kardex_Extra_ClaveUnica(facultad As String, tipo As Integer, calificacion As String, modalidad As Integer, valor As String, existen As Boolean, mostrar As Boolean)
        Dim ex, mo As Boolean, err = ""
        ' Student 2's failing row is present every time but never affects student 1. In ECO an
        ' ordinary 8 hides the student and an extra 7 returns its grade. CAR with a type 1,
        ' modality 2 row sets both flags without a grade, ENF returns the extra 8, and HUA or MED
        ' only mark the student to be shown.
        Assert.Equal(valor, comunes.Busca_Calif_Kardex_Extra_ClaveUnica(Kardex(K(tipo, calificacion, modalidad), K(1, "5", 0, "2")), ex, mo, 0, 3, facultad, 3, 0, New ArrayList From {"401"}, err, "1", 2019, "001", 2020))
        Assert.Equal({existen, mostrar, ""}, {ex, mo, err})
    End Sub

    <Fact>
    Public Sub Busca_Calif_Kardex_Extra_ClaveUnica_SinClaves()
        Dim err = ""
        ' A Nothing list of subject keys is reported through err rather than thrown.
        comunes.Busca_Calif_Kardex_Extra_ClaveUnica(Kardex(K(1, "5", 0)), False, False, 0, 3, ECO, 3, 0, Nothing, err, "1", 2019, "001", 2020)
        Assert.Equal("Error al buscar calificaciones.", err)
    End Sub

    ''' <summary>
    ''' Resets both flags, then asks for PARCIAL3 as teacher "R1" with a fresh titulo/cambio_sinodal
    ''' row, which the call fills and returns.
    ''' </summary>
    Private Function Titulo(kardex As DataTable, facultad As String, cambios As DataTable, ByRef mostrar As Boolean, ByRef existen As Boolean) As DataRow
        mostrar = False : existen = False
        Return comunes.Busca_Calificaciones_Titulo_KardexClaveUnica2(kardex, TE.PARCIAL3, existen, mostrar, 0, 3, facultad, 3, 0, cambios, False, "R1", New ArrayList From {"401"}, "", "1", 2019, "001", 2020, Tabla("titulo,cambio_sinodal").NewRow, False, "2019", "001")
    End Function

    ' A passed extra hides the student; another examiner gives CS.
    <Fact>
    Public Sub Busca_Calificaciones_Titulo_KardexClaveUnica2()
        Dim mostrar, existen As Boolean
        ' An ordinary 4 followed by a passed extra 8 hides the student; in ENF an ordinary 8 with
        ' modality 3 still shows them.
        Titulo(Kardex(K(1, "4", 0), K(2, "8", 0)), ECO, Nothing, mostrar, existen)
        Assert.False(mostrar)
        Titulo(Kardex(K(1, "8", 3)), ENF, Nothing, mostrar, existen)
        Assert.True(mostrar)
        ' A title grade 9 fills titulo and sets existen. When the change table authorizes R2 for
        ' the student, titulo becomes "CS" with cambio_sinodal "SI". An authorization for R1
        ' itself only marks "SI".
        Assert.Equal({"9", DBNull.Value}, Titulo(Kardex(K(3, "9", 0)), ECO, Nothing, mostrar, existen).ItemArray)
        Assert.True(existen)
        Assert.Equal({"CS", "SI"}, Titulo(Kardex(K(3, "9", 0)), ECO, Tabla("clave_unica,rpe_profesor_autorizado", {"1", "R2"}), mostrar, existen).ItemArray)
        Assert.Equal({DBNull.Value, "SI"}, Titulo(Kardex(K(1, "8", 0)), ECO, Tabla("clave_unica,rpe_profesor_autorizado", {"1", "R1"}), mostrar, existen).ItemArray)
        Assert.True(mostrar)
    End Sub

    ' J41: the previous grade of a student comes from the PO corrections (index 1).
    <Fact>
    Public Sub J41_Regresa_Calificacion_AnteriorLCorrecciones_LeePO()
        ' correcciones holds three lists, and the general lookup reads the CORRECIONES entries of
        ' the list at index 1.
        Dim correcciones As New ArrayList From {New ArrayList, New ArrayList From {New Comunes.CORRECIONES("123456", "8.0", "EO")}, New ArrayList}
        Assert.Equal("8.0", comunes.Regresa_Calificacion_AnteriorLCorrecciones(correcciones, "123456"))
    End Sub

    <Fact>
    Public Sub Regresa_Calificacion_AnteriorLCorrecciones_OtrosCasos()
        Dim pp As New ArrayList From {New Comunes.CORRECIONES("1", "7", "EO"), New Comunes.CORRECIONES("123456", " 6.5 ", "EE")}
        Dim correcciones As New ArrayList From {pp, New ArrayList, New ArrayList}
        Dim indice As Short
        ' The Derecho lookup reads the list at index 0, trims the grade (" 6.5 " gives "6.5") and
        ' sets indice to the entry's position, 1. A missing key gives "-1" for both.
        Dim derecho = Function(clave As String) comunes.Regresa_Calificacion_AnteriorLCorreccionesDerecho(correcciones, clave, indice)
        Assert.Equal({"6.5", "1"}, {derecho("123456"), CStr(indice)})
        Assert.Equal({"-1", "-1"}, {derecho("9"), CStr(indice)})
        ' The general lookup ignores index 0, so with index 1 empty the same key gives "-1", as
        ' does a Nothing list.
        Assert.Equal("-1", comunes.Regresa_Calificacion_AnteriorLCorrecciones(correcciones, "123456"))
        Assert.Equal("-1", comunes.Regresa_Calificacion_AnteriorLCorrecciones(Nothing, "123456"))
    End Sub

    ' J42: the social-service level comes from the first row; none found gives -1.
    <Fact>
    Public Sub J42_NivelServicioSocial()
        Dim nivel As Short
        ' Only the first row counts (3, not the 4 after it); an empty table returns False and sets
        ' nivel to -1.
        Assert.True(comunes.Regresa_NivelServicioSocial(Tabla("nivel", {3}, {4}), nivel))
        Assert.Equal(3S, nivel)
        Assert.False(comunes.Regresa_NivelServicioSocial(Tabla("nivel"), nivel))
        Assert.Equal(-1S, nivel)
    End Sub
End Class
