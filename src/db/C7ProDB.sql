-- Schema of db\C7ProDB.mdb as SQLite (see stubs/OleDb): the tables and columns that EachSender's
-- SQL names. Dates are text (yyyy/MM/dd), flags are 0/1. Make the file with:
--   sqlite3 db/C7ProDB.mdb < db/C7ProDB.sql
CREATE TABLE 顧客マスタ (
  顧客番号 INTEGER PRIMARY KEY, 氏名 TEXT, 会社_学校名 TEXT, 部署名 TEXT, 役職 TEXT, 担当者 TEXT,
  Email TEXT, Email2 TEXT, Email3 TEXT,
  Email送信 INTEGER DEFAULT 0, Email送信2 INTEGER DEFAULT 0, Email送信3 INTEGER DEFAULT 0,
  携帯Email TEXT, 携帯Email2 TEXT, 携帯Email3 TEXT,
  携帯送信 INTEGER DEFAULT 0, 携帯送信2 INTEGER DEFAULT 0, 携帯送信3 INTEGER DEFAULT 0,
  接客履歴 TEXT, 最終メール送信日 TEXT, 最終帯送信日 TEXT, 最終図面送信日 TEXT, 最終原紙送信日 TEXT,
  最終間取送信日 TEXT, 最終写真送信日 TEXT, 最終地図送信日 TEXT);
CREATE TABLE 送信済みリスト (
  顧客番号 INTEGER, 顧客コード TEXT, 氏名 TEXT, 物件番号 INTEGER, 希望番号 INTEGER, 物件種別 INTEGER,
  物件名 TEXT, 住所1 TEXT, 面積 TEXT, 賃料 TEXT, 業者名 TEXT, 業者Tel TEXT, 特色 TEXT, ランク TEXT,
  案内 INTEGER DEFAULT 0, 帯送信 TEXT, 図面送信 TEXT, 原紙送信 TEXT, 間取送信 TEXT, 写真送信 TEXT,
  地図送信 TEXT, 物件コード TEXT, 部屋止め送信 INTEGER, 成約済送信 INTEGER, 商談中送信 INTEGER,
  小学校区 TEXT, 中学校区 TEXT, 和暦築年月 TEXT, 西暦築年月 TEXT, オーナー名 TEXT, オーナーTel TEXT,
  評価点 REAL, 会社_学校名 TEXT, 部署名 TEXT, 賃料変更送信回数 INTEGER DEFAULT 0,
  賃料変更Flg INTEGER DEFAULT 0);
CREATE TABLE ルールマスタ (
  ルールNo INTEGER PRIMARY KEY, ルール名 TEXT, 種別 INTEGER, 指定時間 TEXT, メモ TEXT, 対象SQL TEXT,
  固定条件 TEXT, アクションNo INTEGER);
CREATE TABLE スケジュールマスタ (
  顧客番号 INTEGER, ルールNo INTEGER, スケジュールNo INTEGER, スケジュール名 TEXT, 予定日 TEXT,
  対応日 TEXT, 指定時間 TEXT, アクションNo INTEGER, メモ TEXT, 送信物件番号 TEXT);
CREATE TABLE ルールシナリオ (ルールNo INTEGER, シナリオID INTEGER, 開始時期 INTEGER DEFAULT 0);
CREATE TABLE シナリオマスタ (
  シナリオID INTEGER PRIMARY KEY, シナリオ名 TEXT, 配信フラグ INTEGER DEFAULT 0, 重複登録 INTEGER DEFAULT 0,
  削除フラグ INTEGER DEFAULT 0, 分割番号 INTEGER DEFAULT 0);
CREATE TABLE ステップマスタ (
  シナリオID INTEGER, ステップNo INTEGER, 間隔 INTEGER, 間隔単位 INTEGER, 配信時間 INTEGER,
  削除フラグ INTEGER DEFAULT 0);
CREATE TABLE 配信顧客リスト (
  顧客リストID INTEGER PRIMARY KEY AUTOINCREMENT, 顧客番号 INTEGER, シナリオID INTEGER, 登録日時 TEXT,
  開始日時 TEXT, 登録フラグ INTEGER, ルールNo INTEGER, 配信フラグ INTEGER, 削除フラグ INTEGER,
  メモ TEXT, 分割番号 INTEGER, 更新日時 TEXT, 更新者 TEXT);
CREATE TABLE 配信予定リスト (
  顧客リストID INTEGER, シリアルNo INTEGER, ステップNo INTEGER, 送信日時 TEXT, 送信済フラグ INTEGER,
  分割番号 INTEGER, 更新日時 TEXT, 更新者 TEXT);
