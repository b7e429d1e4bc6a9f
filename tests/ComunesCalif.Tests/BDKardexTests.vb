''' <summary>
''' Checks the kardex lookups against a seeded database: which subject keys to search, revalidated
''' subjects and their acts, a student's kardex rows and the rules read from them, laboratory
''' grades, plan subjects, English keys, and the data gathered for a kardex row. Each test seeds
''' rows through the base class helpers and calls the library through small wrappers that fix cycle,
''' period, group and teacher. Results are compared as comma-joined text. Failures are expected as
''' Nothing or an empty list, with the reason in the ByRef error string.
''' </summary>
<Collection("BD")>
Public Class BDKardexTests
    Inherits BDPrueba

    Public Sub New(s As ServidorSql)
        MyBase.New(s)
    End Sub

    ''' <summary>
    ''' Lets student 1 revalidate 2001 when enrolled in 1001. Several tests reuse this row.
    ''' </summary>
    Private Const REVALIDA = "INSERT INTO Revalidaciones (clave_unica, clave_materia_inscribir, clave_materia_revalidada) VALUES (1, 1001, 2001)"

    Private Function Claves(Optional carrera As String = "020", Optional facultad As String = ECO) As String
        ' Only the career and the faculty vary; the returned list is joined into text.
        Return Texto(comunes.Regresa_ListaClaves_Buscar_Kardex(MAT, GPO, CICLO, PER, cad, carrera, facultad))
    End Function

    ' J12: the enrolled key, the revalidated one and the one authorised for a failed subject.
    <Fact>
    Public Sub J12_ClavesABuscarEnKardex()
        ' Besides the enrolled key and the revalidation, a failed kardex grade from the previous
        ' cycle and an authorisation linking 1001 to 3001 are seeded. ECO expects all three keys,
        ' MED drops 3001, and career 019 keeps only 1001.
        Sembrar(Inscrito(1), Captura(1, MAT, 1, 8, "8"), REVALIDA, Kardex(1, MAT, "2023-2024", "S1", 1, "5.0", "R"),
                "INSERT INTO MateriasxPlanEstudio VALUES (1001, '020', 2005, 3)", "INSERT INTO Autorizaciones VALUES (1, 1001, 1, 3001, NULL)")
        Assert.Equal("1001,2001,3001", Claves())
        Assert.Equal("1001,2001", Claves(facultad:=MED))
        Assert.Equal("1001", Claves(carrera:="019"))
    End Sub

    <Fact>
    Public Sub ClavesKardex_GrupoSinCalificaciones()
        Sembrar(Inscrito(1), REVALIDA)
        ' With no captured grades, only the enrolled key is expected even though the revalidation
        ' row exists.
        Assert.Equal("1001", Claves())
    End Sub

    Private Function Revalidadas2(ByRef [error] As String, ByRef fechas As String, tipo As Short, usaMes As Boolean, mes As Short, Optional materia As String = MAT) As String
        ' Placeholder values let the test see whether the call overwrote the three ByRef outputs;
        ' they survive when nothing is found.
        Dim acta = "fa", entrega = "fe", numero = "ac"
        Dim l = comunes.Regresa_Lista_Materias_Revalidadas2(materia, GPO, cad, [error], CICLO, PER, 2005, "020", RPE, tipo, acta, entrega, numero, usaMes, mes)
        ' Joining the three outputs with spaces lets one assertion check them all.
        fechas = acta & " " & entrega & " " & numero
        Return Texto(l)
    End Function

    Private Function Revalidadas3(ByRef [error] As String) As String
        Return Texto(comunes.Regresa_Lista_Materias_Revalidadas3(MAT, GPO, cad, [error], CICLO, PER, 2005, "020", RPE, 1, "", "", "", "2005", "020", "1", 2020))
    End Function

    ' J13: the revalidated subject and the act of its kardex grade in this cycle.
    <Fact>
    Public Sub J13_RevalidadasConActa()
        ' The kardex row for 2001 in the current cycle carries the act date, the act number A-17
        ' and the delivery date.
        Sembrar(Inscrito(1), REVALIDA,
                "INSERT INTO Kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, clave_tipo_examen, calificacion, estado_materia, fecha_acta, numero_acta, fecha_entrega_calificaciones) " &
                "VALUES (1, '020', 2005, 2020, 2001, '2024-2025', 'S1', 1, '9.0', 'A', '2024-12-10 00:00:00', 'A-17', '2024-12-12 00:00:00')")
        Dim e = "", fechas = ""
        Assert.Equal("2001", Revalidadas2(e, fechas, 1, False, 0))
        Assert.Equal("10/12/2024 12/12/2024 A-17", fechas)
        Assert.Equal("2001", Revalidadas3(e))
        Assert.Equal("2001", Texto(comunes.Regresa_Lista_Materias_Revalidadas_F(Nothing, "1", MAT, GPO, cad, CICLO, PER, 2005, "020", 5001, 1, "2005", "020", 2020)))
        Dim acta = "", entrega = "", numero = "", cerrar = False, salir As Short = 0
        ' The kardex index lookup fills the same act date, delivery date and number, and leaves
        ' `cerrar` False on success.
        comunes.Regresa_FechaxIndice_tabla(Comunes.TABLAS.KARDEX, Nothing, MAT, 9, True, True, acta, entrega, 0, GPO, cad, CICLO, PER, 2005, "020", RPE, numero, e, cerrar, salir)
        Assert.Equal("10/12/2024 12/12/2024 A-17", acta & " " & entrega & " " & numero)
        Assert.False(cerrar)
        Assert.Equal("", e)
    End Sub

    ' J13 with usaMes: the act comes from the exam registration of that month only.
    <Fact>
    Public Sub Revalidadas2_PorMesDeRegularizacion()
        ' The exam registration for 2001 is in month 6 and carries act R-3.
        Sembrar(Inscrito(1), REVALIDA,
                "INSERT INTO AlumnosExamenes (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, clave_tipo_examen, mesregularizacion, numero_acta, fecha_acta, fecha_entrega_calificaciones) " &
                "VALUES (1, 2001, 1, '2024-2025', 'S1', 4, 6, 'R-3', '2025-06-10 00:00:00', '2025-06-11 00:00:00')")
        Dim e = "", fechas = ""
        Assert.Equal("2001", Revalidadas2(e, fechas, 4, True, 6))
        Assert.Equal("10/06/2025 11/06/2025 R-3", fechas)
        ' Month 7 matches no registration: the key is still listed, the placeholders stay "fa fe
        ' ac" and no error is set.
        Assert.Equal("2001", Revalidadas2(e, fechas, 4, True, 7))
        Assert.Equal("fa fe ac", fechas)
        Assert.Equal("", e)
    End Sub

    ' Without a kardex act the group lookup finds nothing; the student lookup still lists it.
    <Fact>
    Public Sub Revalidadas_SinActaEnKardex()
        Sembrar(Inscrito(1), REVALIDA)
        Dim e = "", fechas = ""
        ' Without a kardex act, the group lookup returns an empty list and no error.
        Assert.Equal("", Revalidadas2(e, fechas, 1, False, 0))
        Assert.Equal("2001", Revalidadas3(e))
        Assert.Equal("", e)
    End Sub

    ' A -1 first cell (or a key the server cannot convert) is an error: empty list and a message.
    <Fact>
    Public Sub Revalidadas_ErrorDeBaseDeDatos()
        ' The kardex row for 2001 has exam type -1 with an empty grade and state. Each lookup is
        ' expected to return an empty list with the same exception message.
        Sembrar(Inscrito(1), REVALIDA, Kardex(1, "2001", CICLO, PER, -1, "", ""))
        Dim e = "", fechas = ""
        Assert.Equal("", Revalidadas2(e, fechas, 1, False, 0))
        Assert.Equal("Ocurrió una excepción al buscar la Materia", e)
        e = ""
        Assert.Equal("", Revalidadas3(e))
        Assert.Equal("Ocurrió una excepción al buscar la Materia", e)
        e = ""
        Assert.Equal("", Revalidadas2(e, fechas, 1, False, 0, "abc"))
        Assert.Equal("Ocurrió una excepción al buscar la Materia", e)
        Dim acta = "", entrega = "", numero = "", cerrar = False, salir As Short = 0
        e = ""
        ' On this data the index lookup is expected to set `cerrar` True and `salir` to 1.
        comunes.Regresa_FechaxIndice_tabla(Comunes.TABLAS.KARDEX, Nothing, MAT, 1, True, False, acta, entrega, 0, GPO, cad, CICLO, PER, 2005, "020", RPE, numero, e, cerrar, salir)
        Assert.True(cerrar)
        Assert.Equal(1S, salir)
    End Sub

    Private Function Revalidadas(modalidad As Short, mismoPlan As Short, lista_rev As ArrayList, ByRef e As String, Optional cu As String = "1") As ArrayList
        Return comunes.Regresa_Lista_Materias_Revalidadas(cu, MAT, GPO, cad, e, CICLO, PER, "020", modalidad, mismoPlan, 2020, 2005, "2005", lista_rev)
    End Function

    ' J14: recognised (5) from the same plan; exempted (6) adds other-plan subjects unless chosen as option.
    <Fact>
    Public Sub J14_RevalidadasPorModalidad()
        ' Student 1 is enrolled in 1001 and 2006. Modality 5 rows cover 2001 and 2002. Modality 6
        ' rows cover 2003 (last value 2005) and 2004 and 2007 (last value 1999, fifth value 2005
        ' or 2006).
        Sembrar(Inscrito(1), Inscrito(1, "2006"),
                "INSERT INTO Revalidaciones VALUES (1, 1001, 2001, NULL, NULL, 5, 2005)",
                "INSERT INTO Revalidaciones VALUES (1, 1001, 2002, NULL, NULL, 5, 2005)",
                "INSERT INTO Revalidaciones VALUES (1, 1001, 2003, NULL, NULL, 6, 2005)",
                "INSERT INTO Revalidaciones VALUES (1, 1001, 2004, NULL, 2005, 6, 1999)",
                "INSERT INTO Revalidaciones VALUES (1, 1001, 2007, NULL, 2006, 6, 1999)")
        Dim e = "", rev As New ArrayList
        ' Modality 5 returns the two modality-5 keys and adds nothing to `rev`.
        Assert.Equal("2001,2002", Texto(Revalidadas(5, 0, rev, e)))
        Assert.Empty(rev)
        ' Modality 6 returns 1001, 2004 and 2007 and puts 2004 and 2007 into `rev`. 2003 is not
        ' returned.
        Assert.Equal("1001,2004,2007", Texto(Revalidadas(6, 0, rev, e)))
        Assert.Equal("2004,2007", Texto(rev))
        ' 2004 is in `rev` and gives 16; 2003 is not in `rev` and gives 1.
        Assert.Equal(16S, comunes.Valida_Tipo_Modalidad(2004, 1, rev))
        Assert.Equal(1S, comunes.Valida_Tipo_Modalidad(2003, 1, rev))
        comunes.InsertaLista(rev, "2004")
        ' Adding 2004 again and merging 2007 and 2001 is expected to give 2004,2007,2001, with no
        ' key repeated.
        Assert.Equal("2004,2007,2001", Texto(comunes.Inserta_ListaRevalidadasFinal(rev, Lista("2007", "2001"))))
        rev = New ArrayList
        ' With `mismoPlan` 1 and a fresh `rev`, the expected list is 1001,2005.
        Assert.Equal("1001,2005", Texto(Revalidadas(6, 1, rev, e)))
        Assert.Equal("", e)
        ' A non-numeric student key gives an empty list and a non-empty message.
        Assert.Empty(Revalidadas(5, 0, rev, e, "x"))
        Assert.NotEqual("", e)
    End Sub

    Private Function KardexDe(cu As String, ByRef e As String) As DataTable
        Return comunes.RegresaMateriaKardex_x_ClaveUnica_BD(cu, MAT, "020", 2005, 2020, cad, e)
    End Function

    ' J15: the student's rows of the subject, and the rules read from them.
    <Fact>
    Public Sub J15_KardexDelAlumno()
        ' A failed grade in 2023-2024 S2, a passed type-4 grade in the current cycle, and a
        ' month-6 exam registration for the same subject.
        Sembrar(Kardex(1, MAT, "2023-2024", "S2", 1, "5.0", "R"), Kardex(1, MAT, CICLO, PER, 4, "8.0", "A"),
                "INSERT INTO AlumnosExamenes (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, clave_tipo_examen, mesregularizacion) VALUES (1, 1001, 1, '2024-2025', 'S1', 4, 6)")
        Dim e = ""
        Dim dt = KardexDe("1", e)
        Assert.Equal("5.0,8.0", Valores(dt, "calificacion"))
        Dim anterior = ""
        ' Checked against period S2 the subject counts as passed, and the previous grade 5.0 is
        ' returned. Checked against the current period it does not.
        Assert.True(comunes.Verificar_Aprobada(dt, CICLO, "S2", anterior))
        Assert.Equal("5.0", anterior)
        Assert.False(comunes.Verificar_Aprobada(dt, CICLO, PER, anterior))
        Assert.True(comunes.Es_Repetidor("1", dt, 2005, "020", 2020))
        Dim carrera = "", plan As Short, generacion As Short
        ' Career comes back as text; plan and generation come back as Short.
        comunes.Regresa_Carrera_Plan_Generacion(dt, "1", carrera, plan, generacion)
        Assert.Equal("020 2005 2020", carrera & " " & plan & " " & generacion)
        ' Month 6 matches the registration and returns the 8.0 row; month 7 returns Nothing.
        Assert.Equal("8.0", Valores(comunes.RegresaMateriaKardex_x_ClaveUnica_Reg_BD("1", MAT, 6, "020", 2005, 2020, cad, e), "calificacion"))
        Assert.Null(comunes.RegresaMateriaKardex_x_ClaveUnica_Reg_BD("1", MAT, 7, "020", 2005, 2020, cad, e))
        Assert.Equal("", e)
    End Sub

    ' Empty gives Nothing without a message; a -1 first cell or a non-numeric key sets one.
    <Fact>
    Public Sub KardexDelAlumno_VacioOError()
        ' The only kardex row belongs to student -1.
        Sembrar(Kardex(-1, MAT, CICLO, PER, 1, "8.0", "A"))
        Dim e = ""
        Assert.Null(KardexDe("2", e))
        Assert.Equal("", e)
        ' Student 2 has no rows, so the result is Nothing and `e` stays empty. Student -1 and
        ' "abc" each set their own, different message.
        Assert.Null(KardexDe("-1", e))
        Assert.Equal("Ocurrió un error. favor de volver a intentar el hacer la consulta", e)
        Assert.Null(KardexDe("abc", e))
        Assert.Equal("Ocurrió un error. favor de volver a intentar", e)
    End Sub

    ' J16
    <Fact>
    Public Sub J16_CalificacionDeLaboratorio()
        ' Subject 1001's laboratory is 1501, and student 1 has 9.5 in 1501.
        Sembrar("INSERT INTO MateriasDetalleLaboratorio VALUES (1001, 2005, '020', 1501)", Kardex(1, "1501", CICLO, PER, 1, "9.5", "A"))
        Assert.Equal("9.5", comunes.BuscaCalificacionLaboratorio("2005", "020", MAT, "1", cad))
        ' Student 2 has no laboratory grade, so the result is the empty string.
        Assert.Equal("", comunes.BuscaCalificacionLaboratorio("2005", "020", MAT, "2", cad))
    End Sub

    ' J17
    <Fact>
    Public Sub J17_MateriasDelPlan()
        ' Both subjects are in career 020, but in plans 2005 and 1999.
        Sembrar("INSERT INTO MateriasxPlanEstudio VALUES (1001, '020', 2005, 3)", "INSERT INTO MateriasxPlanEstudio VALUES (1002, '020', 1999, 2)")
        Dim todas = comunes.Consulta_MateriasxPlaneEstudio_TE("020", 2005, cad)
        ' Despite the plan argument 2005, this query returns both subjects.
        Assert.Equal("1001,1002", Valores(todas, "clave_materia"))
        Dim e = ""
        ' Filtering by career and plan leaves only 1001.
        Assert.Equal("1001", Valores(comunes.Consulta_MateriasxPlaneEstudioxCarreraxPlan_TE("020", 2005, cad, e), "clave_materia"))
        Dim inscripcion As New DataTable
        inscripcion.Columns.Add("cve_carrera")
        inscripcion.Columns.Add("cve_plan_estudios", GetType(Short))
        inscripcion.Rows.Add("020", 2005)
        ' 1001 is in the row's plan 2005 and is returned. 1002 belongs to plan 1999 and gives "".
        Assert.Equal("1001", comunes.RegresaMateriaPlanEstudios("1001", inscripcion.Rows(0), todas))
        Assert.Equal("", comunes.RegresaMateriaPlanEstudios("1002", inscripcion.Rows(0), todas))
        ' Checked against plan 1999, subject 1002 is found.
        Assert.True(comunes.Esta_Materia_PlanEstudios(todas, "1002", "020", 1999))
        ' A Nothing career gives Nothing without setting a message.
        Assert.Null(comunes.Consulta_MateriasxPlaneEstudioxCarreraxPlan_TE(Nothing, 2005, cad, e))
        Assert.Equal("", e)
        Sembrar()
        ' After an empty seeding, the plan query returns Nothing.
        Assert.Null(comunes.Consulta_MateriasxPlaneEstudio_TE("020", 2005, cad))
    End Sub

    ' J18
    <Fact>
    Public Sub J18_ClavesDeIngles()
        Sembrar("INSERT INTO ClavesIngles VALUES (4001)", "INSERT INTO ClavesIngles VALUES (4002)")
        Dim e = ""
        Assert.Equal("4001,4002", Valores(comunes.Regresa_Claves_Ingles_TE(cad, e), "clave_materia"))
        Sembrar()
        ' With no English keys the result is Nothing and the message stays empty.
        Assert.Null(comunes.Regresa_Claves_Ingles_TE(cad, e))
        Assert.Equal("", e)
    End Sub

    ' J19: opportunity = earlier kardex rows + 1; absences summed from the partials; attendance.
    <Fact>
    Public Sub J19_DatosParaElKardex()
        ' Two failed rows in 2023-2024 S1 and one in the current cycle, all 5.0 R.
        Sembrar(Kardex(1, MAT, "2023-2024", "S1", 1, "5.0", "R"), Kardex(1, MAT, "2023-2024", "S1", 2, "5.0", "R"), Kardex(1, MAT, CICLO, PER, 1, "5.0", "R"))
        Dim faltas As New DataTable
        faltas.Columns.Add("clave_unica", GetType(Integer))
        faltas.Columns.Add("numero_faltas", GetType(Integer))
        ' Student 1 has 2 and 3 absences; student 2 has 7.
        faltas.Rows.Add(1, 2) : faltas.Rows.Add(1, 3) : faltas.Rows.Add(2, 7)
        Dim oportunidad, tipo, numFaltas, tipoTmp, asistencias As Short
        comunes.Regresa_Datos_Necesarios_Kardex("1", MAT, CICLO, PER, cad, 1, "020", 2005, oportunidad, tipo, True, 3, 2020, numFaltas, faltas, 30, 0, 1, tipoTmp, asistencias)
        ' Opportunity 3 counts the two 2023-2024 rows plus one. Absences 5 = 2 + 3, leaving out
        ' student 2's 7. Attendance 25 equals the 30 passed minus those 5.
        Assert.Equal("3 5 1 25", $"{oportunidad} {numFaltas} {tipoTmp} {asistencias}")
    End Sub
End Class
