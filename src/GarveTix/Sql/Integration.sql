-- The integration database's tables that the jobs read (T-SQL).
-- Meter reading jobs for AssignJobsFromDatabase: rows whose Sched is null are sent, then stamped.
CREATE TABLE [NewMeterReading] (
    [id] INT IDENTITY(1,1) PRIMARY KEY,
    [Company] NVARCHAR(MAX),
    [MeterNumber] NVARCHAR(MAX),
    [Address] NVARCHAR(MAX),
    [Sched] DATETIME
);
-- Total station readings for TotalStationMonitor (Queries/TotalStation.sql).
CREATE TABLE [TotalStationReading] (
    [StationID] INT,
    [m_SiteName] NVARCHAR(MAX),
    [m_StationId] INT,
    [m_StationName] NVARCHAR(MAX),
    [dH] FLOAT,
    [dN] FLOAT,
    [dE] FLOAT,
    [X] FLOAT,
    [Y] FLOAT,
    [Z] FLOAT,
    [MinLogTime] DATETIME,
    [MaxLogTime] DATETIME
);
