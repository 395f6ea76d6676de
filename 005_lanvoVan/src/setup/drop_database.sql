-- Drops the suite database when the installer is asked to.
IF DB_ID(N'<APP_DBNAME>') IS NOT NULL DROP DATABASE [<APP_DBNAME>]
GO
