-- The database that the server program keeps (cashdb.cdb), in SQLite's dialect: every table and
-- column that the given SQL names, typed as the code reads them. It holds no rows.
CREATE TABLE Files (FileID INTEGER PRIMARY KEY AUTOINCREMENT, FileName TEXT, FileTypeID INTEGER, PageText TEXT, BinValue BLOB, IndexedPageText TEXT, GroupDescription TEXT, FileDescription TEXT);
CREATE TABLE SearchResults (FileName TEXT, PageText TEXT);
CREATE TABLE tmpWordPagesSearch (UserID INTEGER, Step INTEGER, FileID INTEGER);
CREATE TABLE AppState (KeyName TEXT, KeyValue TEXT);
CREATE TABLE [Spisak klijenata] (KlijentID INTEGER PRIMARY KEY AUTOINCREMENT, [Ime klijenta] TEXT, [Registracijski broj] TEXT, Grupa TEXT, Tip TEXT, Aktivan BOOLEAN, Brisan BOOLEAN, NovaIzmjena BOOLEAN, Sync BOOLEAN, Datum DATETIME, [Ime racunala] TEXT, Poruka TEXT);
CREATE TABLE [Podaci o korisniku] (ID INTEGER PRIMARY KEY, [Serijski broj] TEXT, [Broj klijenata] INTEGER, [Broj novih klijenata] INTEGER, [Broj instaliranih klijenata] INTEGER, Kljuc TEXT);
CREATE TABLE Ogranicenje (Pocetak DATETIME, Kraj DATETIME, CorporateLicenca BOOLEAN);
CREATE TABLE Pretplata ([Pocetak pretplate] DATETIME, [Kraj pretplate] DATETIME);
