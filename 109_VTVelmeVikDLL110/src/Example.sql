-- The example profile PROFILES\Default.vtp (made from Profile.sql, then this): a stocks profile
-- whose market date is fixed at the end of its made data (2023-12-29), with the made symbols ACME
-- and BOLT of Data\ACME.csv and Data\BOLT.csv (made daily bars of 2023, read by the text-file
-- loader) in the group Made. It is
-- an end-of-day profile: its charts load the stored daily bars, with no live feed to wait for. Each
-- bar carries the time of its session's open (09:30 New York), the time of the program's daily bars.
-- Its strategies, Example (Strategies\Example.ots, made from ExampleStrategy.sql) and Plans (the same
-- with a Trade Plans block, Strategies\Plans.ots, ExampleStrategy.sql then ExamplePlans.sql), are enabled,
-- and its analysis keeps the strategies' orders for the reports (an end-of-day profile's default
-- is not to).
BEGIN;

INSERT INTO [Ini] ([Section], [Item], [Type], [DataString]) VALUES ('Description', 'Type', 4, 'Stocks');
INSERT INTO [Ini] ([Section], [Item], [Type], [DataString]) VALUES ('Description', 'Mode', 4, 'EOD');
INSERT INTO [Ini] ([Section], [Item], [Type], [DataString]) VALUES ('Description', 'Description', 4, 'Example profile with a made symbol');
INSERT INTO [Ini] ([Section], [Item], [Type], [DataBoolean]) VALUES ('Time Periods', 'FixedMarketDate', 1, -1);
INSERT INTO [Ini] ([Section], [Item], [Type], [DataDate]) VALUES ('Time Periods', 'MarketDate', 2, '2023-12-29 16:00:00');
INSERT INTO [Ini] ([Section], [Item], [Type], [DataBoolean]) VALUES ('Strategies', 'Example', 1, -1);
INSERT INTO [Ini] ([Section], [Item], [Type], [DataBoolean]) VALUES ('Strategies', 'Plans', 1, -1);
INSERT INTO [Ini] ([Section], [Item], [Type], [DataBoolean]) VALUES ('Analysis', 'EnableDataForReports', 1, -1);

INSERT INTO [FocusList] ([Symbol], [Country], [Exchange], [ExchangeName], [Type], [Name], [NVIndustry], [TradeSession], [DataSource], [DataPath]) VALUES ('ACME', 'US', 'NASDAQ', 'NASDAQ', 1, 'Acme Made Industries', 'Made', 0, 'CSV', 'Data\ACME.csv');
INSERT INTO [FocusList] ([Symbol], [Country], [Exchange], [ExchangeName], [Type], [Name], [NVIndustry], [TradeSession], [DataSource], [DataPath]) VALUES ('BOLT', 'US', 'NASDAQ', 'NASDAQ', 1, 'Bolt Made Motors', 'Made', 0, 'CSV', 'Data\BOLT.csv');

COMMIT;
