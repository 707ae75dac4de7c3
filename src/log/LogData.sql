-- Schema of this month's log database log\C_2000-yyyyMM.log as SQLite (see stubs/OleDb). Make it with:
--   sqlite3 log/C_2000-$(date +%Y%m).log < log/LogData.sql
CREATE TABLE LogData (
  [Date] TEXT, [User] TEXT, [Action] TEXT, Func01 TEXT, Func02 TEXT, Func03 TEXT, Func04 TEXT,
  Func05 TEXT, Func06 TEXT, Func07 TEXT, Func08 TEXT, Func09 TEXT, Func10 TEXT);
