-- Patterns.otd, the pattern database of the CPR-M libraries that CPatternManager opens from the
-- program folder (a Jet database, kept as the Jet stand-in's SQLite file; the build writes it
-- there). Without it the patterns of VTPatternsThree110 and VTPatternsFour110 are not analysed.
-- Its Classifications table is the one of Assistants.otd with a CPRM3 flag (Jet's True is -1).
-- No classification statistics ship: each of those patterns has one row with no key, so its
-- results rate one star, as any key without statistics does.
BEGIN;

CREATE TABLE [Classifications] ([PatternName] TEXT(50) COLLATE NOCASE, [PatternKey] TEXT(50) COLLATE NOCASE,
    [Hits] INT, [AvgProfit] REAL, [CPRM3] BIT, PRIMARY KEY ([PatternName], [PatternKey], [CPRM3]));
INSERT INTO [Classifications] VALUES
    ('CPatternCandle3', '', 0, 0, -1),
    ('CPatternConsolidations3', '', 0, 0, -1),
    ('CPatternFibonacci3', '', 0, 0, -1),
    ('CPatternGap3', '', 0, 0, -1),
    ('CPatternSaucer3', '', 0, 0, -1),
    ('CPatternSupportResistance3', '', 0, 0, -1),
    ('CPatternTrendlines3', '', 0, 0, -1),
    ('CPatternVolume3', '', 0, 0, -1),
    ('CPatternChannels', '', 0, 0, -1),
    ('CPatternCupHandle', '', 0, 0, -1),
    ('CPatternHeadShoulders', '', 0, 0, -1),
    ('CPatternRanges', '', 0, 0, -1),
    ('CPatternScallops', '', 0, 0, -1),
    ('CPatternTopBottom', '', 0, 0, -1);

COMMIT;
