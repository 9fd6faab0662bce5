CREATE TABLE codRankLevelName (ralCode varchar(10) NOT NULL PRIMARY KEY, ralName nvarchar(50) NOT NULL);
CREATE TABLE codTrlExpensesKindName (treKindCode varchar(10) NOT NULL PRIMARY KEY, treKindName nvarchar(50) NOT NULL);
CREATE TABLE codTrlExpenses (ralCode varchar(10) NOT NULL, treKindCode varchar(10) NOT NULL, treMoney int NOT NULL, PRIMARY KEY (ralCode, treKindCode));
INSERT INTO codRankLevelName (ralCode, ralName) VALUES ('01', '簡任'), ('02', '薦任'), ('03', '委任'), ('04', '雇員');
INSERT INTO codTrlExpensesKindName (treKindCode, treKindName) VALUES ('1', '膳雜費'), ('2', '住宿費');
INSERT INTO codTrlExpenses (ralCode, treKindCode, treMoney) VALUES
  ('01', '1', 550), ('01', '2', 2000),
  ('02', '1', 450), ('02', '2', 1600),
  ('03', '1', 400), ('03', '2', 1400),
  ('04', '1', 350);
