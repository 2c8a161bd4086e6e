-- Runs in master. ALTER DATABASE ... COLLATE needs the database to itself.
ALTER DATABASE [$dbName$] SET SINGLE_USER WITH ROLLBACK IMMEDIATE;
ALTER DATABASE [$dbName$] COLLATE $collation$;
ALTER DATABASE [$dbName$] SET MULTI_USER;
