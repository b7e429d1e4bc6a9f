-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here: the
-- tables of the in-memory SQLite database, created when the stand-in starts. No data: each test
-- seeds the rows it needs.
--
-- Declared types follow what the library sends and reads: keys compared with int parameters
-- (clave_unica, clave_materia, clave_grupo, plans, generations, exam types, teachers) are INTEGER,
-- so a Char(3) group '001' and an int 1 both match, as SQL Server's implicit conversion would;
-- careers, cycles, periods and grades are text; dates are DATETIME, stored as
-- 'yyyy-MM-dd HH:mm:ss'.

-- School cycles and the end of each term (Regresa_CiclosEscolares; Valida_Fecha).
CREATE TABLE CiclosEscolares (
    clave_ciclo_escolar CHAR(9) NOT NULL,
    periodo             CHAR(2) NOT NULL,
    fin_semestre        DATETIME
);

-- Subjects of each career's study plan (Select * from MateriasxPlanEstudio), with the number of
-- partials of the subject in that plan (ObtenerNumeroParciales).
CREATE TABLE MateriasxPlanEstudio (
    clave_materia       INTEGER NOT NULL,
    clave_carrera       CHAR(3) NOT NULL,
    clave_plan_estudios INTEGER NOT NULL,
    numero_parciales    INTEGER
);

-- A subject's weighting per partial in a career and plan (esPonderacionAutomatica, which sends
-- the career as an int; hence INTEGER here).
CREATE TABLE MateriasPonderaciones (
    clave_materia       INTEGER NOT NULL,
    clave_carrera       INTEGER NOT NULL,
    clave_plan_estudios INTEGER NOT NULL,
    numero_parcial      INTEGER NOT NULL,
    ponderacion         INTEGER,
    automatica          INTEGER NOT NULL DEFAULT 0
);

-- The lab subject (clave_laboratorio) that goes with a subject (BuscaCalificacionLaboratorio).
CREATE TABLE MateriasDetalleLaboratorio (
    clave_materia       INTEGER NOT NULL,
    clave_plan_estudios INTEGER NOT NULL,
    clave_carrera       CHAR(3) NOT NULL,
    clave_laboratorio   INTEGER NOT NULL
);

-- Students enrolled in a group: one row per student, subject, group, cycle and period.
CREATE TABLE Inscripciones (
    clave_unica         INTEGER NOT NULL,
    clave_materia       INTEGER NOT NULL,
    clave_grupo         INTEGER NOT NULL,
    clave_ciclo_escolar CHAR(9) NOT NULL,
    periodo             CHAR(2) NOT NULL,
    cve_carrera         CHAR(3),
    cve_plan_estudios   INTEGER,
    generacion          INTEGER
);

-- Grades captured for a group: partials (clave_tipo_examen 8, numero_parcial 1..) and the other
-- exam types, with absences, classes and the exam's dates (Inserta_parciales6; tineParcial9).
-- bloqueada = 1 once ActualizaCalificacionesBloqueadas has locked the grade.
CREATE TABLE AlumnosParciales (
    clave_unica                  INTEGER NOT NULL,
    clave_materia                INTEGER NOT NULL,
    clave_grupo                  INTEGER NOT NULL,
    clave_ciclo_escolar          CHAR(9) NOT NULL,
    periodo                      CHAR(2) NOT NULL,
    numero_parcial               INTEGER NOT NULL,
    clave_tipo_examen            INTEGER NOT NULL DEFAULT 8,
    calificacion                 CHAR(4),
    numero_faltas                INTEGER,
    no_clases                    INTEGER,
    id_modalidad_sd              INTEGER,
    cve_carrera                  CHAR(3),
    cve_plan_estudios            INTEGER,
    generacion                   INTEGER,
    fecha_aplicacion_examen      DATETIME,
    fecha_entrega_calificaciones DATETIME,
    modifico                     VARCHAR(50),
    fecha_modificacion           DATETIME,
    bloqueada                    INTEGER NOT NULL DEFAULT 0,
    UNIQUE (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, numero_parcial, clave_tipo_examen)
);

-- The kardex: a student's recorded grade per subject, cycle, period and exam type, with the act
-- it came from (Actualiza_Kardex; the kardex procedures; BuscaCalificacionLaboratorio;
-- CCalcularNoOportunidad). estado_materia is 'A' passed or 'R' failed. bloqueada = 1 once
-- ActualizaCalificacionesOrdinarioBloqueadas has locked the grade.
CREATE TABLE Kardex (
    clave_unica                  INTEGER NOT NULL,
    cve_carrera                  CHAR(3),
    cve_plan_estudios            INTEGER,
    generacion                   INTEGER,
    clave_materia                INTEGER NOT NULL,
    clave_grupo                  INTEGER,
    clave_ciclo_escolar          CHAR(9) NOT NULL,
    periodo                      CHAR(2) NOT NULL,
    clave_tipo_examen            INTEGER NOT NULL,
    calificacion                 CHAR(4),
    estado_materia               CHAR(1),
    id_modalidad_sd              INTEGER,
    rpe_profesor                 INTEGER,
    fecha_acta                   DATETIME,
    numero_acta                  VARCHAR(20),
    fecha_entrega_calificaciones DATETIME,
    modifico                     VARCHAR(50),
    fecha_modificacion           DATETIME,
    bloqueada                    INTEGER NOT NULL DEFAULT 0,
    UNIQUE (clave_unica, clave_materia, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_tipo_examen)
);

