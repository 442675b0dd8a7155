sp_configure 'allow updates', 1
GO
RECONFIGURE WITH OVERRIDE
GO
UPDATE sysdatabases SET status = 32768 WHERE name = '&&ZHiYiDBName&&'
GO
DBCC CHECKDB ('&&ZHiYiDBName&&')
GO
UPDATE sysdatabases SET status = 16 WHERE name = '&&ZHiYiDBName&&'
GO
sp_configure 'allow updates', 0
GO
RECONFIGURE WITH OVERRIDE
GO
