-- Schema of the SellaDor database, as the code of 001_quadelio reads and writes it.
-- Loaded by the SQL Server stand-in (stubs/sqlserver) in file-name order; MariaDB in sql_mode MSSQL.
-- bit columns are BIT (read as Boolean); money is DECIMAL; identities are AUTO_INCREMENT.

CREATE TABLE Parameter (
  ParameterNr int NOT NULL PRIMARY KEY,
  Aktiviert bit NOT NULL DEFAULT 0,
  Text varchar(500) NULL,
  Modul1 varchar(255) NULL, Modul2 varchar(255) NULL, Modul3 varchar(255) NULL, Modul4 varchar(255) NULL, Modul5 varchar(255) NULL,
  Modul6 varchar(255) NULL, Modul7 varchar(255) NULL, Modul8 varchar(255) NULL, Modul9 varchar(255) NULL, Modul10 varchar(255) NULL
);

CREATE TABLE Personal (
  ID int NOT NULL PRIMARY KEY,
  FahrerNr varchar(50) NULL,
  FahrerName varchar(100) NULL,
  Anmeldung bit NOT NULL DEFAULT 0,
  Superuser int NOT NULL DEFAULT 0,
  Passwort varchar(100) NOT NULL DEFAULT '',
  WindowsAuthentifizierung bit NOT NULL DEFAULT 0,
  Benutzer varchar(100) NULL,
  Domäne varchar(100) NULL,
  Fahrer bit NOT NULL DEFAULT 0,
  Aktuell bit NOT NULL DEFAULT 0,
  Bearbeiter bit NOT NULL DEFAULT 0,
  Personalkarte varchar(50) NULL,
  AWSatz decimal(19,4) NULL,
  SollAW decimal(19,4) NULL,
  Mengeneinheit varchar(20) NULL,
  Sozialversicherungsnummer varchar(50) NULL,
  Versicherungsnummer varchar(50) NULL,
  Adresse varchar(100) NULL,
  Postleitzahl varchar(20) NULL,
  Ort varchar(100) NULL,
  TelefonPrivat varchar(50) NULL,
  TelefonBeruflich varchar(50) NULL,
  TelefonMobil varchar(50) NULL,
  EmailAdresse varchar(100) NULL,
  Geburtsdatum datetime NULL
);

CREATE TABLE Kunden (
  KundenNr int NOT NULL PRIMARY KEY,
  DebitorNr varchar(50) NULL,
  Firma varchar(100) NULL,
  Rechnungsadresse varchar(255) NULL,
  Ort varchar(100) NULL,
  Postleitzahl varchar(20) NULL,
  Telefonnummer varchar(50) NULL,
  Faxnummer varchar(50) NULL,
  UStIdNr varchar(50) NULL,
  SWIFT varchar(50) NULL,
  IBAN varchar(50) NULL,
  Kontonummer varchar(50) NULL
);

CREATE TABLE Fahrzeuge (
  KFZNr int NOT NULL PRIMARY KEY,
  Kennzeichen varchar(50) NULL,
  Hersteller varchar(100) NULL,
  Typ varchar(100) NULL,
  FahrgestellNr varchar(50) NULL,
  Zulassung datetime NULL,
  Kostenträger varchar(100) NULL,
  Kostenstelle varchar(100) NULL,
  Kilometerstand int NOT NULL DEFAULT 0,
  LauflEinheit int NOT NULL DEFAULT 1,
  StandardAnhängerID int NULL,
  EquipmentId varchar(50) NULL,
  VersicherungsGesellschaft varchar(100) NULL,
  VersicherungsNr varchar(50) NULL,
  KundenNr int NULL,
  Aktuell bit NOT NULL DEFAULT 0,
  Fremdfahrzeug bit NOT NULL DEFAULT 0
);

CREATE TABLE Lieferanten (
  LieferantenNr int NOT NULL PRIMARY KEY,
  KreditorNr varchar(50) NULL,
  Lieferantenname varchar(100) NULL,
  Kontaktperson varchar(100) NULL,
  Adresse varchar(255) NULL,
  Postleitzahl varchar(20) NULL,
  Ort varchar(100) NULL,
  Land varchar(50) NULL,
  Telefonnummer varchar(50) NULL,
  Faxnummer varchar(50) NULL,
  EmailAdresse varchar(100) NULL,
  Zahlungsfristen varchar(100) NULL,
  VSt varchar(20) NULL
);

