-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Consulta_Capturas7: the capture data of a group, in TABLAS order from INSCRIP (0) to FALTAS (7).
-- The stand-in keeps no subject areas, so AREA (4) comes back empty, and nothing after FALTAS
-- (sinodal changes, groups per teacher, payments...) is kept here, so those sets are not returned.
-- @examen_regu and @ordinario do not filter: each row says whether it is a partial (type 8).

-- 0 INSCRIP: the students enrolled in the group
SELECT i.clave_unica, i.clave_materia, i.clave_grupo, i.cve_carrera, i.cve_plan_estudios, i.generacion
FROM Inscripciones i
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
ORDER BY i.clave_unica;

-- 1 PARCIAL_PUB: the group's published exams (partial number, or exam type when ordinario = 1)
--   with the dates captured for them
SELECT g.clave_materia, g.numero_examen AS numero_parcial,
       CASE WHEN g.ordinario = 0 THEN 8 ELSE g.numero_examen END AS clave_tipo_examen,
       g.ordinario, g.rpe_profesor,
       (SELECT MIN(p.fecha_aplicacion_examen) FROM AlumnosParciales p
        WHERE p.clave_materia = g.clave_materia AND p.clave_grupo = g.clave_grupo
          AND p.clave_ciclo_escolar = g.clave_ciclo_escolar AND p.periodo = g.periodo
          AND ((g.ordinario = 0 AND p.clave_tipo_examen = 8 AND p.numero_parcial = g.numero_examen)
               OR (g.ordinario <> 0 AND p.clave_tipo_examen = g.numero_examen))) AS fecha_aplicacion_examen,
       (SELECT MIN(p.fecha_entrega_calificaciones) FROM AlumnosParciales p
        WHERE p.clave_materia = g.clave_materia AND p.clave_grupo = g.clave_grupo
          AND p.clave_ciclo_escolar = g.clave_ciclo_escolar AND p.periodo = g.periodo
          AND ((g.ordinario = 0 AND p.clave_tipo_examen = 8 AND p.numero_parcial = g.numero_examen)
               OR (g.ordinario <> 0 AND p.clave_tipo_examen = g.numero_examen))) AS fecha_entrega_calificaciones
FROM GruposPublicados g
WHERE g.clave_materia = @clave_materia AND g.clave_grupo = @clave_grupo
  AND g.clave_ciclo_escolar = @ciclo AND g.periodo = @periodo
ORDER BY g.ordinario, g.numero_examen;

-- 2 CALIF_NO_PUB: the grades captured in the group whose exam is not published yet
SELECT p.clave_unica, p.clave_materia, p.numero_parcial, p.clave_tipo_examen,
       CASE WHEN p.clave_tipo_examen = 8 THEN 0 ELSE 1 END AS ordinario,
       p.calificacion, p.numero_faltas, p.id_modalidad_sd,
       p.fecha_aplicacion_examen, p.fecha_entrega_calificaciones
FROM AlumnosParciales p
WHERE p.clave_materia = @clave_materia AND p.clave_grupo = @clave_grupo
  AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
  AND NOT EXISTS (SELECT 1 FROM GruposPublicados g
                  WHERE g.clave_materia = p.clave_materia AND g.clave_grupo = p.clave_grupo
                    AND g.clave_ciclo_escolar = p.clave_ciclo_escolar AND g.periodo = p.periodo
                    AND ((g.ordinario = 0 AND p.clave_tipo_examen = 8 AND g.numero_examen = p.numero_parcial)
                         OR (g.ordinario <> 0 AND p.clave_tipo_examen = g.numero_examen)))
ORDER BY p.clave_unica, p.clave_tipo_examen, p.numero_parcial;

-- 3 KARDEX: the kardex rows of the group's students for the subject
SELECT k.clave_unica, k.clave_materia, k.clave_ciclo_escolar, k.periodo, k.clave_tipo_examen,
       k.calificacion, k.estado_materia, k.id_modalidad_sd, k.cve_carrera, k.cve_plan_estudios,
       k.generacion, k.fecha_acta, k.fecha_entrega_calificaciones, k.numero_acta AS NUMERO_ACTA
FROM Kardex k
WHERE k.clave_materia = @clave_materia
  AND k.clave_unica IN (SELECT i.clave_unica FROM Inscripciones i
                        WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
                          AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo)
ORDER BY k.clave_unica, k.clave_ciclo_escolar, k.periodo, k.clave_tipo_examen;

-- 4 AREA: not kept by the stand-in (always empty)
SELECT NULL AS area WHERE 0;

-- 5 NO_CLASES: the number of classes given in each partial
SELECT p.numero_parcial, MAX(p.no_clases) AS no_clases
FROM AlumnosParciales p
WHERE p.clave_materia = @clave_materia AND p.clave_grupo = @clave_grupo
  AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
  AND p.clave_tipo_examen = 8 AND p.no_clases IS NOT NULL
GROUP BY p.numero_parcial
ORDER BY p.numero_parcial;

-- 6 INSCRIP_REV: the revalidations of the group's students for the subject
SELECT r.clave_unica, r.id_tipo_modalidad, r.clave_materia_revalidada AS clave_materia_insertar,
       r.clave_materia_intermedia
FROM Revalidaciones r
JOIN Inscripciones i ON i.clave_unica = r.clave_unica AND i.clave_materia = r.clave_materia_inscribir
WHERE i.clave_materia = @clave_materia AND i.clave_grupo = @clave_grupo
  AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
ORDER BY r.clave_unica;

-- 7 FALTAS: each student's absences per partial
SELECT p.clave_unica, p.numero_parcial, p.numero_faltas
FROM AlumnosParciales p
WHERE p.clave_materia = @clave_materia AND p.clave_grupo = @clave_grupo
  AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
  AND p.clave_tipo_examen = 8 AND p.numero_faltas IS NOT NULL
ORDER BY p.clave_unica, p.numero_parcial;
