-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- ObtenerNumeroParciales: the number of partials of the subject in that plan and career (read
-- with ExecuteScalar; no row gives the library's 0). The career comes as an int.
SELECT numero_parciales
FROM MateriasxPlanEstudio
WHERE clave_materia = @ClaveMateria
  AND clave_plan_estudios = @ClavePlanEstudios
  AND CAST(clave_carrera AS INTEGER) = @ClaveCarrera
LIMIT 1;
