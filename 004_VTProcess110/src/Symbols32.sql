-- Lists\US\Symbols32.vtd, the symbols database the program opens as goGlobals.gdbSymbols (a Jet
-- database, kept as the Jet stand-in's SQLite file; the build writes it into the program folder).
-- CSymbol looks a symbol up in its type's table (see CSymbol.GetSymTable) by the key symbol,
-- country, exchange and type; futures and currencies take their contract terms from Commodities.
-- It ships empty: a symbol that is not listed keeps CSymbol's defaults.
BEGIN;

CREATE TABLE [Stocks] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20), [EarningsDate] DATETIME, [ConsensusEstimate] REAL,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Industries] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [CustomGroups] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Indexes] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [AllSpreads] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Futures] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20), [Commodity] TEXT(20) COLLATE NOCASE, [FutureSubType] SMALLINT, [Close] REAL,
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Funds_AL] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Funds_MZ] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE TABLE [Options] ([Symbol] TEXT(20) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL, [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] SMALLINT NOT NULL,
    [Name] TEXT(100), [DisplaySymbol] TEXT(20), [ExchangeAll] TEXT(50), [IBSymbol] TEXT(20),
    PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType]));
CREATE INDEX [SymbolKey] ON [Options] ([Symbol]);
CREATE TABLE [Commodities] ([Commodity] TEXT(20) COLLATE NOCASE NOT NULL, [Name] TEXT(100), [BrokerRoute] TEXT(50), [ExchangeAll] TEXT(50),
    [PFactor] DOUBLE, [Margin] DOUBLE, [Typical] REAL, [TickSize] DOUBLE, [Pip] DOUBLE, [LotSize] DOUBLE, [Spread] DOUBLE, [Leverage] DOUBLE,
    [LastTrading] TEXT(50), [RolloverRule] TEXT(50), [Months] TEXT(50), [CCMonths] TEXT(50), [FirstNotice] TEXT(50),
    CONSTRAINT [CommodityKey] PRIMARY KEY ([Commodity]));

COMMIT;
