-- The forum's database: SQLite in place of the Access file. Dates are the text the pages bind.
CREATE TABLE tblFaqs (
  FaqID INTEGER PRIMARY KEY AUTOINCREMENT,
  Name TEXT,
  SortOrder INTEGER DEFAULT 0,
  TotalPosts INTEGER DEFAULT 0,
  TotalThreads INTEGER DEFAULT 0,
  LastPostID INTEGER DEFAULT 0
);
CREATE TABLE tblPosts (
  PostID INTEGER PRIMARY KEY AUTOINCREMENT,
  FaqID INTEGER DEFAULT 0,
  UserID INTEGER DEFAULT 0,
  Subject TEXT,
  PostDate TEXT,
  ThreadDate TEXT,
  TotalReplies INTEGER DEFAULT 0,
  TotalViews INTEGER DEFAULT 0,
  LastThreadID INTEGER DEFAULT 0
);
CREATE TABLE tblThreads (
  ThreadID INTEGER PRIMARY KEY AUTOINCREMENT,
  PostID INTEGER DEFAULT 0,
  UserID INTEGER DEFAULT 0,
  Subject TEXT,
  Body TEXT,
  ThreadDate TEXT
);
CREATE TABLE tblUsers (
  UserID INTEGER PRIMARY KEY AUTOINCREMENT,
  UserName TEXT,
  ScreenName TEXT,
  Password TEXT,
  Email TEXT,
  DateCreated TEXT,
  Approved BOOLEAN DEFAULT 0,
  ConfirmKey TEXT,
  TotalPosts INTEGER DEFAULT 0,
  LastLogin TEXT,
  LastActivity TEXT
);
INSERT INTO tblFaqs (Name, SortOrder) VALUES ('フォーム', 3);
INSERT INTO tblFaqs (Name, SortOrder) VALUES ('テーブル', 1);
INSERT INTO tblFaqs (Name, SortOrder) VALUES ('VBA', 5);
INSERT INTO tblFaqs (Name, SortOrder) VALUES ('クエリ', 2);
INSERT INTO tblFaqs (Name, SortOrder) VALUES ('レポート', 4);
