-- Brokerage\Brokerage.otd, the brokerage database (CDBUtils.BrokerageDBPath) in its plainest
-- working form: the tables of the account, order, position, confirmation and notification
-- storage (CAccountDatabase, COrderDatabase, CPositionDatabase, CConfirmationData,
-- CNotificationData, COrderNotificationData), empty but for the paper broker's default account. A
-- Jet database, kept as the Jet stand-in's SQLite file; the build writes it into the program's
-- Brokerage folder.
BEGIN;

CREATE TABLE [Accounts] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE, [AccountData] LONGBLOB);
-- The paper broker's default account, which a first start trades in (the trade throttle sizes its
-- trades on its equity): CAccount.ToBinary's fields in order - name "Paper Account", number "1",
-- empty bank, branch and customer, a cash account (1), the default (True), zero commissions,
-- cash 100,000, buying power 200,000 (margin 0.5), equity 100,000, paper tax type (3) and the
-- opening balance's deposit of 100,000 on 2023-01-02.
INSERT INTO [Accounts] VALUES ('Paper', 'Paper Account', X'0D5061706572204163636F756E74013100000001000100000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000006AF84000000000006A084100000000006AF8400000000000000000000000000000000000000000000000000000000000000000000000000000E03F0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000006AF8400000000003000000000000010000000000000000F0E540010000000000006AF8400F4F70656E696E672062616C616E6365');

CREATE TABLE [OpenOrders] ([Brokerage] TEXT(255) COLLATE NOCASE, [OrderNumber] TEXT(255) COLLATE NOCASE,
    [AccountName] TEXT(255) COLLATE NOCASE, [OrderData] LONGBLOB);
CREATE TABLE [HistoricalOrders] ([Brokerage] TEXT(255) COLLATE NOCASE, [OrderNumber] TEXT(255) COLLATE NOCASE,
    [AccountName] TEXT(255) COLLATE NOCASE, [OrderData] LONGBLOB);

CREATE TABLE [OpenPositions] ([Brokerage] TEXT(255) COLLATE NOCASE, [ID] TEXT(255) COLLATE NOCASE,
    [AccountName] TEXT(255) COLLATE NOCASE, [PositionData] LONGBLOB);
CREATE TABLE [HistoricalPositions] ([Brokerage] TEXT(255) COLLATE NOCASE, [ID] TEXT(255) COLLATE NOCASE,
    [AccountName] TEXT(255) COLLATE NOCASE, [PositionData] LONGBLOB);
CREATE TABLE [OpenPositionsGrouping] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE,
    [Symbol] TEXT(255) COLLATE NOCASE, [Country] TEXT(255) COLLATE NOCASE, [Exchange] TEXT(255) COLLATE NOCASE,
    [SymbolType] INT, [Grouping] TEXT(255) COLLATE NOCASE);

CREATE TABLE [OpenConfirmations] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE,
    [OrderNumber] TEXT(255) COLLATE NOCASE, [Symbol] TEXT(255) COLLATE NOCASE, [Country] TEXT(255) COLLATE NOCASE,
    [Exchange] TEXT(255) COLLATE NOCASE, [SymbolType] INT, [Periodicity] INT, [Compression] INT, [Date] DATETIME,
    [Event] INT, [OrderData] LONGBLOB);
CREATE TABLE [HistoricalConfirmations] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE,
    [OrderNumber] TEXT(255) COLLATE NOCASE, [Symbol] TEXT(255) COLLATE NOCASE, [Country] TEXT(255) COLLATE NOCASE,
    [Exchange] TEXT(255) COLLATE NOCASE, [SymbolType] INT, [Periodicity] INT, [Compression] INT, [Date] DATETIME,
    [Event] INT, [OrderData] LONGBLOB);
-- The next confirmation number.
CREATE TABLE [LastNums] ([OrderNumber] INT);
INSERT INTO [LastNums] VALUES (1);

CREATE TABLE [OpenNotifications] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE,
    [Symbol] TEXT(255) COLLATE NOCASE, [Country] TEXT(255) COLLATE NOCASE, [Exchange] TEXT(255) COLLATE NOCASE,
    [SymbolType] INT, [Periodicity] INT, [Compression] INT, [Date] DATETIME,
    [ProfitStopLevel] DOUBLE, [LossStopLevel] DOUBLE, [Acknowledged] BIT);
