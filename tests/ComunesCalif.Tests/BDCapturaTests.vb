Imports System.Data.SqlClient

''' <summary>
''' Tests in one xUnit collection do not run in parallel with each other, so the database test
''' classes can reseed the same server one after another.
''' </summary>
<Collection("BD")>
Public Class BDCapturaTests
    Inherits BDPrueba

    Public Sub New(s As ServidorSql)
        MyBase.New(s)
    End Sub

    ''' <summary>
    ''' Cycle, period, group, teacher and the client details are fixed. Only the exam number, the
    ''' ordinary flag and the subject vary, and the message comes back by reference.
    ''' </summary>
    Private Function Publica(examen As Short, ordinario As Boolean, ByRef mensaje As String, Optional materia As String = MAT) As Boolean
        Return comunes.Inserta_GrupoPublicado_BD(examen, CICLO, PER, GPO, materia, RPE, 1, "10.0.0.1", ordinario, "pc", "", cad, mensaje)
    End Function

    ' J20: publishing partial 2 of an enrolled group records it (read back through Consulta_Capturas7).
    <Fact>
    Public Sub J20_PublicaGrupo()
        Sembrar(Inscrito(1))
        Dim m = ""
        Assert.True(Publica(2, False, m))
        ' The same capture query also feeds the unpublished-grades tests; here only its
        ' published-partials table is read.
        Dim publicados = comunes.Consulta_Capturas_BD(CICLO, PER, GPO, MAT, m, 0, cad).Tables(Comunes.TABLAS.PARCIAL_PUB)
        Assert.True(comunes.EstaPublicadoxExamen(publicados, 2))
        ' Only exam 2 was published, so exam 1 must not be reported.
        Assert.False(comunes.EstaPublicadoxExamen(publicados, 1))
    End Sub

    <Fact>
    Public Sub PublicaGrupo_SinInscritosOClaveNoNumerica()
        Sembrar()
        Dim m = ""
        ' With no enrolled students, publishing fails with the generic publish message. A
        ' non-numeric subject key gives a different message.
        Assert.False(Publica(2, False, m))
        Assert.Equal("ocurrió un error al publicar las calificaciones", m)
        Assert.False(Publica(2, False, m, "abc"))
        Assert.Equal("Ocurrió un error, volver a intentar preguntar.", m)
    End Sub

    ''' <summary>
    ''' The column list fixes the order subject, group, teacher, cycle, period, exam number,
    ''' ordinary flag for the seeded rows.
    ''' </summary>
    Private Const PUBLICACION = "INSERT INTO GruposPublicados (clave_materia, clave_grupo, rpe_profesor, clave_ciclo_escolar, periodo, numero_examen, ordinario) VALUES "

    Private Function Publicado(examen As Short, ordinario As Boolean, ByRef m As String, Optional conexion As SqlConnection = Nothing) As Short
        ' A new connection is created unless the caller passes one, which lets a test hand over a
        ' connection that is already open.
        Return comunes.Consulta_ExamenPublicado_BD(MAT, Lista("2001"), GPO, RPE, CICLO, PER, examen, ordinario, m, If(conexion, New SqlConnection(cad)))
    End Function

    ' J21: partial 2 published under the kardex key 2001, and the ordinary (1).
    <Fact>
    Public Sub J21_ExamenPublicado()
        ' Exam 2 (not ordinary) is published under key 2001, which is reachable only through the
        ' key list {"2001"}. Exam 1 is ordinary under 1001, which is MAT.
        Sembrar(PUBLICACION & "(2001, 1, 5001, '2024-2025', 'S1', 2, 0)", PUBLICACION & "(1001, 1, 5001, '2024-2025', 'S1', 1, 1)")
        Dim m = ""
        Assert.Equal(1S, Publicado(2, False, m))
        ' Exam 3 has no row and gives 0, while the failures in the next test give -1.
        Assert.Equal(0S, Publicado(3, False, m))
        Assert.Equal(1S, Publicado(1, True, m))
        ' For ECO, ordinary exam 1 is expected to be 1 and exam 4 to be 0.
        Assert.Equal(1S, comunes.Regresa_Resultado_Consulta_ExamenPublicado(1, True, ECO, Lista("2001"), MAT, GPO, RPE, CICLO, PER, m, cad, 2005, "020"))
        Assert.Equal(0S, comunes.Regresa_Resultado_Consulta_ExamenPublicado(4, True, ECO, Lista("2001"), MAT, GPO, RPE, CICLO, PER, m, cad, 2005, "020"))
        ' With DER and exam 4 the expected result is 1 even over the unreachable connection
        ' string, and the message still stays empty.
        Assert.Equal(1S, comunes.Regresa_Resultado_Consulta_ExamenPublicado(4, True, DER, Lista("2001"), MAT, GPO, RPE, CICLO, PER, m, SIN_SERVIDOR, 2005, "020"))
        Assert.Equal("", m)
    End Sub

    ' An exam type the library does not know (title, 3) and a connection already open give -1.
    <Fact>
    Public Sub ExamenPublicado_TipoDesconocidoOConexionAbierta()
        ' A matching ordinary row for exam 3 exists, yet the lookup is still expected to give -1
        ' with the no-data message.
        Sembrar(PUBLICACION & "(1001, 1, 5001, '2024-2025', 'S1', 3, 1)")
        Dim m = ""
        Assert.Equal(-1S, Publicado(3, True, m))
        Assert.Equal("NO fueron encontrados Datos", m)
        Dim abierta As New SqlConnection(cad)
        ' Handing over an already-open connection changes the message to the query-error text,
        ' which differs from the no-data text.
        abierta.Open()
        Assert.Equal(-1S, Publicado(3, True, m, abierta))
        Assert.Equal("Ocurrió un error al consultar los Datos", m)
    End Sub

    ''' <summary>
    ''' `e` is cleared so each call's message is checked on its own. `noVacias` is passed by
    ''' reference across calls: it rises when a grade is sent (to 2 in J35) and stays put when
    ''' validation refuses one.
    ''' </summary>
    Private Function Parcial(cu As String, np As Short, calif As String, ByRef e As String, ByRef noVacias As Short, Optional pendientePago As Boolean = False, Optional fecha As String = "30/09/2024") As Comunes.INSERCION
        e = ""
        If pendientePago Then
            ' Both writes get identical arguments; `pendientePago` only picks the pending-payment
            ' variant.
            Return comunes.Inserta_Parciales_PendientesPago_BD(CICLO, PER, MAT, GPO, np, "prof", e, False, "", fecha, "02/10/2024", 0, 20, 10, ECO, Comunes.COLUMNAS.P1, calif, cu, np, 1, 30, True, "020", 2005, 2020, cad, noVacias)
        End If
        Return comunes.Inserta_Parciales_BD(CICLO, PER, MAT, GPO, np, "prof", e, False, "", fecha, "02/10/2024", 0, 20, 10, ECO, Comunes.COLUMNAS.P1, calif, cu, np, 1, 30, True, "020", 2005, 2020, cad, noVacias)
    End Function

    Private Function Capturadas() As DataTable
        ' Reads the unpublished-grades table of the capture query for the fixed group and subject.
        Return comunes.Consulta_Capturas_BD(CICLO, PER, GPO, MAT, "", 0, cad).Tables(Comunes.TABLAS.CALIF_NO_PUB)
    End Function

    ' J35: both writes store the formatted grade of an enrolled student.
    <Fact>
    Public Sub J35_GuardaParcial()
        Sembrar(Inscrito(1))
        Dim e = "", n As Short = 0
        Assert.Equal(Comunes.INSERCION.BIEN, Parcial("1", 1, "8", e, n))
        Assert.Equal(Comunes.INSERCION.BIEN, Parcial("1", 2, "9.5", e, n, True))
        Assert.Equal(2S, n)
        ' Grades are stored with two integer digits and one decimal: "8" becomes "08.0" and "9.5"
        ' becomes "09.5".
        Assert.Equal("08.0,09.5", Valores(Capturadas(), "calificacion"))
    End Sub

    ' Refused by the server (not enrolled), by the validation (15, not sent) or on a bad date.
    <Fact>
    Public Sub Parcial_EscrituraRechazada()
        Sembrar(Inscrito(1))
        Dim e = "", n As Short = 0
        ' Student 2 is not enrolled. Both write variants are expected to return MAL, and each
        ' still counts as a sent grade.
        Assert.Equal(Comunes.INSERCION.MAL, Parcial("2", 1, "8", e, n))
        Assert.Equal(Comunes.INSERCION.MAL, Parcial("2", 1, "8", e, n, True))
        Assert.Equal(2S, n)
        ' A grade of 15 is refused before sending, so the counter stays at 2.
        Assert.Equal(Comunes.INSERCION.MAL, Parcial("1", 1, "15", e, n))
        Assert.Equal(2S, n)
        ' 31/02/2024 is not a valid date. The result is EXTRAMAL, with the exception text returned
        ' in `e`.
        Assert.Equal(Comunes.INSERCION.EXTRAMAL, Parcial("1", 1, "8", e, n, fecha:="31/02/2024"))
        Assert.StartsWith("System.InvalidCastException", e)
        ' A non-numeric key "x" fails the same way through the pending-payment write.
        Assert.Equal(Comunes.INSERCION.EXTRAMAL, Parcial("x", 1, "8", e, n, True))
        Assert.StartsWith("System.InvalidCastException", e)
        ' None of the refused or failed writes left a row behind.
        Assert.Equal(0, Capturadas().Rows.Count)
    End Sub

    ' J22
    <Fact>
    Public Sub J22_NovenoParcial()
        ' Only partial 1 is captured, so the partial-9 check stays False until a partial 9 is
        ' written.
        Sembrar(Inscrito(1), Captura(1, MAT, 1, 8, "8"))
        Assert.False(comunes.tineParcial9(CICLO, PER, MAT, GPO, cad))
        Dim e = "", n As Short = 0
        Assert.Equal(Comunes.INSERCION.BIEN, Parcial("1", 9, "8", e, n))
        Assert.True(comunes.tineParcial9(CICLO, PER, MAT, GPO, cad))
    End Sub

    ' J32: the capture sets come back even for an empty group; Huasteca reads partials 9 and 10.
    <Fact>
    Public Sub J32_DatosDeCaptura()
        Sembrar()
        Dim m = ""
        ' Even for an empty group the capture query returns eight tables, and each regularisation
        ' or internship query returns one.
        Assert.Equal(8, comunes.Consulta_Capturas_BD(CICLO, PER, GPO, MAT, m, 0, cad).Tables.Count)
        Assert.Equal(1, comunes.Consulta_Capturas_Regu_Pasantia_BD(CICLO, PER, GPO, MAT, 6, cad, Comunes.TIPOSEXAMEN_MEDICINA.REGULAR, m).Tables.Count)
        Assert.Equal(1, comunes.Consulta_Capturas_Regu_Pasantia_BD(CICLO, PER, GPO, MAT, 6, cad, Comunes.TIPOSEXAMEN_MEDICINA.PASANTIA, m).Tables.Count)
        Sembrar(Inscrito(1), Captura(1, MAT, 1, 8, "7"), Captura(1, MAT, 9, 8, "8"), Captura(1, MAT, 10, 8, "9"))
        ' Partial numbers come back in ascending order. The Huasteca grades "8,9" belong to
        ' partials 9 and 10, so partial 1 (grade 7) is left out.
        Assert.Equal("1,9,10", Valores(comunes.Consulta_Capturas_BD(CICLO, PER, GPO, MAT, m, 0, cad).Tables(Comunes.TABLAS.CALIF_NO_PUB), "numero_parcial"))
        Assert.Equal("8,9", Valores(comunes.Regresa_Parciales9y10HUASTECA(m, CICLO, PER, GPO, MAT, cad).Tables(0), "calificacion"))
        Assert.Equal("", m)
    End Sub

    <Fact>
    Public Sub DatosDeCaptura_ClaveNoNumerica()
        Sembrar()
        Dim m = ""
        ' Each query is expected to return Nothing for a non-numeric subject. The third message
        ' differs only in the case of "datos", so compare it exactly.
        Assert.Null(comunes.Consulta_Capturas_BD(CICLO, PER, GPO, "abc", m, 0, cad))
        Assert.Equal("Ocurrió un error al consultar los Datos", m)
        m = ""
        Assert.Null(comunes.Regresa_Parciales9y10HUASTECA(m, CICLO, PER, GPO, "abc", cad))
        Assert.Equal("Ocurrió un error al consultar los Datos", m)
        Assert.Null(comunes.Consulta_Capturas_Regu_Pasantia_BD(CICLO, PER, GPO, "abc", 6, cad, Comunes.TIPOSEXAMEN_MEDICINA.REGULAR, m))
        Assert.Equal("Ocurrió un error al consultar los datos", m)
    End Sub

    ''' <summary>
    ''' AlumnosExamenes rows carry the regularisation month and the receipt number.
    ''' </summary>
    Private Const EXAMEN = "INSERT INTO AlumnosExamenes (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, clave_tipo_examen, mesregularizacion, rpe_profesor, numero_recibo) VALUES "

    ' J33: registered in June with a NULL or empty receipt.
    <Fact>
    Public Sub J33_AlumnosSinRecibo()
        ' Students 1 and 2 have a NULL and an empty receipt; student 3 has one. All three rows are
        ' exam type 4 in month 6.
        Sembrar(EXAMEN & "(1, 1001, 1, '2024-2025', 'S1', 4, 6, 5001, NULL)", EXAMEN & "(2, 1001, 1, '2024-2025', 'S1', 4, 6, 5001, '')",
                EXAMEN & "(3, 1001, 1, '2024-2025', 'S1', 4, 6, 5001, 'R-1')")
        Dim m = ""
        Assert.Equal("1,2", Valores(comunes.Consulta_No_Recibo_BD(CICLO, PER, MAT, m, 6, 4, 5001, cad), "clave_unica"))
        ' Month 7 has no rows: the query returns Nothing together with the no-data message.
        Assert.Null(comunes.Consulta_No_Recibo_BD(CICLO, PER, MAT, m, 7, 4, 5001, cad))
        Assert.Equal("NO fueron encontrados Datos", m)
        Assert.Null(comunes.Consulta_No_Recibo_BD(CICLO, PER, "abc", m, 6, 4, 5001, cad))
        Assert.Equal("Ocurrió un error al consultar los Datos", m)
    End Sub

    ' J34: locked partials and kardex grades are no longer rewritten.
    <Fact>
    Public Sub J34_BloqueaCalificaciones()
        ' Student 1 has partials 1 and 2 captured and an ordinary kardex row in the current cycle.
        Sembrar(Inscrito(1), Captura(1, MAT, 1, 8, "8"), Captura(1, MAT, 2, 8, "8"), Kardex(1, MAT, CICLO, PER, 1, "8", "A"))
        ' The first cell of the first table counts the locked partials: 2, one for each captured
        ' partial.
        Assert.Equal(2, comunes.ActualizaCalificacionesParcialesBloqueadas_BD(CICLO, PER, GPO, MAT, False, cad).Tables(0).Rows(0)(0))
        Dim e = "", n As Short = 0
        ' Partial 1 is locked, so rewriting it gives MAL. Partial 3 was never captured, so it can
        ' still be written.
        Assert.Equal(Comunes.INSERCION.MAL, Parcial("1", 1, "9", e, n))
        Assert.Equal(Comunes.INSERCION.BIEN, Parcial("1", 3, "9", e, n))
        ' One ordinary grade is locked, so the kardex update is expected to report NO_INSERTO.
        Assert.Equal(1, comunes.ActualizaCalificacionesOrdinarioBloqueadas_BD(CICLO, PER, GPO, MAT, True, RPE, cad).Tables(0).Rows(0)(0))
        Assert.Equal(Comunes.TIPOS_INSERCION_CAL.NO_INSERTO, comunes.Actualiza_Kardex_BD("1", CICLO, PER, MAT, GPO, 1, RPE, "prof", e, True, "L", ECO, 2005, "020", 2020, "9", False, cad, 0))
    End Sub

    ' J36
    <Fact>
    Public Sub J36_RegistraCaptura()
        Sembrar()
        Assert.True(comunes.InsertaLogCapturaCalificaciones_BD(MAT, GPO, RPE, 2005, "020", CICLO, PER, Comunes.TIPOSEXAMEN_MEDICINA.ORDINARIO, True, "prof", "captura final", 1, True, "", "10.0.0.1", "pc", cad))
        ' The same log entry with a non-numeric subject is expected to return False.
        Assert.False(comunes.InsertaLogCapturaCalificaciones_BD("abc", GPO, RPE, 2005, "020", CICLO, PER, Comunes.TIPOSEXAMEN_MEDICINA.ORDINARIO, True, "prof", "captura final", 1, True, "", "10.0.0.1", "pc", cad))
    End Sub
End Class
