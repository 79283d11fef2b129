-- Fleet: accidents (FleetERP.Accidents, FleetERP*.vb).

CREATE TABLE Unfallart (
  Unfallart varchar(20) NOT NULL PRIMARY KEY,
  Bezeichnung varchar(100) NULL
);

-- Erledigt, Polizeibericht, Stillstand: CreateAccident leaves them out, the reads take them without a DBNull check.
CREATE TABLE UnfallKopf (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KFZNr int NOT NULL,
  Unfallart varchar(20) NULL,
  Bezeichnung varchar(255) NULL,
  FahrerID int NOT NULL DEFAULT 0,
  Beschreibung text NULL,
  Unfalldatum datetime NOT NULL,
  Unfallort varchar(255) NULL,
  Land varchar(50) NULL,
  Datum datetime NULL,
  PersonalID int NOT NULL DEFAULT 0,
  Eigenschaden text NULL,
  Geschädigter varchar(255) NULL,
  Adresse varchar(255) NULL,
  Ort varchar(100) NULL,
  Postleitzahl varchar(20) NULL,
  Fahrzeug varchar(100) NULL,
  Kennzeichen varchar(50) NULL,
  VersicherungsName varchar(100) NULL,
  VersicherungsNr varchar(50) NULL,
  Telefonnummer varchar(50) NULL,
  Fremdschaden text NULL,
  Bemerkung text NULL,
  Erledigt bit NOT NULL DEFAULT 0,
  Polizeibericht bit NOT NULL DEFAULT 0,
  Polizeiberichttext text NULL,
  Stillstand bit NOT NULL DEFAULT 0,
  Stillstandtext text NULL,
  SummeEigenschaden decimal(19,4) NULL,
  SummeFremdschaden decimal(19,4) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE UnfallDokumente (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UnfallID int NOT NULL,
  Bezeichnung varchar(255) NULL,
  Pfad varchar(2000) NULL,
  PersonalID int NOT NULL DEFAULT 0,
  Datum datetime NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE UnfallFreifelder (
  UnfallID int NOT NULL PRIMARY KEY,
  Freifeld0 varchar(255) NULL, Freifeld1 varchar(255) NULL, Freifeld2 varchar(255) NULL, Freifeld3 varchar(255) NULL,
  Freifeld4 varchar(255) NULL, Freifeld5 varchar(255) NULL, Freifeld6 varchar(255) NULL, Freifeld7 varchar(255) NULL,
  Freifeld8 varchar(255) NULL, Freifeld9 varchar(255) NULL, Freifeld10 varchar(255) NULL, Freifeld11 varchar(255) NULL,
  Freifeld12 varchar(255) NULL, Freifeld13 varchar(255) NULL, Freifeld14 varchar(255) NULL, Freifeld15 varchar(255) NULL,
  Freifeld16 varchar(255) NULL, Freifeld17 varchar(255) NULL, Freifeld18 varchar(255) NULL, Freifeld19 varchar(255) NULL,
  Freifeld20 datetime NULL, Freifeld21 datetime NULL, Freifeld22 datetime NULL, Freifeld23 datetime NULL, Freifeld24 datetime NULL,
  Freifeld25 bit NULL, Freifeld26 bit NULL, Freifeld27 bit NULL, Freifeld28 bit NULL, Freifeld29 bit NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Invoices of third parties and workshop orders booked to an accident; the code only deletes them with it.
CREATE TABLE UnfallFremdrechnung (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UnfallID int NOT NULL,
  LieferantenNr int NULL,
  RechnungsNr varchar(50) NULL,
  Rechnungsdatum datetime NULL,
  Betrag decimal(19,4) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE UnfallWerkstattauftrag (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UnfallID int NOT NULL,
  WAID int NOT NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Costs of a vehicle; UnfallID set where an accident caused them.
CREATE TABLE Fahrzeugkosten (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KFZNr int NOT NULL,
  UnfallID int NULL,
  Datum datetime NULL,
  Bezeichnung varchar(255) NULL,
  Betrag decimal(19,4) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- A driver's licence (one record a person); "Z" is the additional licence.
CREATE TABLE PersonalFührerschein (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PersonalNr int NOT NULL UNIQUE,
  Führerscheinnummer varchar(50) NULL,
  Ausstellungsdatum datetime NULL,
  Ablaufdatum datetime NULL,
  Ausstellungsbehörde varchar(100) NULL,
  Ausgabedatum datetime NULL,
  FührerscheinnummerZ varchar(50) NULL,
  DatumZ datetime NULL,
  KlassenZ varchar(50) NULL
);

-- One row an accident, with vehicle, type, driver and licence, the vehicle's customer, the recorder and the user fields.
CREATE VIEW abfr_unfallbericht AS
SELECT u.ID, u.KFZNr,
  f.Kennzeichen AS [Fahrzeuge.Kennzeichen], f.Hersteller, f.Typ, f.FahrgestellNr, f.Kostenträger, f.VersicherungsGesellschaft,
  f.VersicherungsNr AS [Fahrzeuge.VersicherungsNr],
  u.Unfallart, u.Bezeichnung, a.Bezeichnung AS Unfallartbez,
  u.FahrerID, p.FahrerNr, p.FahrerName, p.Adresse AS FahrerAdresse, p.Postleitzahl AS FahrerPostleitzahl, p.Ort AS FahrerOrt,
  p.TelefonPrivat AS FahrerTelefonPrivat, p.TelefonBeruflich AS FahrerTelefonBeruflich, p.TelefonMobil AS FahrerTelefonMobil,
  p.EmailAdresse AS FahrerEmailAdresse, p.Geburtsdatum AS FahrerGeburtsdatum,
  l.ID AS FahrerFührerscheinID, l.Führerscheinnummer AS FahrerFührerscheinnummer,
  l.Ausstellungsdatum AS FahrerFührerscheinAusstellungsdatum, l.Ablaufdatum AS FahrerFührerscheinAblaufdatum,
  l.Ausstellungsbehörde AS FahrerFührerscheinAusstellungsbehörde, l.Ausgabedatum AS FahrerFührerscheinAusgabedatum,
  l.FührerscheinnummerZ AS FahrerFührerscheinnummerZ, l.DatumZ AS FahrerFührerscheinDatumZ, l.KlassenZ AS FahrerFührerscheinklassenZ,
  k.Firma AS KundeFirma, k.Rechnungsadresse AS KundeRechnungsadresse, k.Ort AS KundeOrt, k.Postleitzahl AS KundePostleitzahl,
  k.Telefonnummer AS KundeTelefonnummer, k.Faxnummer AS KundeFaxnummer, k.UStIdNr AS KundeUStIdNr, k.SWIFT AS KundeSWIFT,
  k.IBAN AS KundeIBAN, k.Kontonummer AS KundeKontonummer,
  u.Beschreibung, u.Unfalldatum AS UnfallDatum, u.Unfallort, u.Land, u.Eigenschaden, u.Geschädigter, u.Adresse, u.Postleitzahl, u.Ort,
  u.Fahrzeug, u.Kennzeichen AS [UnfallKopf.Kennzeichen], u.VersicherungsName, u.VersicherungsNr AS [UnfallKopf.VersicherungsNr],
  u.Telefonnummer, u.Fremdschaden, u.Bemerkung, u.Erledigt, u.Datum, u.Polizeibericht, u.Polizeiberichttext AS PolizeiberichtText,
  u.Stillstand, u.Stillstandtext AS StillstandText, u.SummeEigenschaden, u.SummeFremdschaden, e.FahrerName AS Erfasser,
  z.Freifeld0, z.Freifeld1, z.Freifeld2, z.Freifeld3, z.Freifeld4, z.Freifeld5, z.Freifeld6, z.Freifeld7, z.Freifeld8, z.Freifeld9,
  z.Freifeld10, z.Freifeld11, z.Freifeld12, z.Freifeld13, z.Freifeld14, z.Freifeld15, z.Freifeld16, z.Freifeld17, z.Freifeld18, z.Freifeld19,
  z.Freifeld20, z.Freifeld21, z.Freifeld22, z.Freifeld23, z.Freifeld24, z.Freifeld25, z.Freifeld26, z.Freifeld27, z.Freifeld28, z.Freifeld29
FROM UnfallKopf u
  LEFT JOIN Fahrzeuge f ON f.KFZNr = u.KFZNr
  LEFT JOIN Unfallart a ON a.Unfallart = u.Unfallart
  LEFT JOIN Personal p ON p.ID = u.FahrerID
  LEFT JOIN PersonalFührerschein l ON l.PersonalNr = u.FahrerID
  LEFT JOIN Kunden k ON k.KundenNr = f.KundenNr
  LEFT JOIN Personal e ON e.ID = u.PersonalID
  LEFT JOIN UnfallFreifelder z ON z.UnfallID = u.ID;
