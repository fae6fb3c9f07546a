-- Strategies\Plans.ots, the example profile's second strategy (Example.sql enables it): made from
-- ExampleStrategy.sql, then this, which puts a Trade Plans block (its template the default one until
-- the block's settings edit it) in the Orders block's place, over the same voting and systems blocks.
BEGIN;
UPDATE [_VotingTree] SET [DataString] = 'Trade Plans' WHERE [Section] = 'Start';
UPDATE [_VotingTree] SET [Section] = 'Trade Plans' WHERE [Section] = 'Orders';
UPDATE [_VotingTree] SET [DataString] = 'VTVotingEngine110.CBlockTradePlans' WHERE [Section] = 'Trade Plans' AND [Item] = 'ProgID';
COMMIT;
