-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Consulta_No_Recibo: the students registered for the teacher's exam of that type, subject and
-- month who have no receipt number.
SELECT e.clave_unica, e.clave_materia, e.clave_grupo, e.clave_tipo_examen, e.mesregularizacion
FROM AlumnosExamenes e
WHERE e.clave_ciclo_escolar = @ciclo AND e.periodo = @periodo
  AND e.clave_materia = @materia AND e.mesregularizacion = @mes
  AND e.clave_tipo_examen = @tipo_examen AND e.rpe_profesor = @rpe_profesor
  AND TRIM(COALESCE(e.numero_recibo, '')) = ''
ORDER BY e.clave_unica;
