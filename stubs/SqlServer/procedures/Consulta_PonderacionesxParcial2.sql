-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Consulta_PonderacionesxParcial2: the teacher's weightings of the group's partials.

-- 0 the teacher's weighting per partial, numero_parcial first (never 0); a single row of zeros
--   when the teacher has none
SELECT numero_parcial, ponderacion, es_fraccion, id_casosponderacion
FROM PonderacionesxParcial
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo AND rpe_profesor = @rpe_profesor
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
UNION ALL
SELECT 0, 0, 0, 0
WHERE NOT EXISTS (SELECT 1 FROM PonderacionesxParcial
                  WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
                    AND rpe_profesor = @rpe_profesor
                    AND clave_ciclo_escolar = @ciclo AND periodo = @periodo)
ORDER BY 1;

-- 1 the weighting defined for the kardex subject (@clave_materia_kardex), per partial
SELECT clave_materia, clave_carrera, clave_plan_estudios, numero_parcial, ponderacion, automatica
FROM MateriasPonderaciones
WHERE clave_materia = @clave_materia_kardex
ORDER BY clave_carrera, clave_plan_estudios, numero_parcial;

-- 2 the partials with grades captured in the group
SELECT DISTINCT numero_parcial
FROM AlumnosParciales
WHERE clave_materia = @clave_materia AND clave_grupo = @clave_grupo
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
  AND clave_tipo_examen = 8 AND TRIM(COALESCE(calificacion, '')) <> ''
ORDER BY numero_parcial;
