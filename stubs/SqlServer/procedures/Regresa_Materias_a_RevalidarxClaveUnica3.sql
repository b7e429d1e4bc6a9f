-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_Materias_a_RevalidarxClaveUnica3: a student's revalidations of the enrolled subject in
-- one modality (@tipo_modalidad: 5 recognised, 6 exempted), split by the plan they belong to.

-- 0 same plan as the subject's (@plan_materia)
SELECT r.clave_materia_revalidada, r.clave_materia_inscribir
FROM Revalidaciones r
WHERE r.clave_unica = @clave_unica AND r.clave_materia_inscribir = @clave_materia
  AND r.id_tipo_modalidad = @tipo_modalidad AND r.cve_plan_estudios = @plan_materia
ORDER BY r.clave_materia_revalidada;

-- 1 another plan; the key the library takes (the option when @mismo_plan = 1, else the
--   revalidated subject) is present
SELECT r.clave_materia_opcion, r.clave_materia_revalidada
FROM Revalidaciones r
WHERE r.clave_unica = @clave_unica AND r.clave_materia_inscribir = @clave_materia
  AND r.id_tipo_modalidad = @tipo_modalidad AND r.cve_plan_estudios <> @plan_materia
  AND (CASE WHEN @mismo_plan = 1 THEN r.clave_materia_opcion ELSE r.clave_materia_revalidada END) IS NOT NULL
ORDER BY r.clave_materia_revalidada;

-- 2 the optional subjects the student chose: enrolled in this cycle and period
SELECT DISTINCT i.clave_materia
FROM Inscripciones i
WHERE i.clave_unica = @clave_unica AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
  AND i.clave_materia IN (SELECT r.clave_materia_opcion FROM Revalidaciones r WHERE r.clave_unica = @clave_unica)
ORDER BY i.clave_materia;
