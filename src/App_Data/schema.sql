-- SolviRex database (SQL Server, T-SQL): the tables and columns that clsDataHandling.vb uses,
-- the seed rows that it needs on an empty database, its stored procedures and trigger.
-- Where the code reads a row by index, the column order matters (web_user, Web_Dokumenttexte,
-- Richtext, Report).

CREATE TABLE key_tabelle (
    Beschreibung nvarchar(50) NOT NULL PRIMARY KEY,
    Key_Wert int NOT NULL
);
INSERT INTO key_tabelle (Beschreibung, Key_Wert) VALUES ('FirmaBeruf', 0);

CREATE TABLE web_menu (
    MenuNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Menutype int,
    Sort int,
    Aktiv bit
);

CREATE TABLE Firma (
    FirmaNr int NOT NULL PRIMARY KEY,
    NameZ1 nvarchar(100),
    Aktiv bit,
    Aktuell bit NOT NULL DEFAULT 0,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int
);

CREATE TABLE Ansprechpartner (
    AnsprechpartnerNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FirmaNr int,
    Anrede nvarchar(20),
    Name nvarchar(50),
    Vorname nvarchar(50),
    Tel nvarchar(30),
    Email nvarchar(100),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime
);

CREATE TABLE Beruf (
    BerufNr int NOT NULL PRIMARY KEY,
    Bezeichnung nvarchar(100),
    KlasseNr int
);

CREATE TABLE Zeiten (
    ZeitNr int NOT NULL PRIMARY KEY,
    Bezeichnung nvarchar(50)
);

CREATE TABLE FirmaBeruf (
    FirmaBerufNr int NOT NULL PRIMARY KEY,
    FirmaNr int,
    BerufNr int,
    AnsprechpartnerNr int,
    ZeitNr int,
    Bemerkung nvarchar(255),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int,
    Anzahl int,
    KlasseNr int
);

CREATE TABLE web_Lehrer (
    LehrerNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(50),
    Vorname nvarchar(50),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int
);

CREATE TABLE Klasse (
    KlasseNr int NOT NULL PRIMARY KEY,
    LehrerNr int
);

CREATE TABLE Schueler (
    SchuelerNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(50),
    Vorname nvarchar(50),
    KlasseNr int,
    Klassentyp int,
    Bemerkung nvarchar(255),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int
);

CREATE TABLE SchuelerBeruf (
    SchuelerBerufNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SchuelerNr int,
    BerufNr int,
    Prioritaet int,
    Bemerkung nvarchar(255),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int
);

CREATE TABLE Zuteilung (
    ZuteilungNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FirmaBerufNr int,
    SchuelerBerufNr int,
    ZeitNr int,
    AnsprechpartnerNr int,
    Aktiv bit NOT NULL DEFAULT 1,
    Mutierer int
);

CREATE TABLE web_user (
    Eintragnr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Username nvarchar(50),
    Passwort nvarchar(50),
    Usertype int,
    Provisorisch bit,
    Firmanr int,
    Lehrernr int,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Aktiv bit,
    Verifystring nvarchar(100)
);
-- The user that README names for a first login.
INSERT INTO web_user (Username, Passwort, Usertype, Provisorisch, Firmanr, Lehrernr, Erstellt_am, Mutiert_am, Aktiv, Verifystring)
VALUES ('admin', 'solvirex', 1, 0, 0, 0, getdate(), getdate(), 1, '');

CREATE TABLE Optionen (
    OptionNr int NOT NULL PRIMARY KEY,
    Inhalt nvarchar(max)
);

CREATE TABLE Web_Dokumenttexte (
    EintragNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Bezeichnung nvarchar(100),
    Beschreibung nvarchar(255),
    Datei varbinary(max),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int,
    rtf nvarchar(max)
);

CREATE TABLE Richtext (
    EintragNr int NOT NULL PRIMARY KEY,
    Datei varbinary(max),
    Inhalt nvarchar(max),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int
);

CREATE TABLE Report (
    ReportNr int NOT NULL PRIMARY KEY,
    Reportname nvarchar(100),
    SQL_Statement nvarchar(max)
);

CREATE TABLE SQLAbfragen (
    SQLNr int NOT NULL PRIMARY KEY,
    SQLScript nvarchar(max)
);

CREATE TABLE Web_Report (
    ID int NOT NULL PRIMARY KEY,
    Reportdatei nvarchar(255),
    sql nvarchar(max),
    sqltype nvarchar(50)
);
-- The report that editreport.aspx opens (src/reporting/Schuelerliste.frx).
INSERT INTO Web_Report (ID, Reportdatei, sql, sqltype) VALUES (18, 'Schuelerliste.frx', '', '');

