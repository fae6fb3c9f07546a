-- _Stocks.OTD, the empty symbols database of the stocks that CFileDatabase copies into the
-- OmniData folder (<root>\US\Stocks.OTD) when none is there; a Jet database, kept as the Jet
-- stand-in's SQLite file. The build writes it into the program folder.
-- Symbols: a row a symbol (CClientDatabase), its history span and last bar, its sector/group/
-- subgroup (MGSECT, MG_IG2, MG_IG3) and fundamental fields; the scan lists add a column each, and
-- the free LIST_U1..LIST_U11 columns the list manager keeps at hand are already there (so its first
-- start has no columns to add and no compaction to run).
-- Folders, Lists: the scan lists (CSymbolListManager): the user's scans folder and the summary. FundamentalCriteria: the fundamental fields
-- the scans offer. FileRequests, CorruptedSymbols, DownloadedSymbols: what the download sends back.
BEGIN;

CREATE TABLE [Symbols] ([Symbol] TEXT(16) COLLATE NOCASE NOT NULL PRIMARY KEY, [Name] TEXT(255), [Country] TEXT(10),
    [Exchange] TEXT(50), [Type] INT NOT NULL DEFAULT 1, [Active] BIT NOT NULL DEFAULT -1, [Status] TEXT(1),
    [MGSECT] TEXT(10), [MG_IG2] TEXT(10), [MG_IG3] TEXT(10), [Optionable] BIT NOT NULL DEFAULT 0,
    [StartDate] DATETIME, [EndDate] DATETIME, [NumBars] LONG NOT NULL DEFAULT 0,
    [LastOpen] SINGLE, [LastHigh] SINGLE, [LastLow] SINGLE, [LastClose] SINGLE, [LastVolume] SINGLE,
    [LastOpenInt] SINGLE, [PrevClose] SINGLE, [Beta] SINGLE, [InverseSymbol] TEXT(16),
    [ETFFamilyID] LONG, [ETFCategoryID] LONG, [PE] DOUBLE, [MKTCAP] DOUBLE,
    [LIST_U1] INTEGER DEFAULT 0, [LIST_U2] INTEGER DEFAULT 0, [LIST_U3] INTEGER DEFAULT 0, [LIST_U4] INTEGER DEFAULT 0, [LIST_U5] INTEGER DEFAULT 0, [LIST_U6] INTEGER DEFAULT 0, [LIST_U7] INTEGER DEFAULT 0, [LIST_U8] INTEGER DEFAULT 0, [LIST_U9] INTEGER DEFAULT 0, [LIST_U10] INTEGER DEFAULT 0, [LIST_U11] INTEGER DEFAULT 0);

CREATE TABLE [SymbolStats] ([Symbol] TEXT(16) COLLATE NOCASE NOT NULL PRIMARY KEY);

CREATE TABLE [Folders] ([FolderID] LONG NOT NULL PRIMARY KEY, [FolderName] TEXT(255) NOT NULL,
    [IsEditable] BIT NOT NULL DEFAULT 0, [IsViewable] BIT NOT NULL DEFAULT -1, [IsDeletable] BIT NOT NULL DEFAULT 0,
    [Description] TEXT(255));
INSERT INTO [Folders] VALUES (1, 'My Scans', -1, -1, -1, 'My Scans');
INSERT INTO [Folders] VALUES (2, 'Summary', 0, -1, 0, 'Summary');

CREATE TABLE [Lists] ([ListID] LONG NOT NULL PRIMARY KEY, [FolderID] LONG NOT NULL, [FolderLookupID] LONG NOT NULL DEFAULT 0,
    [ParentListID] LONG NOT NULL DEFAULT 0, [ListName] TEXT(255) NOT NULL, [Description] TEXT(255), [Script] MEMO,
    [SQLText] MEMO, [Template] TEXT(255), [IsEditable] BIT NOT NULL DEFAULT -1, [IsViewable] BIT NOT NULL DEFAULT -1,
    [IsDeletable] BIT NOT NULL DEFAULT -1, [IsAnalyzed] BIT NOT NULL DEFAULT 0, [IsAlwaysAnalyzed] BIT NOT NULL DEFAULT 0,
    [IsQueryBased] BIT NOT NULL DEFAULT -1, [BasedOn] TEXT(1) NOT NULL DEFAULT 'F', [TotalCount] LONG NOT NULL DEFAULT 0,
    [Periodicity] INT NOT NULL DEFAULT 2, [Compression] INT NOT NULL DEFAULT 1, [LastEdited] DATETIME, [LastCalculated] DATETIME);
