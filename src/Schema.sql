-- The tables SynStocks reads and writes, the same in the central database and in the register's local one.
CREATE TABLE retail (SCash VARCHAR(50), billdatetime DATETIME);
CREATE TABLE PreStock (IDStock INT, Active INT, CountUp INT, StartStock DATETIME, StopStock DATETIME, MaxPresentCount INT);
CREATE TABLE PreStockType (Id INT, Name VARCHAR(100));
CREATE TABLE PrePresentType (Id INT, Name VARCHAR(100));
CREATE TABLE PreProduct (Id INT, Name VARCHAR(100));
CREATE TABLE PrePresent (Id INT, Name VARCHAR(100));
CREATE TABLE PreConditions (Id INT, Name VARCHAR(100));
CREATE TABLE PreSklad (Id INT, Name VARCHAR(100));
