-- Database\SymData_Install.mdb, the empty price store of the current version that CLSDalriza
-- copies over a missing or outdated SymData.mdb (one file a profile mode); a Jet database, kept as
-- the Jet stand-in's SQLite file. The build writes it into the program's Database folder.
-- SymbolData holds one row a symbol and period: its bars packed in DataBlock (modDLL), their first
-- and last dates, the time zone they are stored in (enuNSTimeZone) and when the row was written.
BEGIN;

CREATE TABLE [SymbolData] ([Symbol] TEXT(50) COLLATE NOCASE NOT NULL, [Country] TEXT(10) COLLATE NOCASE NOT NULL,
    [Exchange] TEXT(50) COLLATE NOCASE NOT NULL, [SymbolType] INT NOT NULL, [Periodicity] INT NOT NULL,
    [Compression] SMALLINT NOT NULL, [DataBlock] LONGBLOB, [StartDate] DATETIME, [EndDate] DATETIME,
    [TimeZone] INT NOT NULL DEFAULT 0, [LastUpdated] DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
    [StartDateRequested] DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
    CONSTRAINT [PrimaryKey] PRIMARY KEY ([Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression]));

CREATE TABLE [Version] ([Number] TEXT(50) COLLATE NOCASE);
INSERT INTO [Version] VALUES ('2014.9.12');

COMMIT;
