-- Stands in for the backup script of the branch database that the central's install/db.zip brings;
-- the WinApp's Respaldar item stamps the file's name and runs it (SQL Server stand-in: SqlServerBackup).
BACKUP DATABASE alratecsuc TO DISK = 'C:\www\pos\db\pos.bak'
GO
