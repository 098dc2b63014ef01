-- Tables of the integration database (IntergrationDatabase) that the GarveTix tasks read.

-- AssignJobsFromDatabase: the company's assigned rows go to a CSV; once it is uploaded, their assigned is cleared.
CREATE TABLE [dbo].[NewMeterReading] (
    [id] [int] IDENTITY(1, 1) NOT NULL,
    [company] [nvarchar](50) NULL,
    [meter] [nvarchar](50) NULL,
    [assigned] [bit] NULL
);
GO

-- TotalStationMonitor: the columns Queries/TotalStation.sql reads.
CREATE TABLE [dbo].[TotalStationReading] (
    [StationID] [int] NULL,
    [m_SiteName] [nvarchar](50) NULL,
    [m_StationId] [int] NULL,
    [m_StationName] [nvarchar](50) NULL,
    [dH] [float] NULL,
    [dN] [float] NULL,
    [dE] [float] NULL,
    [X] [float] NULL,
    [Y] [float] NULL,
    [Z] [float] NULL,
    [MinLogTime] [datetime] NULL,
    [MaxLogTime] [datetime] NULL
);
GO
