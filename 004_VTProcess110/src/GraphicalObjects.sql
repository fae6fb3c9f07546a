-- The chart drawings of each symbol, one blob (CPersistenceGO's format) per chart key, as
-- CGraphicalObjects reads and writes them; the table goes into the database handed to
-- CGraphicalObjects.Initialize.
CREATE TABLE GraphicalObjects (Symbol TEXT(50) NOT NULL, Country TEXT(10) NOT NULL, Exchange TEXT(50) NOT NULL, SymbolType SHORT NOT NULL, GO LONGBINARY, CONSTRAINT PrimaryKey PRIMARY KEY (Symbol, Country, Exchange, SymbolType));
