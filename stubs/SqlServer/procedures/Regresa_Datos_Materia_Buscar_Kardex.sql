-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_Datos_Materia_Buscar_Kardex: what decides which subject keys to search in the kardex
-- for a group, in the order Regresa_ListaClaves_Buscar_Kardex reads them.

-- 0 the group's enrolment in the subject
SELECT i.clave_unica, i.cve_carrera, i.cve_plan_estudios, i.generacion
FROM Inscripciones i
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
ORDER BY i.clave_unica;

-- 1 the subjects revalidated for it by the group's students
SELECT DISTINCT r.clave_materia_revalidada AS clave_materia_revalidacion_normal
FROM Revalidaciones r
JOIN Inscripciones i ON i.clave_unica = r.clave_unica AND i.clave_materia = r.clave_materia_inscribir
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
  AND r.clave_materia_revalidada IS NOT NULL;

-- 2 the group's students who failed the subject in an earlier cycle or period, with the number
--   of failed opportunities
SELECT k.cve_plan_estudios, k.clave_unica, COUNT(*) AS num_oportunidad
FROM Kardex k
JOIN Inscripciones i ON i.clave_unica = k.clave_unica AND i.clave_materia = k.clave_materia
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
  AND TRIM(k.estado_materia) = 'R'
  AND NOT (k.clave_ciclo_escolar = @ciclo AND k.periodo = @periodo)
GROUP BY k.cve_plan_estudios, k.clave_unica
ORDER BY k.clave_unica;

-- 3 the study plan of the subject in the career
SELECT clave_plan_estudios
FROM MateriasxPlanEstudio
WHERE clave_materia = @clave_materia AND clave_carrera = @carrera
ORDER BY clave_plan_estudios;

-- 4 the authorisations of the group's students for this subject
SELECT a.clave_unica, a.clave_tipo_autorizacion, a.clave_materia_inscribir, a.clave_materia_intermedia
FROM Autorizaciones a
JOIN Inscripciones i ON i.clave_unica = a.clave_unica AND i.clave_materia = a.clave_materia
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
ORDER BY a.clave_unica;

-- 5 the group's captured grades (empty: the group has not been graded)
SELECT p.clave_unica, p.numero_parcial, p.clave_tipo_examen, p.calificacion
FROM AlumnosParciales p
WHERE p.clave_materia = @clave_materia AND p.clave_grupo = @grupo
  AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
  AND TRIM(COALESCE(p.calificacion, '')) <> ''
ORDER BY p.clave_unica, p.clave_tipo_examen, p.numero_parcial;
