-- Funciones de SQL Server que usa el SQL del programa, y el esquema dbo.

CREATE SCHEMA dbo;

-- ISNULL(a, b) de T-SQL: b cuando a es NULL (tipos compatibles, p. ej. ISNULL(COUNT(1), 0)).
CREATE FUNCTION isnull(a anycompatible, b anycompatible) RETURNS anycompatible
LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE(a, b)';

-- GETDATE() de T-SQL: fecha y hora locales.
CREATE FUNCTION getdate() RETURNS timestamp
LANGUAGE sql STABLE AS 'SELECT LOCALTIMESTAMP';

-- Ruta de un documento de la gestión documental, relativa a PATHFICHEROS. Un nombre que empieza
-- por su número y "_" va a la carpeta de ese número: se quitan sus 2 últimas cifras, el resto se
-- rellena a 8 con ceros y se parte en pares ("123456_F.pdf" da "\00\00\12\34\123456_F.pdf"); con 2
-- cifras o menos va a "\00\00\00\00". Un documento que ya trae carpeta ("\") se devuelve tal cual.
CREATE FUNCTION dbo.DamePathFicheros(aDocumento text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE
        WHEN strpos(aDocumento, '\') > 0 THEN aDocumento
        WHEN length(n) <= 2 THEN '\00\00\00\00\' || aDocumento
        ELSE '\' || substr(r, 1, 2) || '\' || substr(r, 3, 2) || '\' || substr(r, 5, 2) || '\' || substr(r, 7, 2) || '\' || aDocumento
    END
    FROM (SELECT n, right('00000000' || left(n, greatest(length(n) - 2, 0)), 8) AS r
          FROM (SELECT split_part(aDocumento, '_', 1) AS n) x) y
$$;
