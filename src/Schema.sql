-- The POS database tables that the report reads, with only the columns it uses.
CREATE TABLE ProductLevel (ProductLevelID int NOT NULL PRIMARY KEY, ProductLevelCode varchar(20) NULL, ProductLevelName varchar(50) NULL, ProductLevelOrder int NOT NULL, IsShop tinyint NOT NULL);
CREATE TABLE Session (ProductLevelID int NOT NULL, SessionDate date NOT NULL, CloseSessionDateTime datetime NULL);
CREATE TABLE TransferDataLog (DataType int NOT NULL, LogDateTime datetime NOT NULL, FromShopID int NOT NULL, DestinationShopID int NOT NULL, GroupType int NOT NULL);
