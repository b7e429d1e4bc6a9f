-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- ActualizaCalificacionesOrdinarioBloqueadas: locks the kardex grades the teacher recorded for the
-- group in the cycle and period; a locked grade is no longer rewritten by Actualiza_Kardex.
-- Answers how many of them are locked. (@ordinario does not filter: kardex rows are final grades.)
UPDATE Kardex SET bloqueada = 1
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND rpe_profesor = @rpe_profesor;

SELECT COUNT(*) AS calificaciones_bloqueadas
FROM Kardex
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND rpe_profesor = @rpe_profesor AND bloqueada = 1;
