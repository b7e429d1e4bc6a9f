-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Inserta_parciales6: writes the student's grade of one partial (@clave_tipo_examen 8) or exam type,
-- with absences, classes and the exam's dates, into AlumnosParciales (new row or update of the
-- same student, group, cycle, period, partial and type). Refused when the student is not
-- enrolled in the group's subject or the grade was locked (ActualizaCalificacionesBloqueadas).
-- First cell: 1 written, -1 refused.
UPDATE AlumnosParciales
SET calificacion = @calif, numero_faltas = @faltas, no_clases = @no_clases,
    id_modalidad_sd = @id_modalidad_sd, cve_carrera = @carrera, cve_plan_estudios = @plan,
    generacion = @generacion, fecha_aplicacion_examen = @fecha_aplicacion_examen,
    fecha_entrega_calificaciones = @fecha_entrega_calificaciones,
    modifico = @modifico, fecha_modificacion = @fecha_modificacion
WHERE clave_unica = @clave_unica AND clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND numero_parcial = @no_parcial AND clave_tipo_examen = @clave_tipo_examen
  AND bloqueada = 0
  AND EXISTS (SELECT 1 FROM Inscripciones i
              WHERE i.clave_unica = @clave_unica AND i.clave_materia = @clave_materia
                AND i.clave_grupo = @clave_grupo
                AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo);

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
  AND NOT EXISTS (SELECT 1 FROM AlumnosParciales p
                  WHERE p.clave_unica = @clave_unica AND p.clave_materia = @clave_materia
                    AND p.clave_grupo = @clave_grupo
                    AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
                    AND p.numero_parcial = @no_parcial AND p.clave_tipo_examen = @clave_tipo_examen);

SELECT CASE WHEN EXISTS (SELECT 1 FROM Inscripciones i
                         WHERE i.clave_unica = @clave_unica AND i.clave_materia = @clave_materia
                           AND i.clave_grupo = @clave_grupo
                           AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo)
             AND NOT EXISTS (SELECT 1 FROM AlumnosParciales p
                             WHERE p.clave_unica = @clave_unica AND p.clave_materia = @clave_materia
                               AND p.clave_grupo = @clave_grupo
                               AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
                               AND p.numero_parcial = @no_parcial AND p.clave_tipo_examen = @clave_tipo_examen
                               AND p.bloqueada <> 0)
            THEN 1 ELSE -1 END AS resultado;
