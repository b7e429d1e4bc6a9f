-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Consulta_Capturas_Pasantia: the students registered for the group's pasantía exam (type 5) of
-- month @mes, with their receipt and the kardex grade recorded for that exam, if any.
SELECT e.clave_unica, e.clave_materia, e.clave_grupo, e.clave_tipo_examen, e.mesregularizacion,
       e.numero_recibo, e.numero_acta AS NUMERO_ACTA, e.fecha_acta, e.fecha_entrega_calificaciones,
       k.calificacion, k.estado_materia, k.id_modalidad_sd
FROM AlumnosExamenes e
LEFT JOIN Kardex k ON k.clave_unica = e.clave_unica AND k.clave_materia = e.clave_materia
                  AND k.clave_ciclo_escolar = e.clave_ciclo_escolar AND k.periodo = e.periodo
                  AND k.clave_tipo_examen = e.clave_tipo_examen
WHERE e.clave_materia = @clave_materia AND e.clave_grupo = @clave_grupo
  AND e.clave_ciclo_escolar = @ciclo AND e.periodo = @periodo
  AND e.mesregularizacion = @mes AND e.clave_tipo_examen = 5
ORDER BY e.clave_unica;
