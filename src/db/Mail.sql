-- AutoSender メールデータベース (Mail.mdb): 環境 0。SQLite 形式 (stubs/OleDb が開く)

-- SMTP認証: 0=なし 1=アカウント名+Popパス 2=SMTP認証アカウント+Smtpパス 3=POP before SMTP、タイムアウトは秒
CREATE TABLE メールアカウントマスタ (
  番号 INT PRIMARY KEY, 名前 TEXT, Email TEXT, SMTP TEXT, SMTPポート番号 INT NOT NULL DEFAULT 25,
  SMTP認証 INT NOT NULL DEFAULT 0, SMTP認証アカウント TEXT, アカウント名 TEXT, POP3 TEXT, タイムアウト INT NOT NULL DEFAULT 30);
CREATE TABLE メールフォルダ (
  GOID TEXT PRIMARY KEY, 顧客番号 INT, フラグ INT, 重要度 INT, 受信日 TEXT, 受信時間 TEXT, 件名 TEXT, 差出人 TEXT, アドレス TEXT,
  添付ファイル数 INT, 保存フォルダ TEXT, アカウントID INT, 担当ID INT, 分類 INT, PIN BIT NOT NULL DEFAULT 0);
CREATE TABLE テンプレートマスタ (番号 INT PRIMARY KEY, 件名 TEXT, 本文 TEXT);
CREATE TABLE 署名マスタ (番号 INT PRIMARY KEY, 署名 TEXT);
