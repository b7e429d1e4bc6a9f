-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Consulta_Calificaciones_x_TipoExamen2: the group's kardex grades of one exam type in a cycle and
-- period, for the subject keys in @param (column valor1).

-- 0 the grades, highest first, grade in column 0
SELECT k.calificacion, k.clave_unica, k.clave_materia
FROM Kardex k
WHERE k.clave_materia IN (SELECT valor1 FROM param) AND k.clave_grupo = @grupo
  AND k.clave_ciclo_escolar = @ciclo AND k.periodo = @periodo
  AND k.clave_tipo_examen = @tipoExamen AND k.calificacion IS NOT NULL
ORDER BY CAST(k.calificacion AS REAL) DESC, k.clave_unica;

-- 1 each student's row: clave_unica, calificacion and the keys to write it back to the kardex
SELECT k.clave_unica, k.calificacion, k.clave_ciclo_escolar, k.periodo, k.clave_materia,
       k.clave_grupo, k.clave_tipo_examen, k.rpe_profesor, k.cve_plan_estudios, k.cve_carrera,
       k.generacion, k.id_modalidad_sd
FROM Kardex k
WHERE k.clave_materia IN (SELECT valor1 FROM param) AND k.clave_grupo = @grupo
  AND k.clave_ciclo_escolar = @ciclo AND k.periodo = @periodo
  AND k.clave_tipo_examen = @tipoExamen AND k.calificacion IS NOT NULL
ORDER BY k.clave_unica, k.clave_materia;

-- 2 how many grades of that exam type the group has captured but not yet in the kardex
SELECT COUNT(*) AS sin_kardex
FROM AlumnosParciales p
WHERE p.clave_materia IN (SELECT valor1 FROM param) AND p.clave_grupo = @grupo
  AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
  AND p.clave_tipo_examen = @tipoExamen
  AND NOT EXISTS (SELECT 1 FROM Kardex k
                  WHERE k.clave_unica = p.clave_unica AND k.clave_materia = p.clave_materia
                    AND k.clave_ciclo_escolar = p.clave_ciclo_escolar AND k.periodo = p.periodo
                    AND k.clave_tipo_examen = p.clave_tipo_examen);

-- 3 how many exams of that type the group's students registered for
SELECT COUNT(*) AS examenes
FROM AlumnosExamenes e
WHERE e.clave_materia IN (SELECT valor1 FROM param) AND e.clave_grupo = @grupo
  AND e.clave_ciclo_escolar = @ciclo AND e.periodo = @periodo
  AND e.clave_tipo_examen = @tipoExamen;
