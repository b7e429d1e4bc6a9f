-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_RevalidadasKardex_x_Alumno: one student's subjects revalidated for the enrolled subject,
-- and the kardex rows (acts) of those subjects in the student's career, plan and generation.

-- 0 the student's kardex rows of the revalidated subjects (may be empty)
SELECT k.clave_tipo_examen, k.clave_materia, k.fecha_acta, k.fecha_entrega_calificaciones,
       k.numero_acta AS NUMERO_ACTA, k.clave_ciclo_escolar, k.periodo
FROM Kardex k
WHERE k.clave_unica = @clave_unica
  AND k.cve_carrera = @carrera_alumno AND k.cve_plan_estudios = @plan_alumno
  AND k.generacion = @generacion
  AND k.clave_materia IN (SELECT r.clave_materia_revalidada FROM Revalidaciones r
                          WHERE r.clave_unica = @clave_unica AND r.clave_materia_inscribir = @clave_materia)
ORDER BY k.clave_materia, k.clave_ciclo_escolar, k.periodo, k.clave_tipo_examen;

-- 1 the student's revalidated subjects
SELECT DISTINCT r.clave_materia_revalidada
FROM Revalidaciones r
WHERE r.clave_unica = @clave_unica AND r.clave_materia_inscribir = @clave_materia
  AND r.clave_materia_revalidada IS NOT NULL
ORDER BY r.clave_materia_revalidada;
