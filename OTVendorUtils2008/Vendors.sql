-- The vendors translation database (Dlls\Vendors.otd), in its plainest form: the three tables
-- OTVendorUtils reads, with no rows, so every symbol passes through untranslated until rows are added.
-- Translations: one row per vendor and symbol; empty Country/Exchange and SymbolType -1 fit every symbol.
CREATE TABLE Translations (VendorID TEXT(32) NOT NULL, Symbol TEXT(64) NOT NULL, Country TEXT(16), Exchange TEXT(16), SymbolType INTEGER DEFAULT -1, VendorSymbol TEXT(64) NOT NULL, Base TEXT(64));
CREATE INDEX TranslationsSymbol ON Translations (VendorID, Symbol);
CREATE INDEX TranslationsVendorSymbol ON Translations (VendorID, VendorSymbol);
-- Forex spot/forward rate codes and forex contributors: Code ("ECU Mar05", "BOA") and Description.
CREATE TABLE ForexCodes (Code TEXT(32) NOT NULL PRIMARY KEY, Description TEXT(255));
CREATE TABLE ForexContributors (Code TEXT(32) NOT NULL PRIMARY KEY, Description TEXT(255));
