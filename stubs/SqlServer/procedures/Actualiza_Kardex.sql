-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Actualiza_Kardex: writes the student's kardex grade of one exam type for the subject in a cycle
-- and period (new row, or update of the row of the same student, career, plan, generation,
-- subject, cycle, period and type). Refused when the student is not enrolled in the group
-- (@clave_grupo, cycle, period) for this subject or for a subject it is revalidated for, or when
-- the row was locked (ActualizaCalificacionesOrdinarioBloqueadas). First cell: 1 written, -1 refused.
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
ON CONFLICT (clave_unica, clave_materia, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_tipo_examen)
DO UPDATE SET calificacion = excluded.calificacion, estado_materia = excluded.estado_materia,
              id_modalidad_sd = excluded.id_modalidad_sd, clave_grupo = excluded.clave_grupo,
              rpe_profesor = excluded.rpe_profesor, modifico = excluded.modifico,
              fecha_modificacion = excluded.fecha_modificacion
WHERE bloqueada = 0;

SELECT CASE WHEN changes() > 0 THEN 1 ELSE -1 END AS resultado;
