-- SollaNo's schema: the check jobs of each station, and the procedure that lists them.
-- Each job's JobName is a stored procedure whose rows' first column are its messages;
-- Type 0 goes to the error report, any other type to the information report.
CREATE TABLE SollaNoJobs (
    JobID int NOT NULL PRIMARY KEY,
    StationID varchar(50) NOT NULL,
    JobName varchar(128) NOT NULL,
    MsgFrequency int NOT NULL,
    Type int NOT NULL
)
GO
CREATE PROCEDURE SollaNo_Retrieve @StationID varchar(50) AS
SELECT JobID, JobName, MsgFrequency, Type FROM SollaNoJobs WHERE StationID = @StationID ORDER BY JobID
GO
