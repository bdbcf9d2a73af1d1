-- The staging database of DSUpload, for the OLE DB stand-in over SQLite (stubs/OleDb.vb):
--   sqlite3 staging.db < Staging.sql
-- The publish table's name is the PublishTableName setting, its file-path column the FilePathField
-- setting.
CREATE TABLE TblPublish (FileID INTEGER PRIMARY KEY, FilePath TEXT, PublishStatus INTEGER, StatusDate DATETIME);
CREATE TABLE PublishAuditEvents (FileID INTEGER, OldStatus INTEGER, NewStatus INTEGER);
CREATE TABLE TblWebServiceStatus (ServiceStatus INTEGER, LastExecuted DATETIME);
