-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- RegresaMateriaKardex_x_ClaveUnica_Regu2: a student's kardex rows for a subject in a career,
-- plan and generation that come from an exam the student registered for in month @mes
-- (AlumnosExamenes.mesregularizacion), oldest first.
SELECT k.clave_unica, k.cve_plan_estudios, k.cve_carrera, k.generacion, k.clave_materia,
       k.clave_tipo_examen, k.calificacion, k.id_modalidad_sd, k.estado_materia,
       k.clave_ciclo_escolar, k.periodo, k.fecha_acta
FROM Kardex k
WHERE k.clave_unica = @clave_unica AND k.clave_materia = @clave_materia
  AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan AND k.generacion = @generacion
  AND EXISTS (SELECT 1 FROM AlumnosExamenes e
              WHERE e.clave_unica = k.clave_unica AND e.clave_materia = k.clave_materia
                AND e.clave_ciclo_escolar = k.clave_ciclo_escolar AND e.periodo = k.periodo
                AND e.clave_tipo_examen = k.clave_tipo_examen AND e.mesregularizacion = @mes)
ORDER BY k.clave_ciclo_escolar, k.periodo, k.clave_tipo_examen;