-- Students registered for an exam that needs registration (extraordinary 2, title 3,
-- regularization 4, pasantía 5), with the month, the receipt number and the act
-- (Consulta_No_Recibo, Consulta_Capturas_Regu/_Pasantia, the _Regu2 and _AlumnosExamenes procedures).
CREATE TABLE AlumnosExamenes (
    clave_unica                  INTEGER NOT NULL,
    clave_materia                INTEGER NOT NULL,
    clave_grupo                  INTEGER,
    clave_ciclo_escolar          CHAR(9) NOT NULL,
    periodo                      CHAR(2) NOT NULL,
    clave_tipo_examen            INTEGER NOT NULL,
    mesregularizacion            INTEGER,
    rpe_profesor                 INTEGER,
    numero_recibo                VARCHAR(20),
    numero_acta                  VARCHAR(20),
    fecha_acta                   DATETIME,
    fecha_entrega_calificaciones DATETIME
);

-- A student's revalidated subjects: the grade of clave_materia_revalidada stands for the
-- enrolled subject clave_materia_inscribir. id_tipo_modalidad 5 recognised, 6 exempted;
-- cve_plan_estudios is the plan the revalidation belongs to (same plan as the subject's, or
-- another); clave_materia_opcion is the optional subject it may be taken as.
CREATE TABLE Revalidaciones (
    clave_unica              INTEGER NOT NULL,
    clave_materia_inscribir  INTEGER NOT NULL,
    clave_materia_revalidada INTEGER,
    clave_materia_intermedia INTEGER,
    clave_materia_opcion     INTEGER,
    id_tipo_modalidad        INTEGER,
    cve_plan_estudios        INTEGER
);

-- Authorisations for a failed subject clave_materia: the subject to take instead
-- (clave_materia_inscribir) or through (clave_materia_intermedia); clave_tipo_autorizacion 13 is
-- a revalidation with exception (Regresa_Datos_Materia_Buscar_Kardex).
CREATE TABLE Autorizaciones (
    clave_unica              INTEGER NOT NULL,
    clave_materia            INTEGER NOT NULL,
    clave_tipo_autorizacion  INTEGER NOT NULL,
    clave_materia_inscribir  INTEGER,
    clave_materia_intermedia INTEGER
);

-- Published exams of a group (Inserta_GrupoPublicado3): numero_examen is the partial number when
-- ordinario = 0 and the exam type when ordinario = 1.
CREATE TABLE GruposPublicados (
    clave_materia       INTEGER NOT NULL,
    clave_grupo         INTEGER NOT NULL,
    rpe_profesor        INTEGER,
    clave_ciclo_escolar CHAR(9) NOT NULL,
    periodo             CHAR(2) NOT NULL,
    numero_examen       INTEGER NOT NULL,
    ordinario           INTEGER NOT NULL DEFAULT 0,
    tipo_solicitud      INTEGER,
    ip                  VARCHAR(16),
    maquina             VARCHAR(80),
    ip2                 VARCHAR(16)
);

-- A teacher's weighting of each partial for a group (Consulta_PonderacionesxParcial2):
-- es_fraccion = 1 when ponderacion is a divisor, else a percentage.
CREATE TABLE PonderacionesxParcial (
    clave_materia       INTEGER NOT NULL,
    clave_grupo         INTEGER NOT NULL,
    rpe_profesor        INTEGER NOT NULL,
    clave_ciclo_escolar CHAR(9) NOT NULL,
    periodo             CHAR(2) NOT NULL,
    numero_parcial      INTEGER NOT NULL,
    ponderacion         INTEGER NOT NULL,
    es_fraccion         INTEGER NOT NULL DEFAULT 0,
    id_casosponderacion INTEGER NOT NULL DEFAULT 0
);

-- The English subject keys (Regresa_Claves_Ingles).
CREATE TABLE ClavesIngles (
    clave_materia INTEGER NOT NULL
);

-- The capture log (InsertaLogCapturaCalificaciones).
CREATE TABLE LogCapturaCalificaciones (
    clave_materia       INTEGER,
    clave_grupo         INTEGER,
    rpe_profesor        INTEGER,
    clave_plan_estudios INTEGER,
    clave_carrera       CHAR(3),
    clave_ciclo_escolar CHAR(9),
    periodo             CHAR(2),
    examen              INTEGER,
    ordinario           INTEGER,
    capturo             VARCHAR(256),
    log                 VARCHAR(300),
    aplicacion          INTEGER,
    captura_final       INTEGER,
    ip                  VARCHAR(40),
    maquina             VARCHAR(120),
    otros               VARCHAR(180)
);