-- One row for a login and a form refuses that form (ValidateRight: 106).
CREATE TABLE Berechtigungen (
  Anmeldename varchar(150) NOT NULL,
  Formular varchar(100) NOT NULL,
  gesperrt bit NOT NULL DEFAULT 1
);

CREATE TABLE MobileGeräte (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  GeräteID varchar(100) NOT NULL,
  Aktivierungscode varchar(100) NULL,
  Kurzbezeichnung varchar(100) NULL,
  Webservice bit NOT NULL DEFAULT 0,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Stays empty: the licence check stays in force.
CREATE TABLE Lizenzen (
  Lizenznummer1 varchar(50) NULL, Lizenznummer2 varchar(50) NULL, Lizenznummer3 varchar(50) NULL, Lizenznummer4 varchar(50) NULL,
  Lizenznummer5 varchar(50) NULL, Lizenznummer6 varchar(50) NULL, Lizenznummer7 varchar(50) NULL,
  Anfragenummer varchar(100) NULL,
  Aktivierungsnummer varchar(100) NULL
);

-- Invoice headers: FormatInvoiceNumber reads Rechnungsdatum for [RechnungsdatumYY].
CREATE TABLE RechnungKopf (
  RechnungsNr int NOT NULL PRIMARY KEY,
  Rechnungsdatum datetime NULL
);
CREATE TABLE TankabrechnungKopf LIKE RechnungKopf;
CREATE TABLE ManuelleRechnungKopf LIKE RechnungKopf;

-- User fields (Parameter.UpdateUserFields): Freifeld0-19 text, 20-24 dates, 25-29 yes/no.
CREATE TABLE MangelFreifelder (
  MAID int NOT NULL PRIMARY KEY,
  Freifeld0 varchar(50) NULL, Freifeld1 varchar(50) NULL, Freifeld2 varchar(50) NULL, Freifeld3 varchar(50) NULL, Freifeld4 varchar(50) NULL,
  Freifeld5 varchar(50) NULL, Freifeld6 varchar(50) NULL, Freifeld7 varchar(50) NULL, Freifeld8 varchar(50) NULL, Freifeld9 varchar(50) NULL,
  Freifeld10 varchar(255) NULL, Freifeld11 varchar(255) NULL, Freifeld12 varchar(255) NULL, Freifeld13 varchar(255) NULL, Freifeld14 varchar(255) NULL,
  Freifeld15 varchar(255) NULL, Freifeld16 varchar(255) NULL, Freifeld17 varchar(255) NULL, Freifeld18 varchar(255) NULL, Freifeld19 varchar(255) NULL,
  Freifeld20 datetime NULL, Freifeld21 datetime NULL, Freifeld22 datetime NULL, Freifeld23 datetime NULL, Freifeld24 datetime NULL,
  Freifeld25 bit NOT NULL DEFAULT 0, Freifeld26 bit NOT NULL DEFAULT 0, Freifeld27 bit NOT NULL DEFAULT 0,
  Freifeld28 bit NOT NULL DEFAULT 0, Freifeld29 bit NOT NULL DEFAULT 0,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);
CREATE TABLE WerkstattauftragFreifelder LIKE MangelFreifelder;
ALTER TABLE WerkstattauftragFreifelder CHANGE MAID WAID int NOT NULL;

-- The vehicle list (Vehicle.MasterData): one row per vehicle with its odometer reading and unit.
CREATE VIEW abfr_fahrzeugliste AS
SELECT KFZNr, Kennzeichen, Hersteller, Typ, FahrgestellNr, Zulassung, Kostenträger, Kostenstelle, Kilometerstand, LauflEinheit,
       StandardAnhängerID, EquipmentId, VersicherungsGesellschaft, VersicherungsNr, KundenNr, Aktuell, Fremdfahrzeug
FROM Fahrzeuge;
