-- Part of the SQL Server stand-in (stubs/SqlServer), for running the Comunes library here.
-- Regresa_CiclosEscolares: every school cycle and period with the end of its term.
SELECT clave_ciclo_escolar, periodo, fin_semestre
FROM CiclosEscolares
ORDER BY clave_ciclo_escolar, periodo;
