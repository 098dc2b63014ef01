-- Database objects of the task status log (TaskLog) and of the task log entries (ErrorLogger).

-- One row per run: CreateTaskStatus adds it (CurrentStates 1, Runing), TaskLog's update sets
-- DateStopped and CurrentStates (0 Stopped, 2 Completed) by TaskName.
CREATE TABLE [dbo].[BackGroundTaskStatus] (
    [Id] [int] IDENTITY(1, 1) NOT NULL,
    [TaskName] [varchar](255) NOT NULL,
    [DateStarted] [datetime] NOT NULL,
    [DateStopped] [datetime] NULL,
    [CurrentStates] [int] NOT NULL
);
GO

CREATE PROCEDURE [dbo].[CreateTaskStatus]
    @TaskName varchar(255)
AS
BEGIN
    INSERT INTO [dbo].[BackGroundTaskStatus] ([TaskName], [DateStarted], [CurrentStates])
    VALUES (@TaskName, GETDATE(), 1);
END
GO

-- Each task's log entries, written by ErrorLogger's AdoNetAppender.
CREATE TABLE [dbo].[Log] (
    [Id] [int] IDENTITY(1, 1) NOT NULL,
    [Date] [datetime] NOT NULL,
    [Thread] [varchar](255) NOT NULL,
    [Level] [varchar](50) NOT NULL,
    [Logger] [varchar](255) NOT NULL,
    [Message] [varchar](4000) NOT NULL,
    [Exception] [varchar](2000) NULL
);
GO
