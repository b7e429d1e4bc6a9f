-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_Claves_Ingles: the English subject keys.
SELECT clave_materia
FROM ClavesIngles
ORDER BY clave_materia;
