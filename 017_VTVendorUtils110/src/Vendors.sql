-- Dlls\Vendors.otd, the symbol translation database that CVendorDB reads (a Jet database, kept
-- as the Jet stand-in's SQLite file). The build writes it into the program's Dlls folder. It holds
-- the tables CVendorDB and frmForexContract read, the vendors that the code and its callers name,
-- and the formats and translations of one data vendor (DTN's IQFeed, vendor 4, whose forms the
-- code handles by name).
BEGIN;

CREATE TABLE [VendorsList] ([VendorID] INT NOT NULL PRIMARY KEY, [VendorName] TEXT(255) COLLATE NOCASE);
INSERT INTO [VendorsList] VALUES (4, 'DTN'), (9, 'TC2000'), (10, 'AIQ'), (11, 'PrilaVik'), (14, 'Nanexx');

-- Formats: futures as comma-separated items ([B] base, [M] month code, [Y1]/[Y2]/[Y4] year),
-- continuous futures around %B%, forex with %B pair, %S contributor separator, %C contributor and
-- %F forward code, class shares with %B and %C.
CREATE TABLE [VendorFormat] ([Index] INT NOT NULL PRIMARY KEY, [FutureFormat] TEXT(255) COLLATE NOCASE,
    [ContFormat] TEXT(255) COLLATE NOCASE, [ForexFormat] TEXT(255) COLLATE NOCASE,
    [CurrencySeparator] TEXT(255) COLLATE NOCASE, [ContributorSeparator] TEXT(255) COLLATE NOCASE,
    [SpotIndicator] TEXT(255) COLLATE NOCASE, [DefaultContributor] TEXT(255) COLLATE NOCASE,
    [DefaultRefCurrency] TEXT(255) COLLATE NOCASE, [ClassFormat] TEXT(255) COLLATE NOCASE,
    [OptionFormat] TEXT(255) COLLATE NOCASE);
INSERT INTO [VendorFormat] VALUES (4, '[B],[M],[Y2]', '%B%#', '%B%S%C', '', '.', '', 'FXCM', 'USD', '', '');

-- Base symbols that differ between the program and a vendor (SymbolType 6: future).
CREATE TABLE [SymbolTranslation] ([NirvSymbol] TEXT(255) COLLATE NOCASE, [VendorSymbol] TEXT(255) COLLATE NOCASE,
    [VendorIndex] INT, [SymbolType] INT);
INSERT INTO [SymbolTranslation] VALUES ('ES', '@ES', 4, 6), ('NQ', '@NQ', 4, 6), ('CL', 'QCL', 4, 6);

-- Corporate and municipal symbols, one column per vendor name.
CREATE TABLE [Indexes] ([OTSymbol] TEXT(255) COLLATE NOCASE, [DTN] TEXT(255) COLLATE NOCASE,
    [TC2000] TEXT(255) COLLATE NOCASE, [AIQ] TEXT(255) COLLATE NOCASE, [PrilaVik] TEXT(255) COLLATE NOCASE,
    [Nanexx] TEXT(255) COLLATE NOCASE);

-- Affixes a vendor puts on a country's symbols (SymbolType 1: stock); Replacement is "old|new".
CREATE TABLE [CountrySpecificSymbols] ([VendorID] INT, [CountryCode] TEXT(255) COLLATE NOCASE, [SymbolType] INT,
    [Prefix] TEXT(255) COLLATE NOCASE, [Suffix] TEXT(255) COLLATE NOCASE, [Replacement] TEXT(255) COLLATE NOCASE);
INSERT INTO [CountrySpecificSymbols] VALUES (4, 'CA', 1, 'C.', '', '');

-- The contributor '' (the vendor's own) and the spot code 'A0' are the defaults that 034's
-- CVendorUtils names and the account form preselects.
CREATE TABLE [ForexContributors] ([Code] TEXT(255) COLLATE NOCASE, [Description] TEXT(255) COLLATE NOCASE);
INSERT INTO [ForexContributors] VALUES ('', 'Default'), ('FXCM', 'FXCM');

CREATE TABLE [ForexSpotForwardCodes] ([Code] TEXT(255) COLLATE NOCASE, [Description] TEXT(255) COLLATE NOCASE);
INSERT INTO [ForexSpotForwardCodes] VALUES ('A0', 'Spot'), ('ON', 'Overnight'), ('TN', 'Tomorrow next'), ('SN', 'Spot next'),
    ('1W', 'One week'), ('1M', 'One month'), ('3M', 'Three months'), ('6M', 'Six months'), ('1Y', 'One year');

COMMIT;