-- The summary list of every analyzed scan (ALL_ANALYZED_LIST_ID 1): its SQL is the scans' SQL joined
-- with OR, set at each start.
INSERT INTO [Lists] ([ListID], [FolderID], [ParentListID], [ListName], [Description], [IsEditable], [IsDeletable],
    [IsAnalyzed], [IsAlwaysAnalyzed], [IsQueryBased], [BasedOn]) VALUES (1, 2, 1, 'All Analyzed', 'All Analyzed', 0, 0, -1, -1, -1, 'F');

CREATE TABLE [ScanSortValues] ([ListId] LONG NOT NULL, [Symbol] TEXT(16) COLLATE NOCASE NOT NULL, [Value] DOUBLE,
    CONSTRAINT [PrimaryKey] PRIMARY KEY ([ListId], [Symbol]));

-- IndustryGroups: sectors (ID below 10), groups (10-99) and subgroups (100-999), as MGSECT, MG_IG2 and
-- MG_IG3 of Symbols hold them. Category, Family: the ETF categories and families (none here).
CREATE TABLE [IndustryGroups] ([GroupID] LONG NOT NULL PRIMARY KEY, [GroupName] TEXT(255) NOT NULL);
INSERT INTO [IndustryGroups] VALUES (1, 'Technology');
INSERT INTO [IndustryGroups] VALUES (11, 'Computer Software');
INSERT INTO [IndustryGroups] VALUES (111, 'Application Software');
CREATE TABLE [Category] ([Id] LONG NOT NULL PRIMARY KEY, [Name] TEXT(255) NOT NULL);
CREATE TABLE [Family] ([Id] LONG NOT NULL PRIMARY KEY, [Name] TEXT(255) NOT NULL);

CREATE TABLE [FundamentalCriteria] ([ShortName] TEXT(50) COLLATE NOCASE NOT NULL PRIMARY KEY, [FullName] TEXT(255) NOT NULL,
    [Description] TEXT(255) NOT NULL DEFAULT '', [MinimumValue] DOUBLE NOT NULL DEFAULT 0, [MaximumValue] DOUBLE NOT NULL DEFAULT 0,
    [DisplayType] INT NOT NULL DEFAULT 1, [NumDataPoints] LONG NOT NULL DEFAULT 0, [DataPointsValues] MEMO);
INSERT INTO [FundamentalCriteria] VALUES ('PE', 'Price/Earnings Ratio', 'Price over earnings per share', 0, 500, 1, 0, NULL);
INSERT INTO [FundamentalCriteria] VALUES ('MKTCAP', 'Market Capitalization', 'Shares times price, in millions', 0, 5000000, 1, 0, NULL);

-- CriteriaLibrary: the saved scan rules (CCriteriaRuleLibrary), each as its OmniScript. Version: the
-- lists' database version (CSymbolListManager.Initialize reads it).
CREATE TABLE [CriteriaLibrary] ([RuleName] TEXT(255) COLLATE NOCASE NOT NULL PRIMARY KEY, [Script] MEMO,
    [IsEditable] BIT NOT NULL DEFAULT -1, [IsViewable] BIT NOT NULL DEFAULT -1, [IsDeletable] BIT NOT NULL DEFAULT -1,
    [TotalCount] LONG NOT NULL DEFAULT 0, [LastEdited] DATETIME);
CREATE TABLE [Version] ([Number] TEXT(20) NOT NULL);
INSERT INTO [Version] VALUES ('2010.1');

CREATE TABLE [FundamentalUpdates] ([LastUpdate] DATETIME, [DatePosted] DATETIME, [FileName] TEXT(255));
CREATE TABLE [FundamentalReferences] ([Dalriza Fundamental Indicator] TEXT(255));

CREATE TABLE [FileRequests] ([DateRecorded] DATETIME NOT NULL, [FileName] TEXT(255) NOT NULL, [FileType] INT NOT NULL, [Reason] TEXT(255));
CREATE TABLE [CorruptedSymbols] ([DateRecorded] DATETIME NOT NULL, [Symbol] TEXT(16) COLLATE NOCASE NOT NULL, [Country] TEXT(10),
    [Exchange] TEXT(50), [Type] INT NOT NULL, [Corrupted] INT NOT NULL, [Description] TEXT(255));
CREATE TABLE [DownloadedSymbols] ([Symbol] TEXT(16) COLLATE NOCASE NOT NULL PRIMARY KEY, [DateDownloaded] DATETIME, [DateUpdated] DATETIME);

COMMIT;
