-- The program's tables (SQL Server schema dbo) for the MariaDB stand-in, loaded into database dbo by
-- stubs/mariadb-setup.sh. Every table T has the key TID and the audit columns; every ...ID column that
-- names a table is a declared foreign key (the program builds its DataRelations from them).
SET FOREIGN_KEY_CHECKS = 0;

CREATE TABLE Users (
    UsersID INT AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(100), SurName VARCHAR(100), Position VARCHAR(100), EMail VARCHAR(255),
    WindowsUserName VARCHAR(100),
    IsInactive BOOLEAN NOT NULL DEFAULT 0,
    ProductionModule BOOLEAN NOT NULL DEFAULT 0, IncomingStockModule BOOLEAN NOT NULL DEFAULT 0,
    StockModule BOOLEAN NOT NULL DEFAULT 0, StockTakingModule BOOLEAN NOT NULL DEFAULT 0,
    InventoryListModule BOOLEAN NOT NULL DEFAULT 0, GoodsArrivalModule BOOLEAN NOT NULL DEFAULT 0,
    GoodsReleaseModule BOOLEAN NOT NULL DEFAULT 0, StatisticsModule BOOLEAN NOT NULL DEFAULT 0,
    isAdministrator BOOLEAN NOT NULL DEFAULT 0,
    LogOffTime DATETIME(3),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE State (
    StateID INT AUTO_INCREMENT PRIMARY KEY,
    StateText VARCHAR(100), StateGroup VARCHAR(100), GroupOrder INT, StateColor VARCHAR(20),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE Sysopt (
    SysOptID INT AUTO_INCREMENT PRIMARY KEY,
    Description VARCHAR(100), Value VARCHAR(4000),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE ObjectType (
    ObjectTypeID INT AUTO_INCREMENT PRIMARY KEY,
    TypeText VARCHAR(100), TypeGroup VARCHAR(100), TypeToken VARCHAR(20), TypeColor VARCHAR(20),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE Article (
    ArticleID INT AUTO_INCREMENT PRIMARY KEY,
    ArticleNo VARCHAR(50), Description VARCHAR(255), Description2 VARCHAR(255),
    ArticleTypeToken VARCHAR(20), IsLotNumberArticle BOOLEAN NOT NULL DEFAULT 0,
    QuantityUnit VARCHAR(20),
    StateID INT, CONSTRAINT FK_Article_StateID FOREIGN KEY (StateID) REFERENCES State (StateID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE ArticleLotNumber (
    ArticleLotNumberID INT AUTO_INCREMENT PRIMARY KEY,
    ArticleID INT, LotNumber VARCHAR(100), ExpirationDate DATETIME(3), OutgoingDate DATETIME(3),
    IncomingStockRotationID INT, OutgoingStockRotationID INT,
    CONSTRAINT FK_ArticleLotNumber_ArticleID FOREIGN KEY (ArticleID) REFERENCES Article (ArticleID),
    CONSTRAINT FK_ArticleLotNumber_IncomingStockRotationID FOREIGN KEY (IncomingStockRotationID) REFERENCES StockRotation (StockRotationID),
    CONSTRAINT FK_ArticleLotNumber_OutgoingStockRotationID FOREIGN KEY (OutgoingStockRotationID) REFERENCES StockRotation (StockRotationID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE StockLocation (
    StockLocationID INT AUTO_INCREMENT PRIMARY KEY,
    ArticleID INT, ArticleLotNumberID INT, Description VARCHAR(100),
    Stock DECIMAL(18,3), Quantity DECIMAL(18,3),
    ProductionReturn BOOLEAN NOT NULL DEFAULT 0, PalletLocked BOOLEAN NOT NULL DEFAULT 0,
    IncomingDate DATETIME(3), StateID INT,
    CONSTRAINT FK_StockLocation_ArticleID FOREIGN KEY (ArticleID) REFERENCES Article (ArticleID),
    CONSTRAINT FK_StockLocation_ArticleLotNumberID FOREIGN KEY (ArticleLotNumberID) REFERENCES ArticleLotNumber (ArticleLotNumberID),
    CONSTRAINT FK_StockLocation_StateID FOREIGN KEY (StateID) REFERENCES State (StateID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE Request (
    RequestID INT AUTO_INCREMENT PRIMARY KEY,
    ArticleID INT, ArticleLotNumberID INT, StockLocationID INT, LineID INT,
    Amount DECIMAL(18,3), StateID INT, UsersID INT,
    CONSTRAINT FK_Request_ArticleID FOREIGN KEY (ArticleID) REFERENCES Article (ArticleID),
    CONSTRAINT FK_Request_ArticleLotNumberID FOREIGN KEY (ArticleLotNumberID) REFERENCES ArticleLotNumber (ArticleLotNumberID),
    CONSTRAINT FK_Request_StockLocationID FOREIGN KEY (StockLocationID) REFERENCES StockLocation (StockLocationID),
    CONSTRAINT FK_Request_StateID FOREIGN KEY (StateID) REFERENCES State (StateID),
    CONSTRAINT FK_Request_UsersID FOREIGN KEY (UsersID) REFERENCES Users (UsersID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE StockRotation (
    StockRotationID INT AUTO_INCREMENT PRIMARY KEY,
    ArticleID INT, ArticleLotNumberID INT, ReferencedTable VARCHAR(100), ReferencedID INT,
    Amount DECIMAL(18,3), Quantity DECIMAL(18,3), PackageNumber VARCHAR(100),
    StateID INT, RequestID INT, PalletLocked BOOLEAN NOT NULL DEFAULT 0, Comment VARCHAR(1000),
    CONSTRAINT FK_StockRotation_ArticleID FOREIGN KEY (ArticleID) REFERENCES Article (ArticleID),
    CONSTRAINT FK_StockRotation_ArticleLotNumberID FOREIGN KEY (ArticleLotNumberID) REFERENCES ArticleLotNumber (ArticleLotNumberID),
    CONSTRAINT FK_StockRotation_StateID FOREIGN KEY (StateID) REFERENCES State (StateID),
    CONSTRAINT FK_StockRotation_RequestID FOREIGN KEY (RequestID) REFERENCES Request (RequestID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE ArticleSerialNumber (
    ArticleSerialNumberID INT AUTO_INCREMENT PRIMARY KEY,
    ArticleID INT, SerialNumber VARCHAR(100),
    IncomingStockRotationID INT, OutgoingStockRotationID INT,
    OutgoingDate DATETIME(3), ExpirationDate DATETIME(3),
    CONSTRAINT FK_ArticleSerialNumber_ArticleID FOREIGN KEY (ArticleID) REFERENCES Article (ArticleID),
    CONSTRAINT FK_ArticleSerialNumber_IncomingStockRotationID FOREIGN KEY (IncomingStockRotationID) REFERENCES StockRotation (StockRotationID),
    CONSTRAINT FK_ArticleSerialNumber_OutgoingStockRotationID FOREIGN KEY (OutgoingStockRotationID) REFERENCES StockRotation (StockRotationID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE UNCPath (
    UNCPathID INT AUTO_INCREMENT PRIMARY KEY,
    UNCPath VARCHAR(500), UNCDescription VARCHAR(255), UNCTypeID INT,
    CONSTRAINT FK_UNCPath_UNCTypeID FOREIGN KEY (UNCTypeID) REFERENCES ObjectType (ObjectTypeID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

CREATE TABLE PrintRelation (
    PrintRelationID INT AUTO_INCREMENT PRIMARY KEY,
    UsersID INT, ReportPathID INT, PrinterPathID INT, NumberOfCopies INT, EMailSubject VARCHAR(255),
    CONSTRAINT FK_PrintRelation_UsersID FOREIGN KEY (UsersID) REFERENCES Users (UsersID),
    CONSTRAINT FK_PrintRelation_ReportPathID FOREIGN KEY (ReportPathID) REFERENCES UNCPath (UNCPathID),
    CONSTRAINT FK_PrintRelation_PrinterPathID FOREIGN KEY (PrinterPathID) REFERENCES UNCPath (UNCPathID),
    CreateTime DATETIME(3), ModifyTime DATETIME(3), CreatedBy VARCHAR(100), ModifiedBy VARCHAR(100)
);

SET FOREIGN_KEY_CHECKS = 1;

-- The states the program looks up by name (State.getRequestState, State.getStockRotationState), with
-- GroupOrder the enum value as there; Article's and StockLocation's None/Deleted are made by State.getState.
INSERT INTO State (StateText, StateGroup, GroupOrder, CreateTime, ModifyTime, CreatedBy) VALUES
    ('Closed', 'Request', 0, NOW(3), NOW(3), 'setup'),
    ('Open', 'Request', 1, NOW(3), NOW(3), 'setup'),
    ('InProgress', 'Request', 2, NOW(3), NOW(3), 'setup'),
    ('Cancelled', 'Request', 4, NOW(3), NOW(3), 'setup'),
    ('IncomingStock', 'StockRotation', 0, NOW(3), NOW(3), 'setup'),
    ('StockToProduction', 'StockRotation', 1, NOW(3), NOW(3), 'setup'),
    ('IncomingToProduction', 'StockRotation', 2, NOW(3), NOW(3), 'setup'),
    ('ProductionReturn', 'StockRotation', 3, NOW(3), NOW(3), 'setup'),
    ('StockTaking', 'StockRotation', 4, NOW(3), NOW(3), 'setup');

-- The statistics tab's view in [stat] and procedure in [exe] (names without "_": the tab's tree reads
-- the part before one as a group), with their captions as SQL Server keeps them in its extended
-- properties: here the table extended_properties that stubs/mariadb-setup.sh creates.
CREATE OR REPLACE VIEW stat.StockPerLocation AS
    SELECT l.Description AS Location, a.ArticleNo, a.Description, n.LotNumber, l.Stock
    FROM dbo.StockLocation l JOIN dbo.Article a ON a.ArticleID = l.ArticleID
    LEFT JOIN dbo.ArticleLotNumber n ON n.ArticleLotNumberID = l.ArticleLotNumberID;

CREATE OR REPLACE PROCEDURE exe.StockMovements(IN ArticleNo VARCHAR(50), IN DateFrom DATETIME, IN DateTo DATETIME)
    SELECT r.CreateTime, a.ArticleNo, a.Description, n.LotNumber, s.StateText, r.Amount, r.CreatedBy
    FROM dbo.StockRotation r JOIN dbo.Article a ON a.ArticleID = r.ArticleID
    LEFT JOIN dbo.ArticleLotNumber n ON n.ArticleLotNumberID = r.ArticleLotNumberID
    LEFT JOIN dbo.State s ON s.StateID = r.StateID
    WHERE a.ArticleNo = ArticleNo AND r.CreateTime >= DateFrom AND r.CreateTime < DateTo + INTERVAL 1 DAY;

INSERT INTO extended_properties (SchemaName, ObjectName, MinorName, Name, Value) VALUES
    ('stat', 'StockPerLocation', '', 'MS_Description', 'Lagerbestand je Lagerplatz'),
    ('stat', 'StockPerLocation', '', 'MS_Tooltip', 'Bestand jedes Lagerplatzes mit Artikel und Charge'),
    ('exe', 'StockMovements', '', 'MS_Description', 'Lagerbewegungen eines Artikels'),
    ('exe', 'StockMovements', '', 'MS_Tooltip', 'Zu- und Abgänge eines Artikels zwischen zwei Daten'),
    ('exe', 'StockMovements', '@ArticleNo', 'MS_Description', 'Artikel-Nr.'),
    ('exe', 'StockMovements', '@DateFrom', 'MS_Description', 'Von'),
    ('exe', 'StockMovements', '@DateTo', 'MS_Description', 'Bis');
