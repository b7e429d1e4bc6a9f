-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Inserta_GrupoPublicado3: records that the group published an exam (a partial when
-- @ordinario = 0, with @numero_examen its number; an exam type when @ordinario = 1). A group with
-- no enrolment is not recorded. First cell: 1 when the publication is recorded, 0 when not.
INSERT INTO GruposPublicados (clave_materia, clave_grupo, rpe_profesor, clave_ciclo_escolar, periodo,
                              numero_examen, ordinario, tipo_solicitud, ip, maquina, ip2)
SELECT @clave_materia, @clave_grupo, @rpe_profesor, @ciclo, @periodo,
       @numero_examen, @ordinario, @tipo_solicitud, @ip, @maquina, @ip2
WHERE EXISTS (SELECT 1 FROM Inscripciones i
              WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
                AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo)
  AND NOT EXISTS (SELECT 1 FROM GruposPublicados g
                  WHERE g.clave_materia = @clave_materia AND g.clave_grupo = @clave_grupo
                    AND g.rpe_profesor = @rpe_profesor
                    AND g.clave_ciclo_escolar = @ciclo AND g.periodo = @periodo
                    AND g.numero_examen = @numero_examen AND g.ordinario = @ordinario);

SELECT CASE WHEN EXISTS (SELECT 1 FROM GruposPublicados g
                         WHERE g.clave_materia = @clave_materia AND g.clave_grupo = @clave_grupo
                           AND g.rpe_profesor = @rpe_profesor
                           AND g.clave_ciclo_escolar = @ciclo AND g.periodo = @periodo
                           AND g.numero_examen = @numero_examen AND g.ordinario = @ordinario)
            THEN 1 ELSE 0 END AS resultado;
