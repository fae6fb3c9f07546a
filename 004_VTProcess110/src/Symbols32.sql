-- Lists\US\Symbols32.vtd, the symbols database the program opens as goGlobals.gdbSymbols (a Jet
-- database, kept as the Jet stand-in's SQLite file; the build writes it into the program folder).
-- CSymbol looks a symbol up in its type's table (see CSymbol.GetSymTable) by the key symbol,
-- country, exchange and type; futures and currencies take their contract terms from Commodities.
-- A symbol's analysis reads its own strategies (Strategies, a list split by \), its open position
-- (Pos) and its back-test dates (BTStart, BTEnd) from its row. It ships with the example profile's
-- made stocks ACME and BOLT (PROFILES\Default.vtp, Data\ACME.csv, Data\BOLT.csv); a symbol added to a
-- profile's focus list joins its type's table (109 CWorld.AddSymbol), a stock also AllStocks.
BEGIN;

CREATE TABLE [Stocks] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20), [EarningsDate] DATETIME, [ConsensusEstimate] REAL,
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Industries] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [CustomGroups] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Indexes] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [AllSpreads] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Futures] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20), [Commodity] TEXT(20) COLLATE NOCASE, [FutureSubType] SMALLINT, [Close] REAL,
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Funds_AL] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Funds_MZ] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Options] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    [Strategies] LONGTEXT, [Pos] INT, [BTStart] DATETIME, [BTEnd] DATETIME,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE INDEX [SymbolKey] ON [Options] ([Symbol]);
CREATE INDEX [Stocks~SymbolKey] ON [Stocks] ([Symbol]);
CREATE INDEX [Industries~SymbolKey] ON [Industries] ([Symbol]);
CREATE INDEX [CustomGroups~SymbolKey] ON [CustomGroups] ([Symbol]);
CREATE INDEX [Indexes~SymbolKey] ON [Indexes] ([Symbol]);
CREATE INDEX [AllSpreads~SymbolKey] ON [AllSpreads] ([Symbol]);
CREATE INDEX [Futures~SymbolKey] ON [Futures] ([Symbol]);
CREATE INDEX [Funds_AL~SymbolKey] ON [Funds_AL] ([Symbol]);
CREATE INDEX [Funds_MZ~SymbolKey] ON [Funds_MZ] ([Symbol]);
CREATE TABLE [Commodities] ([Commodity] TEXT(20) COLLATE NOCASE NOT NULL, [Name] TEXT(100), [BrokerRoute] TEXT(50), [ExchangeAll] TEXT(50),
    [PFactor] DOUBLE, [Margin] DOUBLE, [Typical] REAL, [TickSize] DOUBLE, [Pip] DOUBLE, [LotSize] DOUBLE, [Spread] DOUBLE, [Leverage] DOUBLE,
    [LastTrading] TEXT(50), [RolloverRule] TEXT(50), [Months] TEXT(50), [CCMonths] TEXT(50), [FirstNotice] TEXT(50),
    CONSTRAINT [CommodityKey] PRIMARY KEY ([Commodity]));
CREATE INDEX [Commodities~SymbolKey] ON [Commodities] ([Commodity]);

-- Lists: the symbol lists the file holds (a list's display name and its table), which the symbol
-- list window reads of every .vtd in Lists\<country>\ (Edit > Symbol List looks an added symbol up in
-- them and needs one at least); the one list, Stocks, holds the file's stocks in a list's layout. A list's
-- name gives its symbols' type (frmSymbolList.GetSymbolTypeFromDisplayName): a plain name is a stock list,
-- "All Stocks" the composite of all stock lists, whose type the add-symbol dialog doesn't offer.
CREATE TABLE [Lists] ([DisplayName] TEXT(255), [TableName] TEXT(255));
CREATE TABLE [AllStocks] ([Symbol] TEXT(20) COLLATE NOCASE, [Country] TEXT(10), [Exchange] TEXT(50), [Type] SMALLINT, [Name] TEXT(100), [NVIndustry] TEXT(255), [TradeSession] SMALLINT);

INSERT INTO [Stocks] ([Symbol], [Country], [Exchange], [SymbolType], [Name]) VALUES ('ACME', 'US', 'NASDAQ', 1, 'Acme Made Industries');
INSERT INTO [Stocks] ([Symbol], [Country], [Exchange], [SymbolType], [Name]) VALUES ('BOLT', 'US', 'NASDAQ', 1, 'Bolt Made Motors');
INSERT INTO [AllStocks] SELECT [Symbol], [Country], [Exchange], [SymbolType], [Name], '', 0 FROM [Stocks];
INSERT INTO [Lists] ([DisplayName], [TableName]) VALUES ('Stocks', 'AllStocks');

COMMIT;
