-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_CalificacionesxClaveMateria2: the grades captured for the subject keys in @param
-- (column valor1) in a cycle and period, for one exam type, in REG_CALIFxCVEMAT order.

-- 0 PARCIALES: the captured grades of that exam type
SELECT p.clave_unica, p.clave_materia, p.clave_grupo, p.numero_parcial, p.clave_tipo_examen,
       p.calificacion, p.numero_faltas, p.id_modalidad_sd
FROM AlumnosParciales p
WHERE p.clave_materia IN (SELECT valor1 FROM param)
  AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
  AND p.clave_tipo_examen = @clave_tipo_examen
ORDER BY p.clave_materia, p.clave_grupo, p.clave_unica, p.numero_parcial;

-- 1 GPO_PROFMAT: the groups of those subjects and their teachers (from their publications)
SELECT DISTINCT g.clave_materia, g.clave_grupo, g.rpe_profesor
FROM GruposPublicados g
WHERE g.clave_materia IN (SELECT valor1 FROM param)
  AND g.clave_ciclo_escolar = @ciclo AND g.periodo = @periodo
ORDER BY g.clave_materia, g.clave_grupo;

-- 2 GPO_PARCIALES: per group, the partials (or exams) captured and how many grades each has
SELECT p.clave_materia, p.clave_grupo, p.numero_parcial, COUNT(*) AS capturados
FROM AlumnosParciales p
WHERE p.clave_materia IN (SELECT valor1 FROM param)
  AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
  AND p.clave_tipo_examen = @clave_tipo_examen
GROUP BY p.clave_materia, p.clave_grupo, p.numero_parcial
ORDER BY p.clave_materia, p.clave_grupo, p.numero_parcial;

-- 3 MAT_REPETIDAS: those students who already have the subject in the kardex of an earlier
--   cycle or period
SELECT DISTINCT k.clave_unica, k.clave_materia
FROM Kardex k
WHERE k.clave_materia IN (SELECT valor1 FROM param)
  AND (k.clave_ciclo_escolar || '-' || k.periodo) < (@ciclo || '-' || @periodo)
  AND k.clave_unica IN (SELECT p.clave_unica FROM AlumnosParciales p
                        WHERE p.clave_materia = k.clave_materia
                          AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
                          AND p.clave_tipo_examen = @clave_tipo_examen)
ORDER BY k.clave_unica, k.clave_materia;

-- 4 TIENE_PONDERACION: the subjects that have a weighting
SELECT DISTINCT m.clave_materia
FROM MateriasPonderaciones m
WHERE m.clave_materia IN (SELECT valor1 FROM param)
ORDER BY m.clave_materia;
