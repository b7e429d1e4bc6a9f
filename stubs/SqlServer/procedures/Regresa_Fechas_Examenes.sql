-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_Fechas_Examenes: the dates of the group's exams, taken from the grades captured for it
-- (AlumnosParciales), in TABLA_FECHAS order: ORD (type 1), EXTRA (2), TITULO (3), PP (9), EO (10),
-- EE (11), PARC (8, one row per partial). Application date first, delivery date second (PARC is
-- read by position), and numero_parcial in PARC. A type with no dated capture gives an empty set.
-- The teacher (@rpe_profesor) is not kept with the captures, so it does not filter.
SELECT fecha_aplicacion_examen, fecha_entrega_calificaciones AS fecha_entrega_Calificaciones
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 1 AND fecha_aplicacion_examen IS NOT NULL
ORDER BY fecha_aplicacion_examen LIMIT 1;

SELECT fecha_aplicacion_examen, fecha_entrega_calificaciones AS fecha_entrega_Calificaciones
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 2 AND fecha_aplicacion_examen IS NOT NULL
ORDER BY fecha_aplicacion_examen LIMIT 1;

SELECT fecha_aplicacion_examen, fecha_entrega_calificaciones AS fecha_entrega_Calificaciones
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 3 AND fecha_aplicacion_examen IS NOT NULL
ORDER BY fecha_aplicacion_examen LIMIT 1;

SELECT fecha_aplicacion_examen, fecha_entrega_calificaciones AS fecha_entrega_Calificaciones
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 9 AND fecha_aplicacion_examen IS NOT NULL
ORDER BY fecha_aplicacion_examen LIMIT 1;

SELECT fecha_aplicacion_examen, fecha_entrega_calificaciones AS fecha_entrega_Calificaciones
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 10 AND fecha_aplicacion_examen IS NOT NULL
ORDER BY fecha_aplicacion_examen LIMIT 1;

SELECT fecha_aplicacion_examen, fecha_entrega_calificaciones AS fecha_entrega_Calificaciones
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 11 AND fecha_aplicacion_examen IS NOT NULL
ORDER BY fecha_aplicacion_examen LIMIT 1;

SELECT MIN(fecha_aplicacion_examen) AS fecha_aplicacion_examen,
       MIN(fecha_entrega_calificaciones) AS fecha_entrega_Calificaciones,
       numero_parcial
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 8 AND fecha_aplicacion_examen IS NOT NULL
GROUP BY numero_parcial
ORDER BY numero_parcial;
