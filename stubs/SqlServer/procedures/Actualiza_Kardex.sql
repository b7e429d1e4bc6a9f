-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Actualiza_Kardex: writes the student's kardex grade of one exam type for the subject in a cycle
-- and period (new row, or update of the row of the same student, career, plan, generation,
-- subject, cycle, period and type). Refused when the student is not enrolled in the group
-- (@clave_grupo, cycle, period) for this subject or for a subject it is revalidated for, or when
-- the row was locked (ActualizaCalificacionesOrdinarioBloqueadas). First cell: 1 written, -1 refused.
UPDATE Kardex
SET calificacion = @calif, estado_materia = @edo_materia, id_modalidad_sd = @tipo_sd,
    clave_grupo = @clave_grupo, rpe_profesor = @rpe_profesor,
    modifico = @modifico, fecha_modificacion = @fecha_modificacion
WHERE clave_unica = @clave_unica AND clave_materia = @clave_materia
  AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_tipo_examen = @tipo_examen
  AND bloqueada = 0
  AND EXISTS (SELECT 1 FROM Inscripciones i
              WHERE i.clave_unica = @clave_unica AND i.clave_grupo = @clave_grupo
                AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
                AND (i.clave_materia = @clave_materia
                     OR EXISTS (SELECT 1 FROM Revalidaciones r
                                WHERE r.clave_unica = i.clave_unica
                                  AND r.clave_materia_inscribir = i.clave_materia
                                  AND r.clave_materia_revalidada = @clave_materia)));

INSERT INTO Kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_grupo,
                    clave_ciclo_escolar, periodo, clave_tipo_examen, calificacion, estado_materia,
                    id_modalidad_sd, rpe_profesor, modifico, fecha_modificacion)
SELECT @clave_unica, @carrera, @plan, @generacion, @clave_materia, @clave_grupo,
       @ciclo, @periodo, @tipo_examen, @calif, @edo_materia,
       @tipo_sd, @rpe_profesor, @modifico, @fecha_modificacion
WHERE EXISTS (SELECT 1 FROM Inscripciones i
              WHERE i.clave_unica = @clave_unica AND i.clave_grupo = @clave_grupo
                AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
                AND (i.clave_materia = @clave_materia
                     OR EXISTS (SELECT 1 FROM Revalidaciones r
                                WHERE r.clave_unica = i.clave_unica
                                  AND r.clave_materia_inscribir = i.clave_materia
                                  AND r.clave_materia_revalidada = @clave_materia)))
  AND NOT EXISTS (SELECT 1 FROM Kardex k
                  WHERE k.clave_unica = @clave_unica AND k.clave_materia = @clave_materia
                    AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                    AND k.generacion = @generacion
                    AND k.clave_ciclo_escolar = @ciclo AND k.periodo = @periodo
                    AND k.clave_tipo_examen = @tipo_examen);

SELECT CASE WHEN EXISTS (SELECT 1 FROM Inscripciones i
                         WHERE i.clave_unica = @clave_unica AND i.clave_grupo = @clave_grupo
                           AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
                           AND (i.clave_materia = @clave_materia
                                OR EXISTS (SELECT 1 FROM Revalidaciones r
                                           WHERE r.clave_unica = i.clave_unica
                                             AND r.clave_materia_inscribir = i.clave_materia
                                             AND r.clave_materia_revalidada = @clave_materia)))
             AND NOT EXISTS (SELECT 1 FROM Kardex k
                             WHERE k.clave_unica = @clave_unica AND k.clave_materia = @clave_materia
                               AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                               AND k.generacion = @generacion
                               AND k.clave_ciclo_escolar = @ciclo AND k.periodo = @periodo
                               AND k.clave_tipo_examen = @tipo_examen AND k.bloqueada <> 0)
            THEN 1 ELSE -1 END AS resultado;
