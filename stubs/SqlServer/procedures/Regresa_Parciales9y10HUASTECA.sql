-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_Parciales9y10HUASTECA: the grades captured in the group for partials 9 and 10.
SELECT clave_unica, numero_parcial, clave_tipo_examen, calificacion, numero_faltas,
       fecha_aplicacion_examen, fecha_entrega_calificaciones
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND numero_parcial IN (9, 10)
ORDER BY clave_unica, numero_parcial;