CREATE TABLE [HistoricalNotifications] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE,
    [Symbol] TEXT(255) COLLATE NOCASE, [Country] TEXT(255) COLLATE NOCASE, [Exchange] TEXT(255) COLLATE NOCASE,
    [SymbolType] INT, [Periodicity] INT, [Compression] INT, [Date] DATETIME,
    [ProfitStopLevel] DOUBLE, [LossStopLevel] DOUBLE, [Acknowledged] BIT);

-- The brokerage engine's tables (088 VTBrokerageEngine110, 108 VTTradePlanEngine110). The
-- database is of the last release its updates know (modDBUpdates.UpdateDB finds it current).
CREATE TABLE [Version] ([Number] TEXT(50) COLLATE NOCASE);
INSERT INTO [Version] VALUES ('2016 PR3D');

-- The brokers the user set up (CBrokerSettings, frmBrokerageSettings); user and password are
-- kept encrypted.
CREATE TABLE [Brokers] ([Name] TEXT(255) COLLATE NOCASE NOT NULL, [Broker] TEXT(255) COLLATE NOCASE NOT NULL,
    [UserID] TEXT(255) COLLATE NOCASE NOT NULL, [Password] TEXT(255) COLLATE NOCASE NOT NULL, [Default] BIT NOT NULL,
    [Host] TEXT(255) COLLATE NOCASE, [Port] INT, [ClientID] INT, [Timeout] INT, [MaxLeverage] REAL,
    [ForexSpotCode] TEXT(255) COLLATE NOCASE, [ForexContributor] TEXT(255) COLLATE NOCASE,
    [PrimaryExchange] TEXT(255) COLLATE NOCASE, [DefaultCurrency] TEXT(255) COLLATE NOCASE,
    PRIMARY KEY ([Name]));

-- Each broker's trade plans (CTradePlanManager): one a symbol of an account, the plan itself in
-- TradePlanData.
CREATE TABLE [TradePlans] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE,
    [Symbol] TEXT(50) COLLATE NOCASE, [Country] TEXT(50) COLLATE NOCASE, [Exchange] TEXT(50) COLLATE NOCASE,
    [SymbolType] INT, [Periodicity] INT, [Compression] INT, [TPExchange] TEXT(50) COLLATE NOCASE, [Active] BIT,
    [TradePlanData] LONGBLOB);

-- Each broker's fulcrums (CFulcrumManager).
CREATE TABLE [Fulcrums] ([FulcrumID] INTEGER PRIMARY KEY AUTOINCREMENT, [State] INT NOT NULL, [ArmedCondition] INT NOT NULL,
    [ATRPeriods] INT NOT NULL, [Broker] TEXT(255) COLLATE NOCASE NOT NULL, [Symbol] TEXT(50) COLLATE NOCASE NOT NULL,
    [Country] TEXT(50) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] INT NOT NULL,
    [Periodicity] INT NOT NULL, [Compression] INT NOT NULL, [AccountName] TEXT(255) COLLATE NOCASE NOT NULL,
    [AlwaysActive] BIT NOT NULL, [Date1] DATETIME NOT NULL, [Date2] DATETIME NOT NULL, [DateActivated] DATETIME NOT NULL,
    [DateExpired] DATETIME NOT NULL, [FulcrumCushionActive] BIT NOT NULL, [FulcrumCushion] REAL NOT NULL,
    [FulcrumCushionUnit] INT NOT NULL, [FulcrumUpperCushionLevel] REAL NOT NULL, [FulcrumLowerCushionLevel] REAL NOT NULL,
    [FulcrumLevel] REAL NOT NULL, [PeriodsActive] INT NOT NULL, [PeriodsRemaining] INT NOT NULL, [Price1] REAL NOT NULL,
    [Price2] REAL NOT NULL, [InitialQuantity] REAL NOT NULL, [TradeCondition] INT NOT NULL,
    [TradePlan] TEXT(255) COLLATE NOCASE NOT NULL, [TradeRule] INT NOT NULL, [TradingCushionActive] BIT NOT NULL,
    [TradingCushion] REAL NOT NULL, [TradingCushionUnit] INT NOT NULL, [TradingUpperCushionLevel] REAL NOT NULL,
    [TradingLowerCushionLevel] REAL NOT NULL, [ReActivateCount] INT NOT NULL);

COMMIT;
