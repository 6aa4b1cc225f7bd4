CREATE TABLE dattea (usutea integer PRIMARY KEY, destea varchar(30), alftea varchar(30));
INSERT INTO dattea VALUES (1, 'teatro1', 'teatro1');
GRANT SELECT ON dattea TO score;
