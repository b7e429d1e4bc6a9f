-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- RegresaMateriaKardex_x_ClaveUnica3: a student's kardex rows for a subject in a career, plan and
-- generation, oldest first.
SELECT clave_unica, cve_plan_estudios, cve_carrera, generacion, clave_materia, clave_tipo_examen,
       calificacion, id_modalidad_sd, estado_materia, clave_ciclo_escolar, periodo, fecha_acta
FROM Kardex
WHERE clave_unica = @clave_unica AND clave_materia = @clave_materia
  AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion
ORDER BY clave_ciclo_escolar, periodo, clave_tipo_examen;
