-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_RevalidadasKardex_x_AlumnosExamenes: the subjects revalidated for the enrolled subject
-- by the group's students, and their registered exams (with the month) in this cycle and period.

-- 0 the exam registrations of the revalidated subjects, of the group's students, in the cycle and
--   period (empty: nothing found)
SELECT e.clave_tipo_examen, e.clave_materia, e.fecha_acta, e.fecha_entrega_calificaciones,
       e.numero_acta AS NUMERO_ACTA, e.mesregularizacion, e.clave_unica
FROM AlumnosExamenes e
WHERE e.clave_ciclo_escolar = @ciclo AND e.periodo = @periodo
  AND EXISTS (SELECT 1
              FROM Inscripciones i
              JOIN Revalidaciones r ON r.clave_unica = i.clave_unica AND r.clave_materia_inscribir = i.clave_materia
              WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
                AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
                AND i.clave_unica = e.clave_unica AND r.clave_materia_revalidada = e.clave_materia)
ORDER BY e.clave_materia, e.clave_tipo_examen, e.mesregularizacion, e.clave_unica;

-- 1 the revalidated subjects
SELECT DISTINCT r.clave_materia_revalidada
FROM Revalidaciones r
JOIN Inscripciones i ON i.clave_unica = r.clave_unica AND i.clave_materia = r.clave_materia_inscribir
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
  AND r.clave_materia_revalidada IS NOT NULL
ORDER BY r.clave_materia_revalidada;
