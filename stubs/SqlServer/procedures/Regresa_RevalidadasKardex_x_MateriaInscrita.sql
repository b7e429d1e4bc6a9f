-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_RevalidadasKardex_x_MateriaInscrita: the subjects revalidated for the enrolled subject
-- by the group's students, and the acts of their kardex grades in this cycle and period.

-- 0 the kardex rows (acts) of the revalidated subjects, of the group's students, in the cycle and
--   period (empty: nothing found)
SELECT k.clave_tipo_examen, k.clave_materia, k.fecha_acta, k.fecha_entrega_calificaciones,
       k.numero_acta AS NUMERO_ACTA, k.clave_unica
FROM Kardex k
WHERE k.clave_ciclo_escolar = @ciclo AND k.periodo = @periodo
  AND EXISTS (SELECT 1
              FROM Inscripciones i
              JOIN Revalidaciones r ON r.clave_unica = i.clave_unica AND r.clave_materia_inscribir = i.clave_materia
              WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
                AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
                AND i.clave_unica = k.clave_unica AND r.clave_materia_revalidada = k.clave_materia)
ORDER BY k.clave_materia, k.clave_tipo_examen, k.clave_unica;

-- 1 the revalidated subjects
SELECT DISTINCT r.clave_materia_revalidada
FROM Revalidaciones r
JOIN Inscripciones i ON i.clave_unica = r.clave_unica AND i.clave_materia = r.clave_materia_inscribir
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
  AND r.clave_materia_revalidada IS NOT NULL
ORDER BY r.clave_materia_revalidada;
