-- The submission tables of Payrolls.mdb. The Jet stand-in (stubs/OleDb) creates the database
-- from this script where the file is missing.
CREATE TABLE Submissions (
  subID INTEGER PRIMARY KEY AUTOINCREMENT, SubmissionType TEXT, SenderID INTEGER, TimeStamp DATETIME,
  xmlFile TEXT, IRmark TEXT, Status TEXT, ClassString TEXT, documentRef TEXT, CorrelationID TEXT,
  RecFile TEXT, ErrorFile TEXT, MinDate DATETIME, MaxDate DATETIME, SubToServer BIT DEFAULT 0,
  TestServer BIT DEFAULT 0, TestInLive BIT DEFAULT 0, doNotRequestResp BIT DEFAULT 0);
CREATE TABLE ArcSubmissions (
  subID INTEGER PRIMARY KEY, SubmissionType TEXT, SenderID INTEGER, TimeStamp DATETIME,
  xmlFile TEXT, IRmark TEXT, Status TEXT, ClassString TEXT, documentRef TEXT, CorrelationID TEXT,
  RecFile TEXT, ErrorFile TEXT, MinDate DATETIME, MaxDate DATETIME, SubToServer BIT DEFAULT 0,
  TestServer BIT DEFAULT 0, TestInLive BIT DEFAULT 0, doNotRequestResp BIT DEFAULT 0);
CREATE TABLE Version (SubmissionArchiveDate DATETIME);
INSERT INTO Version (SubmissionArchiveDate) VALUES (NULL);
