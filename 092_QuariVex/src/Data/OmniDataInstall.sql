-- The installed symbols databases (OmniData\US\Stocks.OTD and Funds.OTD, made from Stocks.sql) as
-- the install leaves them: their DBInfo and compaction settings (CClientDatabase, in CIni's Ini
-- table). LastHistDate is the last day of the installed history (ACME.his ends on 2023-12-29): the
-- batch download asks the server for the daily quotes after it. Last file size is the size of the
-- database as installed (compacted), from which the history update judges its growth.
BEGIN;

CREATE TABLE [Ini] ([Section] TEXT(255) NOT NULL COLLATE NOCASE, [Item] TEXT(255) NOT NULL COLLATE NOCASE, [Type] INT NOT NULL, [Description] TEXT(255) COLLATE NOCASE,
    [DataBoolean] BIT, [DataDate] DATETIME, [DataLong] INT, [DataString] LONGTEXT COLLATE NOCASE, [DataSingle] REAL, [DataDouble] DOUBLE,
    [DataCurrency] CURRENCY, [DataBlob] LONGBLOB, CONSTRAINT [PrimaryKey] PRIMARY KEY ([Section], [Item]));
INSERT INTO [Ini] ([Section], [Item], [Type], [DataDate]) VALUES ('DBInfo', 'LastHistDate', 2, '2023-12-29 00:00:00');
INSERT INTO [Ini] ([Section], [Item], [Type], [DataLong]) SELECT 'Compact Database', 'Last file size', 3, page_count * page_size FROM pragma_page_count(), pragma_page_size();

COMMIT;
