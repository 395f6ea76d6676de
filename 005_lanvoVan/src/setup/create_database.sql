-- Creates the suite database.
CREATE DATABASE [<APP_DBNAME>]
GO
