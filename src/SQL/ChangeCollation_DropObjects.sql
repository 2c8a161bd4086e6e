-- Runs in the database whose collation changes. Drops its views, procedures and functions, which
-- can bind to the old collation; the deployment creates them again from the profile afterwards.
DECLARE @sql nvarchar(max) = N'';
SELECT @sql = @sql + N'DROP ' + CASE o.type WHEN 'V' THEN N'VIEW' WHEN 'P' THEN N'PROCEDURE' ELSE N'FUNCTION' END
    + N' ' + QUOTENAME(SCHEMA_NAME(o.schema_id)) + N'.' + QUOTENAME(o.name) + N';'
FROM sys.objects AS o
WHERE o.type IN ('V', 'P', 'FN', 'IF', 'TF') AND o.is_ms_shipped = 0;
EXEC sp_executesql @sql;