CREATE TABLE webstatistik (
    Webstatistiknr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Jahr int,
    Beschreibung nvarchar(255),
    Aktiv bit,
    Erstellt_am datetime,
    Mutierer int
);
GO

CREATE PROCEDURE verify_klasse @klassenr int AS
SELECT CASE WHEN EXISTS (SELECT 1 FROM Klasse WHERE KlasseNr = @klassenr) THEN ''
            ELSE 'Die Klasse ' + CAST(@klassenr AS varchar(10)) + ' existiert nicht.' END AS Meldung
GO

CREATE PROCEDURE verify_schueler @schuelernr int AS
SELECT CASE WHEN EXISTS (SELECT 1 FROM Schueler WHERE SchuelerNr = @schuelernr) THEN ''
            ELSE 'Der Schueler ' + CAST(@schuelernr AS varchar(10)) + ' existiert nicht.' END AS Meldung
GO

-- Each active wish of priority @typ whose pupil has no active place yet gets a free place of an
-- active offer of the same Beruf: wishes in order of SchuelerBerufNr fill the free places of the
-- offers in order of FirmaBerufNr.
CREATE PROCEDURE zuteilung_durchfuehren @typ int AS
INSERT INTO Zuteilung (FirmaBerufNr, SchuelerBerufNr, ZeitNr, AnsprechpartnerNr, Aktiv, Mutierer)
SELECT o.FirmaBerufNr, w.SchuelerBerufNr, o.ZeitNr, o.AnsprechpartnerNr, 1, 1
FROM (SELECT sb.SchuelerBerufNr, sb.BerufNr,
             ROW_NUMBER() OVER (PARTITION BY sb.BerufNr ORDER BY sb.SchuelerBerufNr) AS Platz
      FROM SchuelerBeruf sb
      WHERE sb.Aktiv = 1 AND sb.Prioritaet = @typ
        AND NOT EXISTS (SELECT 1 FROM Zuteilung z INNER JOIN SchuelerBeruf s ON z.SchuelerBerufNr = s.SchuelerBerufNr
                        WHERE z.Aktiv = 1 AND s.SchuelerNr = sb.SchuelerNr)) w
INNER JOIN (SELECT f.FirmaBerufNr, f.BerufNr, f.ZeitNr, f.AnsprechpartnerNr, f.Frei,
                   SUM(f.Frei) OVER (PARTITION BY f.BerufNr ORDER BY f.FirmaBerufNr) AS Bis
            FROM (SELECT a.FirmaBerufNr, a.BerufNr, a.ZeitNr, a.AnsprechpartnerNr, a.Anzahl - COUNT(z.ZuteilungNr) AS Frei
                  FROM FirmaBeruf a LEFT JOIN Zuteilung z ON z.FirmaBerufNr = a.FirmaBerufNr AND z.Aktiv = 1
                  WHERE a.Aktiv = 1
                  GROUP BY a.FirmaBerufNr, a.BerufNr, a.ZeitNr, a.AnsprechpartnerNr, a.Anzahl
                  HAVING a.Anzahl > COUNT(z.ZuteilungNr)) f) o
  ON o.BerufNr = w.BerufNr AND w.Platz > o.Bis - o.Frei AND w.Platz <= o.Bis
GO

CREATE PROCEDURE SP_Web_Statistik @jahr int, @Beschreibung varchar(255), @Mutierer int AS
INSERT INTO webstatistik (Jahr, Beschreibung, Aktiv, Erstellt_am, Mutierer)
VALUES (@jahr, @Beschreibung, 1, getdate(), @Mutierer)
GO

-- A place added without time or contact (Insert_Zuteilung) takes those of its offer.
CREATE TRIGGER Zuteilung_Angebot ON Zuteilung AFTER INSERT AS
UPDATE Zuteilung
SET ZeitNr = COALESCE(ZeitNr, (SELECT f.ZeitNr FROM FirmaBeruf f WHERE f.FirmaBerufNr = Zuteilung.FirmaBerufNr)),
    AnsprechpartnerNr = COALESCE(AnsprechpartnerNr, (SELECT f.AnsprechpartnerNr FROM FirmaBeruf f WHERE f.FirmaBerufNr = Zuteilung.FirmaBerufNr))
WHERE ZeitNr IS NULL OR AnsprechpartnerNr IS NULL
GO
