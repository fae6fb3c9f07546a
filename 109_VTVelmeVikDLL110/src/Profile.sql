-- Database\Profile_Install.vtp, the empty profile a new profile starts from (PROFILES\name.vtp);
-- a Jet database, kept as the Jet stand-in's SQLite file. Ini holds the profile's settings (CIni's
-- table), FocusList its symbols (a row a symbol: its group in NVIndustry, the data source its
-- bars come from, its exchange as the symbol lists sort it (Exchange) and as the analysis finds it
-- (ExchangeName), the names a trading-simulator session shows for it (DisplaySymbol, DisplayGroup),
-- and the signal statistics the analysis writes), PeriodSettings its timeframes (empty: the daily one is made when it opens).
BEGIN;

CREATE TABLE [Ini] ([Section] TEXT(255) NOT NULL COLLATE NOCASE, [Item] TEXT(255) NOT NULL COLLATE NOCASE, [Type] INT NOT NULL, [Description] TEXT(255) COLLATE NOCASE,
    [DataBoolean] BIT, [DataDate] DATETIME, [DataLong] INT, [DataString] LONGTEXT COLLATE NOCASE, [DataSingle] REAL, [DataDouble] DOUBLE,
    [DataCurrency] CURRENCY, [DataBlob] LONGBLOB, CONSTRAINT [PrimaryKey] PRIMARY KEY ([Section], [Item]));

CREATE TABLE [FocusList] ([Symbol] TEXT(50) COLLATE NOCASE, [Country] TEXT(10) COLLATE NOCASE, [Exchange] TEXT(50) COLLATE NOCASE, [ExchangeName] TEXT(50) COLLATE NOCASE, [Type] SMALLINT, [Name] TEXT(255) COLLATE NOCASE,
    [BaseSymbol] TEXT(50) COLLATE NOCASE, [NVIndustry] TEXT(255) COLLATE NOCASE, [TradeSession] SMALLINT, [WatchList] BIT NOT NULL DEFAULT 0, [DataSource] TEXT(50) COLLATE NOCASE, [DataPath] TEXT(255) COLLATE NOCASE,
    [DisplaySymbol] TEXT(50), [DisplayGroup] TEXT(255),
    [Sig] INT, [ADV] INT, [Bars] INT, [SigType] INT, [AdvisorCutoff] INT, [Strategy] TEXT(255), [SigRunDate] DATETIME,
    [BTHR] INT, [BTAPR] INT, [BTProfPct] INT, [BTNL] INT, [BTNS] INT, [BTNT] INT, [BTPL] INT, [BTPS] INT, [BTPT] INT, [BTZS] INT, [BTTDays] INT,
    [FTHR] INT, [FTAPR] INT, [FTProfPct] INT, [FTNL] INT, [FTNS] INT, [FTNT] INT, [FTPL] INT, [FTPS] INT, [FTPT] INT, [FTZS] INT, [FTTDays] INT,
    [ATR] REAL, [BPY] INT, [GSig] INT, [GSigCount] REAL, [Fulcrum] INT, [PAT] TEXT(50), [PName] TEXT(255), [STR] SMALLINT, [PD] SMALLINT, [DSSRank] INT);

CREATE TABLE [PeriodSettings] ([Periodicity] SMALLINT, [Compression] SMALLINT, [BasePeriodicity] SMALLINT, [BaseCompression] SMALLINT,
    [AdvisorThresholdPct] REAL, [votingTolerance] REAL, [enableGoodSys] SMALLINT, [maxGoodSys] SMALLINT, [MinSigForGoodSys] SMALLINT,
    [Use] SMALLINT, [Bars] INT, [LastBars] INT, [Description] TEXT(255) COLLATE NOCASE, [Parameters] LONGTEXT);

-- Columns: the focus list's columns (Class I an indicator column, S a signal one; its place in the
-- list of each profile type, FL and FLEasy), which the analysis computes per symbol. Empty: none.
CREATE TABLE [Columns] ([Class] TEXT(1), [ProfileMode] TEXT(1), [Period] TEXT(1), [Field] TEXT(64) COLLATE NOCASE, [ColName] TEXT(64),
    [Column] TEXT(64) COLLATE NOCASE, [Description] TEXT(255), [Memo] LONGTEXT, [Width] INT, [DataType] SMALLINT, [DataWidth] INT,
    [Stocks] SMALLINT, [StocksFL] SMALLINT, [StocksFLEasy] SMALLINT, [Futures] SMALLINT, [FuturesFL] SMALLINT, [FuturesFLEasy] SMALLINT,
    [Funds] SMALLINT, [FundsFL] SMALLINT, [FundsFLEasy] SMALLINT, [RequiredFL] SMALLINT, [NirvSys] SMALLINT);

-- Alerts: the profile's price, trendline, group and signal alerts (088 CVTAlertManager, a row an
-- alert); WatchList: the symbols put on the watch list. Both empty.
CREATE TABLE [Alerts] ([AlertID] INT, [Symbol] TEXT(50) COLLATE NOCASE, [Country] TEXT(50) COLLATE NOCASE, [Exchange] TEXT(50) COLLATE NOCASE, [Type] INT,
    [Periodicity] INT, [Compression] INT, [CreationDate] DATETIME, [NumBands] INT, [Date1] DATETIME, [Price1] REAL, [Date2] DATETIME,
    [Price2] REAL, [PriceAbove] BIT, [LastLimit] REAL, [Fired] BIT, [FiredAt] REAL, [DateFired] DATETIME, [Acknowledged] BIT,
    [DateAcknowledged] DATETIME, [Mode] INT, [TrendLine] BIT, [WAVPath] TEXT(255), [RTField] INT, [GTC] BIT, [AlertType] INT, [Status] INT,
    [AlwaysActive] BIT, [SigDirection] INT, [SigType] INT, [Patterns] LONGTEXT, [Timeout] DOUBLE, [ShowChart] BIT, [LongIndicator] LONGTEXT,
    [ShortIndicator] LONGTEXT, [PlayTimes] DOUBLE, [Strategy] TEXT(255));
CREATE TABLE [WatchList] ([Symbol] TEXT(50) COLLATE NOCASE, [Country] TEXT(50) COLLATE NOCASE, [Exchange] TEXT(50) COLLATE NOCASE, [Type] INT);

COMMIT;
