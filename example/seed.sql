-- The example's customers in 顧客マスタ (db\C7ProDB.mdb).
INSERT INTO 顧客マスタ (顧客番号, 氏名, Email, Email送信, 接客履歴) VALUES (1, '山田 太郎', 'taro@example.com', 1, '');
INSERT INTO 顧客マスタ (顧客番号, 氏名, Email, Email送信, 接客履歴) VALUES (2, 'ﾔﾏﾓﾄ ﾊﾅｺ', 'hanako@example.com', 1, '');
INSERT INTO 顧客マスタ (顧客番号, 氏名, 携帯Email, 携帯送信, 接客履歴) VALUES (3, '佐藤 次郎', 'jiro@example.jp', 1, '');
