-- The tables the site uses. Runs on SQL Server as it is; the SQL Server stand-in (stubs/SqlServer) runs
-- it on SQLite when it creates its database file.
CREATE TABLE [dbo].[_Users] (
    [Username] nvarchar(50) NOT NULL PRIMARY KEY,
    [Pwd] nvarchar(44) NOT NULL,
    [salt] nvarchar(44) NOT NULL
);

CREATE TABLE [dbo].[STATS] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT (NEWID()),
    [CALLSIGN] nvarchar(20) NULL,
    [FULLNAME] nvarchar(100) NULL,
    [VATID] nvarchar(20) NULL,
    [EMAIL] nvarchar(100) NULL,
    [HRS_PILOT] float NULL,
    [HRS_ATC] float NULL,
    [DISCORD] nvarchar(50) NULL,
    [DISCORD_ID] nvarchar(50) NULL,
    [LAST_UPDATE] datetime NULL DEFAULT (GETDATE()),
    [VATRAT_ID] nvarchar(10) NULL,
    [VATRAT_LONG] nvarchar(50) NULL,
    [VATRAT_SHORT] nvarchar(10) NULL,
    [PILOTRAT_ID] nvarchar(10) NULL,
    [PILOTRAT_LONG] nvarchar(50) NULL,
    [PILOTRAT_SHORT] nvarchar(10) NULL,
    [CODE] nvarchar(400) NULL,
    [TKN] nvarchar(2000) NULL
);
