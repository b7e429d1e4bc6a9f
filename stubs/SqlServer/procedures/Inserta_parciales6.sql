-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Inserta_parciales6: writes the student's grade of one partial (@clave_tipo_examen 8) or exam type,
-- with absences, classes and the exam's dates, into AlumnosParciales (new row or update of the
-- same student, group, cycle, period, partial and type). Refused when the student is not
-- enrolled in the group's subject or the grade was locked (ActualizaCalificacionesBloqueadas).
-- First cell: 1 written, -1 refused.
INSERT INTO AlumnosParciales (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo,
                              numero_parcial, clave_tipo_examen, calificacion, numero_faltas, no_clases,
                              id_modalidad_sd, cve_carrera, cve_plan_estudios, generacion,
                              fecha_aplicacion_examen, fecha_entrega_calificaciones,
                              modifico, fecha_modificacion)
SELECT @clave_unica, @clave_materia, @clave_grupo, @ciclo, @periodo,
       @no_parcial, @clave_tipo_examen, @calif, @faltas, @no_clases,
       @id_modalidad_sd, @carrera, @plan, @generacion,
       @fecha_aplicacion_examen, @fecha_entrega_calificaciones,
       @modifico, @fecha_modificacion
WHERE EXISTS (SELECT 1 FROM Inscripciones i
              WHERE i.clave_unica = @clave_unica AND i.clave_materia = @clave_materia
                AND i.clave_grupo = @clave_grupo
                AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo)
ON CONFLICT (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, numero_parcial, clave_tipo_examen)
DO UPDATE SET calificacion = excluded.calificacion, numero_faltas = excluded.numero_faltas,
              no_clases = excluded.no_clases, id_modalidad_sd = excluded.id_modalidad_sd,
              cve_carrera = excluded.cve_carrera, cve_plan_estudios = excluded.cve_plan_estudios,
              generacion = excluded.generacion, fecha_aplicacion_examen = excluded.fecha_aplicacion_examen,
              fecha_entrega_calificaciones = excluded.fecha_entrega_calificaciones,
              modifico = excluded.modifico, fecha_modificacion = excluded.fecha_modificacion
WHERE bloqueada = 0;

SELECT CASE WHEN changes() > 0 THEN 1 ELSE -1 END AS resultado;
