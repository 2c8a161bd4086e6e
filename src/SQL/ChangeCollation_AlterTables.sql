-- Runs in the database whose collation changed. Moves every char, varchar, nchar and nvarchar
-- column of its tables to the new database collation.
DECLARE @sql nvarchar(max) = N'';
SELECT @sql = @sql + N'ALTER TABLE ' + QUOTENAME(SCHEMA_NAME(t.schema_id)) + N'.' + QUOTENAME(t.name)
    + N' ALTER COLUMN ' + QUOTENAME(c.name) + N' ' + ty.name + N'('
    + CASE WHEN c.max_length = -1 THEN N'max'
           WHEN ty.name IN (N'nchar', N'nvarchar') THEN CAST(c.max_length / 2 AS nvarchar(10))
           ELSE CAST(c.max_length AS nvarchar(10)) END
    + N') COLLATE DATABASE_DEFAULT' + CASE WHEN c.is_nullable = 1 THEN N' NULL;' ELSE N' NOT NULL;' END
FROM sys.columns AS c
INNER JOIN sys.tables AS t ON t.object_id = c.object_id
INNER JOIN sys.types AS ty ON ty.user_type_id = c.user_type_id
WHERE ty.name IN (N'char', N'varchar', N'nchar', N'nvarchar')
    AND c.collation_name <> CAST(DATABASEPROPERTYEX(DB_NAME(), 'Collation') AS sysname);
EXEC sp_executesql @sql;
