-- Brokerage\Brokerage.otd, the brokerage database (CDBUtils.BrokerageDBPath) in its plainest
-- working form: the tables of the account, order, position, confirmation and notification
-- storage (CAccountDatabase, COrderDatabase, CPositionDatabase, CConfirmationData,
-- CNotificationData, COrderNotificationData), empty. A Jet database, kept as the Jet stand-in's
-- SQLite file; the build writes it into the program's Brokerage folder.
BEGIN;

CREATE TABLE [Accounts] ([Brokerage] TEXT(255) COLLATE NOCASE, [AccountName] TEXT(255) COLLATE NOCASE, [AccountData] LONGBLOB);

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

COMMIT;
