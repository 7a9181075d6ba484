-- スケジュール管理のスキーマ (T-SQL)
CREATE TABLE schedule_master (
    sid int IDENTITY(1,1) PRIMARY KEY,
    uid varchar(10) NOT NULL,
    title varchar(255) NOT NULL,
    publicLevel varchar(50) NOT NULL,
    category varchar(50) NULL,
    sdate datetime NOT NULL,
    stime varchar(8) NOT NULL,
    memo varchar(255) NULL
);
-- pwd: ログインのパスワード, ref: 参照リスト (カンマ区切りのユーザーID)
CREATE TABLE usr (
    uid varchar(10) PRIMARY KEY,
    unam varchar(50) NOT NULL,
    email varchar(50) NOT NULL,
    pwd varchar(50) NOT NULL,
    ref varchar(255) NOT NULL DEFAULT ''
);
CREATE TABLE category (
    category varchar(50) PRIMARY KEY
);
INSERT INTO category (category) VALUES ('会議'), ('打ち合わせ'), ('外出'), ('来客'), ('休暇'), ('その他');
