-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- InsertaLogCapturaCalificaciones: stores one row of the capture log. First cell: 1 stored.
INSERT INTO LogCapturaCalificaciones (clave_materia, clave_grupo, rpe_profesor, clave_plan_estudios,
                                      clave_carrera, clave_ciclo_escolar, periodo, examen, ordinario,
                                      capturo, log, aplicacion, captura_final, ip, maquina, otros)
VALUES (@clave_materia, @clave_grupo, @rpe_profesor, @plan, @carrera, @ciclo, @periodo, @examen,
        @ordinario, @capturo, @log, @aplicacion, @captura_final, @ip, @maquina, @otros);

SELECT CASE WHEN changes() = 1 THEN 1 ELSE -1 END AS resultado;
