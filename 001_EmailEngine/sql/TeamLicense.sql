-- The TeamLicense database: the company databases the E-mail Engine serves. The engine reads
-- tblSEC_WinTeamDatabases from the procedure SYS_GetAvailableEmails it creates here.
CREATE TABLE dbo.tblSEC_WinTeamDatabases (
    DatabaseName varchar(128) NOT NULL,
    ClientNumber int NOT NULL
)
GO
