-- Strategies\Example.ots, the example profile's strategy (Example.sql enables it), as the strategy
-- editor saves one: a Jet database (the Jet stand-in's SQLite file) holding the block tree
-- (_VotingTree: the Orders block, which makes the trades, over the voting block Voter over the
-- systems block Systems) and each block's tables. Voter is the classic voting block (a voting block
-- with its advisor filter), the voting block the strategy editor asks for between systems and
-- orders. The systems block lists the parabolic SAR alone, on and forced, its parameters not
-- optimized; when the strategy loads, the block adds the other installed systems (off) and the
-- SAR's parameters with their default values. The other
-- blocks' tables and settings are their defaults, made on the first load (the Orders block's
-- stops: the fixed loss and eights stops on).
BEGIN;

CREATE TABLE [_VotingTree] ([Section] TEXT(255) NOT NULL COLLATE NOCASE, [Item] TEXT(255) NOT NULL COLLATE NOCASE, [Type] INT NOT NULL, [Description] TEXT(255) COLLATE NOCASE,
    [DataBoolean] BIT, [DataDate] DATETIME, [DataLong] INT, [DataString] LONGTEXT COLLATE NOCASE, [DataSingle] REAL, [DataDouble] DOUBLE,
    [DataCurrency] CURRENCY, [DataBlob] LONGBLOB, CONSTRAINT [PrimaryKey] PRIMARY KEY ([Section], [Item]));
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataString]) VALUES ('Start', 'Section', 4, 'Orders');
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataString]) VALUES ('Orders', 'ProgID', 4, 'VTVotingEngine110.CBlockStops');
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataLong]) VALUES ('Orders', 'NumConnections', 3, 1);
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataString]) VALUES ('Orders', 'Link_0', 4, 'Voter');
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataString]) VALUES ('Voter', 'ProgID', 4, 'VTVotingEngine110.CBlockClassicOTVoting');
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataLong]) VALUES ('Voter', 'NumConnections', 3, 1);
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataString]) VALUES ('Voter', 'Link_0', 4, 'Systems');
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataString]) VALUES ('Systems', 'ProgID', 4, 'VTVotingEngine110.CBlockSystemTesting');
INSERT INTO [_VotingTree] ([Section], [Item], [Type], [DataLong]) VALUES ('Systems', 'NumConnections', 3, 0);

CREATE TABLE [Systems_Systems] ([Name] TEXT(255) NOT NULL COLLATE NOCASE, [System] TEXT(255) NOT NULL COLLATE NOCASE, [Description] TEXT(255) NOT NULL COLLATE NOCASE,
    [Enabled] BIT NOT NULL DEFAULT FALSE, [Optimize] BIT NOT NULL DEFAULT FALSE, [Force] BIT NOT NULL DEFAULT FALSE, CONSTRAINT [PrimaryKey] PRIMARY KEY ([Name]));
INSERT INTO [Systems_Systems] ([Name], [System], [Description], [Enabled], [Optimize], [Force]) VALUES ('SAR', 'SAR', 'Parabolic SAR', -1, 0, -1);

CREATE TABLE [Systems_Parameters] ([Name] TEXT(255) NOT NULL COLLATE NOCASE, [Parameter] INT NOT NULL, [ParameterName] TEXT(255) NOT NULL COLLATE NOCASE,
    [Optimize] BIT NOT NULL DEFAULT FALSE, [MinValue] REAL NOT NULL, [MaxValue] REAL NOT NULL, [Increment] REAL NOT NULL, [DefaultValue] REAL NOT NULL,
    CONSTRAINT [PrimaryKey] PRIMARY KEY ([Name], [Parameter]));

COMMIT;
