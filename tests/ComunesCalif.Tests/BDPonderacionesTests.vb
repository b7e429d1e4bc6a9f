''' <summary>
''' Integration tests for the weighting and kardex routines of comunes, run against a database that
''' each test first seeds through Sembrar. Each test then checks return values and ByRef outputs.
''' The BD collection keeps these tests from running in parallel with others in that collection,
''' which share the ServidorSql fixture handed to the base class. Private helpers fix the cycle,
''' period, group, teacher, faculty and connection arguments, so a test varies only the case under
''' study. Anual builds the one-row table the annual-weighting check expects. Ponderadas chains list
''' building into the kardex insert, and KardexDe reads stored grades back to confirm what a write
''' left behind.
''' </summary>
<Collection("BD")>
Public Class BDPonderacionesTests
    Inherits BDPrueba

    Public Sub New(s As ServidorSql)
        MyBase.New(s)
    End Sub

    ' J23
    <Fact>
    Public Sub J23_NumeroDeParciales()
        ' Subject 1001 stores 3 partials and subject 1002 a NULL count, so the asserts cover a
        ' found value, a plan year with no row and a NULL column; the last two both come back as
        ' 0.
        Sembrar("INSERT INTO MateriasxPlanEstudio VALUES (1001, '020', 2005, 3)", "INSERT INTO MateriasxPlanEstudio VALUES (1002, '020', 2005, NULL)")
        Assert.Equal(3, comunes.ObtenerNumeroParciales(1001, 2005, 20, cad))
        Assert.Equal(0, comunes.ObtenerNumeroParciales(1001, 1999, 20, cad))
        Assert.Equal(0, comunes.ObtenerNumeroParciales(1002, 2005, 20, cad))
    End Sub

    ' J24: the rows come back; the first row's automatica sets the flag.
    <Fact>
    Public Sub J24_PonderacionAutomatica()
        Sembrar("INSERT INTO MateriasPonderaciones VALUES (1001, 20, 2005, 1, 50, 1)", "INSERT INTO MateriasPonderaciones VALUES (1001, 20, 2005, 2, 50, 1)",
                "INSERT INTO MateriasPonderaciones VALUES (1002, 20, 2005, 1, 100, 0)")
        Dim automatica = False
        ' esPonderacionAutomatica returns the matching rows and writes the ByRef flag from the
        ' first row's last column: subject 1001 has two rows of 50 with flag 1, subject 1002 one
        ' row of 100 with flag 0.
        Assert.Equal("50,50", Valores(comunes.esPonderacionAutomatica(MAT, 20, "2005", automatica, cad), "ponderacion"))
        Assert.True(automatica)
        Assert.Equal("100", Valores(comunes.esPonderacionAutomatica("1002", 20, "2005", automatica, cad), "ponderacion"))
        Assert.False(automatica)
        ' The flag is preset to True so the next assert proves that a subject with no rows returns
        ' Nothing and resets the flag to False rather than leaving it untouched.
        automatica = True
        Assert.Null(comunes.esPonderacionAutomatica("1003", 20, "2005", automatica, cad))
        Assert.False(automatica)
    End Sub

    ''' <summary>
    ''' Fixes cycle, period, teacher and the trailing subject argument to MAT, so callers vary only
    ''' group and subject; mensaje receives any error text.
    ''' </summary>
    Private Function Ponderaciones(grupo As String, materia As String, ByRef mensaje As String) As DataSet
        Return comunes.Consulta_PonderacionesxParcial_BD(CICLO, PER, grupo, materia, RPE, mensaje, MAT, cad)
    End Function

    ' J25: the teacher weights partials 1 and 2 (case 2); only partial 1 has grades.
    <Fact>
    Public Sub J25_PonderacionesDelProfesor()
        ' Both teacher rows carry case 2 in their last column; a captured grade exists only for
        ' partial 1, which drives the missing-partial message below.
        Sembrar("INSERT INTO PonderacionesxParcial VALUES (1001, 1, 5001, '2024-2025', 'S1', 1, 50, 0, 2)",
                "INSERT INTO PonderacionesxParcial VALUES (1001, 1, 5001, '2024-2025', 'S1', 2, 50, 0, 2)",
                "INSERT INTO MateriasPonderaciones VALUES (1001, 20, 2005, 1, 50, 0)", Captura(1, MAT, 1, 8, "8"))
        Dim mensaje = ""
        Dim ds = Ponderaciones(GPO, MAT, mensaje)
        Assert.True(comunes.Hay_Ponderaciones(ds))
        Assert.Equal(2S, comunes.Regresa_CasoPonderacion_Actual(ds, 0))
        Dim buscar As New ArrayList
        ' ValidarPonderacionxNumeroParciales fills buscar with every weighted partial number (1
        ' and 2) and returns a message naming the one without captured grades.
        Assert.Equal("No encontró parcial: 2", comunes.ValidarPonderacionxNumeroParciales(ds, buscar))
        Assert.Equal("1,2", Texto(buscar))
        Dim caso As Short = 0
        ' Preparar_Objetos_Siguiente_Pagina reloads the weightings and overwrites the ByRef case
        ' with the teacher's stored case; Regresa_Cadena_CasoPonderacion then maps case 2 to its
        ' label text.
        ds = comunes.Preparar_Objetos_Siguiente_Pagina(Lista("2001", MAT), MAT, GPO, RPE, CICLO, PER, mensaje, cad, caso)
        Assert.Equal(2S, caso)
        Assert.Equal(" capturar Promedio Parcial", comunes.Regresa_Cadena_CasoPonderacion(caso))
        Assert.Equal("", mensaje)
    End Sub

    ' No weightings: a single 0 row, so no weighting and the caller's case stays.
    <Fact>
    Public Sub PonderacionesDelProfesor_NingunaOError()
        Sembrar("INSERT INTO MateriasPonderaciones VALUES (1001, 20, 2005, 1, 50, 0)")
        ' The case starts at 7 so the assert can show it is left alone when the teacher has no
        ' weighting rows.
        Dim mensaje = "", caso As Short = 7
        Dim ds = comunes.Preparar_Objetos_Siguiente_Pagina(New ArrayList, MAT, GPO, RPE, CICLO, PER, mensaje, cad, caso)
        Assert.False(comunes.Hay_Ponderaciones(ds))
        Assert.Equal(7S, caso)
        ' A non-numeric subject key makes the query fail: the wrapper returns Nothing and puts the
        ' generic error text in mensaje.
        Assert.Null(Ponderaciones(GPO, "abc", mensaje))
        Assert.Equal("Ocurrió un error al consultar los Datos", mensaje)
    End Sub

    ''' <summary>
    ''' Builds the single-row table with an integer "anual" column holding anualidad, and presets
    ''' calificacion to "x" and error to "" so the asserts see only what the call writes. A Nothing
    ''' cadena falls back to the shared connection string, and ds, when passed, receives the data
    ''' set the call produces.
    ''' </summary>
    Private Function Anual(periodo As String, tipo As Short, ByRef calificacion As String, ByRef [error] As String, Optional ByRef ds As DataSet = Nothing, Optional cadena As String = Nothing, Optional anualidad As Integer = 1) As Comunes.TIPO_PONDERACION
        Dim dt As New DataTable
        dt.Columns.Add("anual", GetType(Integer))
        dt.Rows.Add(anualidad)
        calificacion = "x" : [error] = ""
        Return comunes.VerificaCasoPonderacionAnual_y_RegresaCalificacionCicloAnterior(dt, CICLO, periodo, GPO, tipo, If(cadena, cad), [error], calificacion, comunes.RegresaTablaParam(Lista(MAT)), ds)
    End Function

    ' J28: in S2 the highest numeric S1 grade of the group.
    <Fact>
    Public Sub J28_CalificacionDelSemestreAnterior()
        ' Three students of the group in S1 have 7.0, 9.0 and NP; the NP row is skipped when
        ' taking the highest numeric grade, so S2 yields 9.0.
        Sembrar(Kardex(1, MAT, CICLO, PER, 1, "7.0", "A"), Kardex(2, MAT, CICLO, PER, 1, "9.0", "A"), Kardex(3, MAT, CICLO, PER, 1, "NP", "R"))
        Dim c = "", e = ""
        Assert.Equal(Comunes.TIPO_PONDERACION.TOTAL, Anual("S2", 1, c, e))
        Assert.Equal("9.0", c)
        ' Asked from S1 there is no previous semester, giving NINGUNA with "0.0"; with anualidad 0
        ' the result is NORMAL.
        Assert.Equal(Comunes.TIPO_PONDERACION.NINGUNA, Anual("S1", 1, c, e))
        Assert.Equal("0.0", c)
        Assert.Equal(Comunes.TIPO_PONDERACION.NORMAL, Anual("S2", 1, c, e, anualidad:=0))
    End Sub

    ' Nothing in S1; S1 captures not yet in the kardex ("-2"); a -1 grade or no server is an error.
    <Fact>
    Public Sub PonderacionAnual_SinGrupoCapturasOError()
        Dim c = "", e = ""
        Sembrar()
        ' With nothing seeded the previous group is missing, which is signalled by
        ' TOTAL_PERO_SIN_GRUPO_ANTERIOR and the grade "-1".
        Assert.Equal(Comunes.TIPO_PONDERACION.TOTAL_PERO_SIN_GRUPO_ANTERIOR, Anual("S2", 1, c, e))
        Assert.Equal("-1", c)
        ' A capture with no kardex row means S1 grades are still pending, reported as "-2".
        Sembrar(Captura(1, MAT, 0, 1, "8"))
        Assert.Equal(Comunes.TIPO_PONDERACION.TOTAL_PERO_CALIFICACIONES_ANTERIORES, Anual("S2", 1, c, e))
        Assert.Equal("-2", c)
        ' With the capture seeded with 2 instead of 1 as its fourth argument and exam type 2
        ' requested, the result is TOTAL with "0.0". Adding an AlumnosExamenes row of type 2 for
        ' student 1 in S1 turns it back into the pending case.
        Sembrar(Captura(1, MAT, 0, 2, "8"))
        Assert.Equal(Comunes.TIPO_PONDERACION.TOTAL, Anual("S2", 2, c, e))
        Assert.Equal("0.0", c)
        Sembrar(Captura(1, MAT, 0, 2, "8"), "INSERT INTO AlumnosExamenes (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, clave_tipo_examen) VALUES (1, 1001, 1, '2024-2025', 'S1', 2)")
        Assert.Equal(Comunes.TIPO_PONDERACION.TOTAL_PERO_CALIFICACIONES_ANTERIORES, Anual("S2", 2, c, e))
        ' A stored "-1" grade is read as an error: the grade output is cleared and a retry message
        ' returned. An unreachable server gives a shorter retry message.
        Sembrar(Kardex(1, MAT, CICLO, PER, 1, "-1", "R"))
        Assert.Equal(Comunes.TIPO_PONDERACION.ERRORE, Anual("S2", 1, c, e))
        Assert.Equal("", c)
        Assert.Equal("Ocurrió un error. favor de volver a intentar el hacer la consulta.", e)
        Assert.Equal(Comunes.TIPO_PONDERACION.ERRORE, Anual("S2", 1, c, e, cadena:=SIN_SERVIDOR))
        Assert.Equal("Ocurrió un error. favor de volver a intentar.", e)
    End Sub

    ''' <summary>
    ''' Builds the weighted list from the previous-period data with the given weighting out of "10"
    ''' and asserts that step reports no errors. It then writes the list to the kardex using
    ''' ds.Tables(1) and returns whether the insert succeeded; errores collects per-student failures
    ''' from the insert.
    ''' </summary>
    Private Function Ponderadas(ds As DataSet, ponderacion As String, ByRef errores As String) As Boolean
        Dim lista = comunes.Crea_lPonderaciones_Grupos_Periodo_Anterior(ds, ponderacion, ECO, 1, True, "10", "prof", "L", errores)
        Assert.Equal("", errores)
        Dim inserto = False
        Return comunes.Inserta_CalificacionesPonderadas_Kardex(lista, inserto, 1, ds.Tables(1), "prof", "L", ECO, errores, cad)
    End Function

    ''' <summary>
    ''' Reads back the kardex calificacion of student cu for MAT with the fixed plan arguments; the
    ''' result is Nothing when no row exists.
    ''' </summary>
    Private Function KardexDe(cu As String) As String
        Dim e = ""
        Return Valores(comunes.RegresaMateriaKardex_x_ClaveUnica_BD(cu, MAT, "020", 2005, 2020, cad, e), "calificacion")
    End Function

    ' J29: S1 grades weighted 8 of 10 are written back (9 -> 07.2); weighting 30 gives invalid grades.
    <Fact>
    Public Sub J29_GuardaCalificacionesPonderadas()
        Sembrar(Inscrito(1), Inscrito(2), Kardex(1, MAT, CICLO, PER, 1, "7.0", "A"), Kardex(2, MAT, CICLO, PER, 1, "9.0", "A"))
        Dim c = "", e = "", ds As DataSet = Nothing
        ' Anual loads the previous-period data into ds, which both weighting steps below reuse.
        Anual("S2", 1, c, e, ds)
        Dim lista = comunes.Crea_lPonderaciones_Grupos_Periodo_Anterior(ds, "8", ECO, 1, True, "10", "prof", "L", e)
        ' Each S1 grade is scaled by 8 out of 10 and padded to NN.N: 7.0 × 8 / 10 = 5.6 gives
        ' "05.6", and 9.0 × 8 / 10 = 7.2 gives "07.2".
        Assert.Equal("05.6,07.2", Texto(lista.Cast(Of Comunes.LISTA_PONDERADA).Select(Function(p) p.ponderacion)))
        Dim errores = ""
        Assert.True(Ponderadas(ds, "8", errores))
        Assert.Equal("07.2", KardexDe("2"))
        ' With weighting 30, 9.0 gives 27 and 7.0 gives 21, both above 10, so the insert fails.
        ' Both students are listed with the previous cycle and period, and the earlier "07.2"
        ' stays unchanged.
        Assert.False(Ponderadas(ds, "30", errores))
        Assert.Equal("1: 2024-2025-S1" & vbNewLine & "2: 2024-2025-S1" & vbNewLine, errores)
        Assert.Equal("07.2", KardexDe("2"))
    End Sub

    ''' <summary>
    ''' Clears e and writes through Actualiza_Kardex_BD with fixed cycle, period, subject, group,
    ''' teacher and plan arguments; tipo defaults to the ordinary exam.
    ''' </summary>
    Private Function Escribe(cu As String, calificacion As String, ByRef e As String, Optional tipo As Comunes.TIPOSEXAMEN_MEDICINA = Comunes.TIPOSEXAMEN_MEDICINA.ORDINARIO) As Comunes.TIPOS_INSERCION_CAL
        e = ""
        Return comunes.Actualiza_Kardex_BD(cu, CICLO, PER, MAT, GPO, tipo, RPE, "prof", e, True, "L", ECO, 2005, "020", 2020, calificacion, False, cad, 0)
    End Function

    ' J30: written with a grade (2) or empty (1); read back through the kardex.
    <Fact>
    Public Sub J30_EscribeCalificacionEnKardex()
        Sembrar(Inscrito(1))
        Dim e = ""
        ' A grade for an enrolled student is inserted and found again, and KardexDe returns it as
        ' written ("8", not padded).
        Assert.Equal(Comunes.TIPOS_INSERCION_CAL.INSERTO_Y_EXISTE, Escribe("1", "8", e))
        Assert.Equal("8", KardexDe("1"))
        Assert.Equal(Comunes.TIPOS_INSERCION_CAL.SOLO_INSERTO, Escribe("1", "", e, Comunes.TIPOSEXAMEN_MEDICINA.PROMEDIO_PARCIAL))
    End Sub

    ' Refused: not enrolled (-1 from the server), an invalid grade (before the server), a bad key.
    <Fact>
    Public Sub Kardex_EscrituraRechazada()
        Sembrar(Inscrito(1))
        Dim e = ""
        ' Student 2 is not enrolled, so the write is refused without error text.
        Assert.Equal(Comunes.TIPOS_INSERCION_CAL.NO_INSERTO, Escribe("2", "8", e))
        Assert.Equal("", e)
        ' Grade 15 is refused before any database write, so the kardex still has no row for
        ' student 1.
        Assert.Equal(Comunes.TIPOS_INSERCION_CAL.NO_INSERTO, Escribe("1", "15", e))
        Assert.Null(KardexDe("1"))
        ' A non-numeric student key raises a FormatException, which is returned as ERROR with the
        ' exception text in e.
        Assert.Equal(Comunes.TIPOS_INSERCION_CAL.ERROR, Escribe("x", "8", e))
        Assert.StartsWith("System.FormatException", e)
    End Sub

    ' J31: captured grades of the listed subject keys only.
    <Fact>
    Public Sub J31_CalificacionesPorClaveDeMateria()
        Sembrar(Captura(1, MAT, 1, 8, "8"), Captura(1, "2001", 1, 8, "9"), Captura(1, "3001", 1, 8, "7"))
        Dim e = ""
        ' Exam type 8 and the key table of MAT and 2001 select only those two subjects' captures,
        ' so the 7 captured for 3001 is left out.
        Dim ds = comunes.Regresa_CalificacionesxClaveMateria_BD(CICLO, PER, e, cad, 8, comunes.RegresaTablaParam(Lista(MAT, "2001")))
        Assert.Equal("8,9", Valores(ds.Tables(0), "calificacion"))
        ' No captures of exam type 1 exist, so the call returns Nothing without setting an error;
        ' a Nothing key table instead fails and fills e.
        Assert.Null(comunes.Regresa_CalificacionesxClaveMateria_BD(CICLO, PER, e, cad, 1, comunes.RegresaTablaParam(Lista(MAT))))
        Assert.Equal("", e)
        Assert.Null(comunes.Regresa_CalificacionesxClaveMateria_BD(CICLO, PER, e, cad, 8, Nothing))
        Assert.NotEqual("", e)
    End Sub
End Class
