-- Database\ExchangeInfo.otd (and ExchangeInfo_Install.otd, the copy that ships with the program),
-- the exchange database that CTradePeriodMgr opens: its trading sessions, holidays and time zones
-- (a Jet database, kept as the Jet stand-in's SQLite file). The build writes both into the program's
-- Database folder. It holds the US stock exchanges the code names (NASDAQ, the default exchange
-- of the settings, NYSE, AMEX) and the US market holidays of 2024 to 2026.
-- Times are stored in UTC (the system zone of the time-zone manager) as times of the week of
-- Sunday 4 January 1998: Monday to Friday 09:30 to 16:00 Eastern Standard Time is 14:30 to 21:00.
-- TimeZoneId is an enuNSTimeZone (12: Eastern), [Time Zone] the old whole-hour offset. A holiday
-- of Exchange '*' holds for every exchange of its country; a whole day runs from 00:00 to 23:59
-- Eastern Standard Time.
BEGIN;

CREATE TABLE [ExchangeInfo] ([IndexOfTradeSession] SMALLINT, [Country] TEXT(2) COLLATE NOCASE,
    [Name] TEXT(50) COLLATE NOCASE, [Description] TEXT(255) COLLATE NOCASE, [Type] TEXT(50) COLLATE NOCASE,
    [ItemsTraded] TEXT(255) COLLATE NOCASE, [SymbolSuffix] TEXT(10) COLLATE NOCASE, [TickSize] DOUBLE,
    [PriceModifier] DOUBLE, [Time Zone] SMALLINT, [TimeZoneId] SMALLINT, [DailyBarsInWeekend] SMALLINT,
    [NumberOfSessions] SMALLINT, [FenveLio] BIT, PRIMARY KEY ([Country], [Name]));
INSERT INTO [ExchangeInfo] VALUES
    (1, 'US', 'NASDAQ', 'NASDAQ Stock Market', 'Stock', 'Stocks', '', 0.01, 1, -5, 12, 0, 5, 0),
    (2, 'US', 'NYSE', 'New York Stock Exchange', 'Stock', 'Stocks', '', 0.01, 1, -5, 12, 0, 5, 0),
    (3, 'US', 'AMEX', 'American Stock Exchange', 'Stock', 'Stocks', '', 0.01, 1, -5, 12, 0, 5, 0);

CREATE TABLE [Exchanges] ([Country] TEXT(2) COLLATE NOCASE, [Name] TEXT(50) COLLATE NOCASE,
    [IndexOfTradeSession] SMALLINT, [Session Name] TEXT(50) COLLATE NOCASE, [Start Time] DATETIME,
    [End Time] DATETIME);
INSERT INTO [Exchanges] VALUES
    ('US', 'NASDAQ', 1, 'Regular', '1998-01-05 14:30:00', '1998-01-05 21:00:00'),
    ('US', 'NASDAQ', 1, 'Regular', '1998-01-06 14:30:00', '1998-01-06 21:00:00'),
    ('US', 'NASDAQ', 1, 'Regular', '1998-01-07 14:30:00', '1998-01-07 21:00:00'),
    ('US', 'NASDAQ', 1, 'Regular', '1998-01-08 14:30:00', '1998-01-08 21:00:00'),
    ('US', 'NASDAQ', 1, 'Regular', '1998-01-09 14:30:00', '1998-01-09 21:00:00'),
    ('US', 'NYSE', 2, 'Regular', '1998-01-05 14:30:00', '1998-01-05 21:00:00'),
    ('US', 'NYSE', 2, 'Regular', '1998-01-06 14:30:00', '1998-01-06 21:00:00'),
    ('US', 'NYSE', 2, 'Regular', '1998-01-07 14:30:00', '1998-01-07 21:00:00'),
    ('US', 'NYSE', 2, 'Regular', '1998-01-08 14:30:00', '1998-01-08 21:00:00'),
    ('US', 'NYSE', 2, 'Regular', '1998-01-09 14:30:00', '1998-01-09 21:00:00'),
    ('US', 'AMEX', 3, 'Regular', '1998-01-05 14:30:00', '1998-01-05 21:00:00'),
    ('US', 'AMEX', 3, 'Regular', '1998-01-06 14:30:00', '1998-01-06 21:00:00'),
    ('US', 'AMEX', 3, 'Regular', '1998-01-07 14:30:00', '1998-01-07 21:00:00'),
    ('US', 'AMEX', 3, 'Regular', '1998-01-08 14:30:00', '1998-01-08 21:00:00'),
    ('US', 'AMEX', 3, 'Regular', '1998-01-09 14:30:00', '1998-01-09 21:00:00');

CREATE TABLE [Holidays] ([Country] TEXT(2) COLLATE NOCASE, [Exchange] TEXT(50) COLLATE NOCASE,
    [Start Time] DATETIME, [End Time] DATETIME, [FenveLio] BIT);
INSERT INTO [Holidays] VALUES
    ('US', '*', '2024-01-01 05:00:00', '2024-01-02 04:59:00', 0), ('US', '*', '2024-01-15 05:00:00', '2024-01-16 04:59:00', 0),
    ('US', '*', '2024-02-19 05:00:00', '2024-02-20 04:59:00', 0), ('US', '*', '2024-03-29 05:00:00', '2024-03-30 04:59:00', 0),
    ('US', '*', '2024-05-27 05:00:00', '2024-05-28 04:59:00', 0), ('US', '*', '2024-06-19 05:00:00', '2024-06-20 04:59:00', 0),
    ('US', '*', '2024-07-04 05:00:00', '2024-07-05 04:59:00', 0), ('US', '*', '2024-09-02 05:00:00', '2024-09-03 04:59:00', 0),
    ('US', '*', '2024-11-28 05:00:00', '2024-11-29 04:59:00', 0), ('US', '*', '2024-12-25 05:00:00', '2024-12-26 04:59:00', 0),
    ('US', '*', '2025-01-01 05:00:00', '2025-01-02 04:59:00', 0), ('US', '*', '2025-01-20 05:00:00', '2025-01-21 04:59:00', 0),
    ('US', '*', '2025-02-17 05:00:00', '2025-02-18 04:59:00', 0), ('US', '*', '2025-04-18 05:00:00', '2025-04-19 04:59:00', 0),
    ('US', '*', '2025-05-26 05:00:00', '2025-05-27 04:59:00', 0), ('US', '*', '2025-06-19 05:00:00', '2025-06-20 04:59:00', 0),
    ('US', '*', '2025-07-04 05:00:00', '2025-07-05 04:59:00', 0), ('US', '*', '2025-09-01 05:00:00', '2025-09-02 04:59:00', 0),
    ('US', '*', '2025-11-27 05:00:00', '2025-11-28 04:59:00', 0), ('US', '*', '2025-12-25 05:00:00', '2025-12-26 04:59:00', 0),
    ('US', '*', '2026-01-01 05:00:00', '2026-01-02 04:59:00', 0), ('US', '*', '2026-01-19 05:00:00', '2026-01-20 04:59:00', 0),
    ('US', '*', '2026-02-16 05:00:00', '2026-02-17 04:59:00', 0), ('US', '*', '2026-04-03 05:00:00', '2026-04-04 04:59:00', 0),
    ('US', '*', '2026-05-25 05:00:00', '2026-05-26 04:59:00', 0), ('US', '*', '2026-06-19 05:00:00', '2026-06-20 04:59:00', 0),
    ('US', '*', '2026-07-03 05:00:00', '2026-07-04 04:59:00', 0), ('US', '*', '2026-09-07 05:00:00', '2026-09-08 04:59:00', 0),
    ('US', '*', '2026-11-26 05:00:00', '2026-11-27 04:59:00', 0), ('US', '*', '2026-12-25 05:00:00', '2026-12-26 04:59:00', 0);

CREATE TABLE [CurrencySymbols] ([Symbol] TEXT(10) COLLATE NOCASE, [Name] TEXT(50) COLLATE NOCASE);

CREATE TABLE [Version] ([Number] TEXT(50) COLLATE NOCASE, [Content] INT);
INSERT INTO [Version] VALUES ('OT2008 PR3E', 1);

COMMIT;
