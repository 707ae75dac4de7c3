-- Schema of db\C7ProMailDB.mdb as SQLite (see stubs/OleDb). Make the file with:
--   sqlite3 db/C7ProMailDB.mdb < db/C7ProMailDB.sql
CREATE TABLE メールフォルダ (
  GOID TEXT PRIMARY KEY, 顧客番号 INTEGER, フラグ INTEGER, 重要度 TEXT, 受信日 TEXT, 受信時間 TEXT,
  件名 TEXT, 差出人 TEXT, アドレス TEXT, 添付ファイル数 INTEGER, 保存フォルダ TEXT, アカウントID INTEGER,
  担当ID INTEGER, 分類 INTEGER, PIN INTEGER);
