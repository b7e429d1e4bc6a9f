-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- ActualizaCalificacionesBloqueadas: locks the group's captured grades, the partials (type 8) when
-- @ordinario = 0 and the other exam types when @ordinario = 1; a locked grade is no longer
-- rewritten by Inserta_parciales6. Answers how many of those grades are locked.
UPDATE AlumnosParciales SET bloqueada = 1
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND ((@ordinario = 0 AND clave_tipo_examen = 8) OR (@ordinario <> 0 AND clave_tipo_examen <> 8));

SELECT COUNT(*) AS calificaciones_bloqueadas
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND ((@ordinario = 0 AND clave_tipo_examen = 8) OR (@ordinario <> 0 AND clave_tipo_examen <> 8))
  AND bloqueada = 1;
