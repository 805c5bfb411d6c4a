-- ZendaFen's schema: the mail queue. A row with Sent = 0 is mailed on the next tick,
-- then marked Sent = 1 with SentDateTime.
CREATE TABLE PELLETOMail (
    Message_id INTEGER NOT NULL PRIMARY KEY,
    SendToList varchar(1000) NOT NULL,
    CCToList varchar(1000) NULL,
    Priority varchar(10) NULL,
    Subject varchar(255) NULL,
    Message varchar(8000) NULL,
    MailFormat varchar(10) NULL,
    Sent bit NOT NULL DEFAULT 0,
    SentDateTime datetime NULL
)
GO
