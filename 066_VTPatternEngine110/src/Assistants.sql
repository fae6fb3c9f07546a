-- Database\Assistants.otd, the basic pattern database that CPatternManager opens (a Jet database,
-- kept as the Jet stand-in's SQLite file; the build writes it into the program's Database
-- folder). Its Classifications table holds, per pattern (its UniqueID, the class name) and
-- pattern key, the hits and average profit by which SetStrengths rates a result against the
-- strength minimums. No classification statistics ship: each pattern the manager registers from
-- CyvoVio has one row with no key, so its list is not empty and its results rate one star, as
-- any key without statistics does.
BEGIN;

CREATE TABLE [Classifications] ([PatternName] TEXT(50) COLLATE NOCASE, [PatternKey] TEXT(50) COLLATE NOCASE,
    [Hits] INT, [AvgProfit] REAL, PRIMARY KEY ([PatternName], [PatternKey]));
INSERT INTO [Classifications] VALUES
    ('CPatternCandle', '', 0, 0),
    ('CPatternConsolidations', '', 0, 0),
    ('CPatternFibonacci', '', 0, 0),
    ('CPatternGap', '', 0, 0),
    ('CPatternSaucer', '', 0, 0),
    ('CPatternSupportResistance', '', 0, 0),
    ('CPatternTrendlines', '', 0, 0),
    ('CPatternVolume', '', 0, 0);

COMMIT;
