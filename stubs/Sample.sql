-- A sample code library for the Jet stand-in (OleDb.vb): Sample.mdb is an SQLite file made by
--   sqlite3 Sample.mdb < stubs/Sample.sql
-- Yes/No columns are BIT (0/1, read back as Boolean), dates DATETIME (read back as DateTime).
-- ParentID is the ID of the item's parent, 0 for the top level. "Connection string" is
-- password protected: its Password is gVariables.ConvEnc("secret", gVariables.EncKey).
CREATE TABLE CodeItems (ID INTEGER PRIMARY KEY, ParentID INTEGER NOT NULL DEFAULT 0, Description TEXT NOT NULL, bChild BIT NOT NULL DEFAULT 0, DateAdded DATETIME NOT NULL, bDelete BIT NOT NULL DEFAULT 0, NotesText TEXT, Code TEXT, [Password] TEXT);
CREATE TABLE CodeFiles (ID INTEGER PRIMARY KEY, CodeID INTEGER NOT NULL, FileName TEXT NOT NULL, FileType TEXT, DateAdded DATETIME NOT NULL, FileSize INTEGER NOT NULL DEFAULT 0);
CREATE TABLE CodeReferences (ID INTEGER PRIMARY KEY, CodeID INTEGER NOT NULL, Reference TEXT NOT NULL);

INSERT INTO CodeItems VALUES (1, 0, 'Strings', 0, '2024-01-05 10:00:00', 0, 'Text helpers.', '', NULL);
INSERT INTO CodeItems VALUES (2, 1, 'Reverse a string', 1, '2024-02-10 09:15:00', 0, 'Uses Array.Reverse.', 'Function Reverse(ByVal s As String) As String
    Dim c() As Char = s.ToCharArray()
    Array.Reverse(c)
    Return New String(c)
End Function', NULL);
INSERT INTO CodeItems VALUES (3, 1, 'Formatting', 0, '2024-01-20 14:00:00', 0, '', '', NULL);
INSERT INTO CodeItems VALUES (4, 3, 'Percent of a total', 1, '2024-03-01 08:45:00', 0, 'Shows 50% as text.', 'Return (part / total).ToString("0%")', NULL);
INSERT INTO CodeItems VALUES (5, 0, 'Files', 0, '2023-12-24 17:30:00', 0, 'File and database helpers.', '', NULL);
INSERT INTO CodeItems VALUES (6, 5, 'Read a text file', 1, '2024-04-12 12:00:00', 0, 'Reads the whole file at once.', 'Return System.IO.File.ReadAllText(strPath)', NULL);
INSERT INTO CodeItems VALUES (7, 5, 'Connection string', 1, '2024-05-02 16:20:00', 0, 'Keep it out of the source.', 'Dim strConn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath', '0030000A000700170029001D');
INSERT INTO CodeItems VALUES (8, 5, 'Old file copy', 1, '2022-06-30 10:10:00', 1, 'Deleted.', 'FileCopy(strFrom, strTo)', NULL);

INSERT INTO CodeFiles VALUES (1, 6, 'ReadFile.vb', 'VB Source', '2024-04-12 12:05:00', 2048);
INSERT INTO CodeReferences VALUES (1, 6, 'System.IO');
