-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Consulta_ExamenPublicado3: whether the group published the exam asked for, for the subject or
-- any of the subject keys in @param (column valor1). First cell: 0 not published; else the
-- published exam type: 8 for a partial (@ordinario = 0, @tipo_examen the partial number), the
-- exam type itself when @ordinario = 1 (1 ordinary, 9 partial average, 10 ordinary exam).
SELECT COALESCE((SELECT CASE WHEN g.ordinario = 0 THEN 8 ELSE g.numero_examen END
                 FROM GruposPublicados g
                 WHERE (g.clave_materia = @clave_materia OR g.clave_materia IN (SELECT valor1 FROM param))
                   AND g.clave_grupo = @clave_grupo AND g.rpe_profesor = @rpe_profesor
                   AND g.clave_ciclo_escolar = @ciclo AND g.periodo = @periodo
                   AND g.ordinario = @ordinario AND g.numero_examen = @tipo_examen
                 LIMIT 1), 0) AS examen_publicado;
