-- Runs as one batch: rebuilds every index of every user table.
DECLARE @sql nvarchar(max) = N''
SELECT @sql = @sql + N'ALTER INDEX ALL ON ' + quotename(s.name) + N'.' + quotename(t.name) + N' REBUILD; '
FROM sys.tables t JOIN sys.schemas s ON t.schema_id = s.schema_id
EXEC sp_executesql @sql
