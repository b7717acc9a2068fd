-- The site's tables in T-SQL, with its one settings row (admin password: wapadmin).
CREATE TABLE [tblSystem] (
    [id] int IDENTITY(1,1) PRIMARY KEY,
    [name] nvarchar(100) NOT NULL,
    [url] nvarchar(255) NOT NULL,
    [admin] nvarchar(50) NOT NULL,
    [adminpass] nvarchar(32) NOT NULL,
    [nums] nvarchar(50) NOT NULL,
    [adver] nvarchar(50) NOT NULL,
    [shut] int NOT NULL DEFAULT 0,
    [checked] int NOT NULL DEFAULT 0,
    [access] int NOT NULL DEFAULT 0,
    [regexp] nvarchar(1000) NOT NULL DEFAULT '',
    [page] nvarchar(100) NOT NULL DEFAULT '',
    [pagebody] nvarchar(4000) NOT NULL DEFAULT '',
    [hit] int NOT NULL DEFAULT 0,
    [hit_day] int NOT NULL DEFAULT 0,
    [hit_week] int NOT NULL DEFAULT 0,
    [hit_month] int NOT NULL DEFAULT 0,
    [hit_year] int NOT NULL DEFAULT 0
);
CREATE TABLE [tblWeb] (
    [id] int IDENTITY(1,1) PRIMARY KEY,
    [name] nvarchar(100) NOT NULL,
    [short] nvarchar(50) NOT NULL DEFAULT '',
    [url] nvarchar(255) NOT NULL,
    [intro] nvarchar(1000) NOT NULL DEFAULT '',
    [chk] int NOT NULL DEFAULT 0,
    [cmd] int NOT NULL DEFAULT 0,
    [Qq] nvarchar(50) NOT NULL DEFAULT '',
    [mobi] nvarchar(50) NOT NULL DEFAULT '',
    [adv] int NOT NULL DEFAULT 0,
    [ord] int NOT NULL DEFAULT 0,
    [in] int NOT NULL DEFAULT 0,
    [out] int NOT NULL DEFAULT 0,
    [flag_in] datetime NULL
);
CREATE TABLE [tblVisit] (
    [id] int IDENTITY(1,1) PRIMARY KEY,
    [webid] int NOT NULL,
    [ip] nvarchar(50) NOT NULL DEFAULT '',
    [url] nvarchar(1000) NOT NULL DEFAULT '',
    [refer] nvarchar(1000) NOT NULL DEFAULT '',
    [ua] nvarchar(1000) NOT NULL DEFAULT '',
    [via] nvarchar(1000) NOT NULL DEFAULT '',
    [xip] nvarchar(255) NOT NULL DEFAULT '',
    [mobile] nvarchar(50) NOT NULL DEFAULT '',
    [bearer] nvarchar(50) NOT NULL DEFAULT '',
    [xurl] nvarchar(1000) NOT NULL DEFAULT '',
    [oi] nvarchar(255) NOT NULL DEFAULT '',
    [bear] nvarchar(50) NOT NULL DEFAULT '',
    [dtime] datetime NOT NULL
);
INSERT INTO [tblSystem] ([name],[url],[admin],[adminpass],[nums],[adver],[shut],[checked],[access],[regexp],[page],[pagebody])
VALUES (N'WAP网址导航', N'http://127.0.0.1:8080/', N'admin', N'b1cd3817a12f5c15dcc793473883f5ac', N'10,10,10', N'3,3,3', 0, 1, 0, N'', N'关于本站', N'欢迎光临[b]本站[/b]。');
