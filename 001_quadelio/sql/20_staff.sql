-- Staff (Staff.vb): departure controls, driving-licence checks, staff master data.
-- Personal and Fahrzeuge (00_general.sql) already have every column these jobs read.

-- Tasks, templates of tasks, and the templates assigned to each vehicle (GetPatternList).
CREATE TABLE AbfahrtskontrolleAufgaben (
  ID int NOT NULL PRIMARY KEY,
  Kurzbezeichnung varchar(100) NULL,
  Beschreibung varchar(1000) NULL,
  Priorität varchar(20) NULL,
  Pflicht bit NOT NULL DEFAULT 0,
  IstMangel bit NOT NULL DEFAULT 0
);

CREATE TABLE AbfahrtskontrolleVorlagen (
  ID int NOT NULL PRIMARY KEY,
  Kurzbezeichnung varchar(100) NULL
);

CREATE TABLE AbfahrtskontrolleVorlageAufgaben (
  AbfahrtskontrolleVorlageID int NOT NULL,
  AbfahrtskontrolleAufgabeID int NOT NULL,
  Reihenfolge int NOT NULL DEFAULT 0,
  PRIMARY KEY (AbfahrtskontrolleVorlageID, AbfahrtskontrolleAufgabeID)
);

CREATE TABLE AbfahrtskontrolleVorlagenZuordnung (
  KFZNr int NOT NULL,
  AbfahrtskontrolleVorlagenID int NOT NULL,
  PRIMARY KEY (KFZNr, AbfahrtskontrolleVorlagenID)
);

-- One departure control of a vehicle by a driver (PersonalNr → Personal.ID).
CREATE TABLE AbfahrtskontrolleKopf (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PersonalNr int NOT NULL,
  KFZNr int NOT NULL,
  Kontrolldatum datetime NOT NULL,
  Kontrollort varchar(255) NULL,
  Longitude double NOT NULL DEFAULT 0,
  Latitude double NOT NULL DEFAULT 0,
  Kurzbezeichnung varchar(100) NULL,
  Kilometerstand double NOT NULL DEFAULT 0,
  Erledigt bit NOT NULL DEFAULT 0,
  ErledigtDatum datetime NULL,
  PersonalID int NULL,
  Datum datetime NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE AbfahrtskontrollePositionen (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AbfahrtskontrolleID int NOT NULL,
  AbfahrtskontrolleAufgabeID int NOT NULL,
  Erledigt bit NOT NULL DEFAULT 0,
  ErledigtDatum datetime NULL,
  Ergebnis bit NOT NULL DEFAULT 0,
  Zusatzangabe varchar(255) NULL,
  MangelID int NOT NULL DEFAULT 0,
  Bemerkung varchar(1000) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE AbfahrtskontrolleDokumente (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AbfahrtskontrolleID int NOT NULL,
  Bezeichnung varchar(255) NULL,
  Pfad varchar(2000) NULL,
  PersonalID int NOT NULL DEFAULT 0,
  Datum datetime NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Vehicles assigned to a person, both ends of the period inclusive (CurrentAssignedVehicles).
CREATE TABLE PersonalFahrzeugZuordnung (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PersonalNr int NOT NULL,
  KFZNr int NOT NULL,
  ZeitraumVon datetime NOT NULL,
  ZeitraumBis datetime NOT NULL
);

-- The RFID tag on a driver's licence, and the interval in days at which that licence is to be checked.
CREATE TABLE PersonalRFIDFührerschein (
  PersonalNr int NOT NULL,
  RFIDFührerschein varchar(50) NOT NULL PRIMARY KEY,
  Intervall int NOT NULL DEFAULT 180
);

-- One check of a licence; LetzterZugriff_Benutzer is the device (4th field of the scanned CSV).
CREATE TABLE PersonalFührerscheinkontrollen (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PersonalNr int NOT NULL,
  Kontrollzeitpunkt datetime NOT NULL,
  Bemerkung varchar(255) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- One row per departure control, with driver and vehicle; Fahrleistung is the vehicle's current reading
-- in its unit (LauflEinheit 2 = operating hours, else km).
CREATE VIEW abfr_pabfahrtskontrollen AS
SELECT k.ID, k.PersonalNr, p.FahrerNr, p.FahrerName, k.KFZNr, f.Kennzeichen, k.Kilometerstand,
  COALESCE(f.LauflEinheit, 1) AS LauflEinheit, COALESCE(f.Kilometerstand, 0) AS Fahrleistung,
  CASE WHEN f.LauflEinheit = 2 THEN 'Bh' ELSE 'km' END AS LauflFormat,
  k.Kontrolldatum, k.Kontrollort, k.Longitude, k.Latitude, k.Kurzbezeichnung, k.Erledigt, k.ErledigtDatum
FROM AbfahrtskontrolleKopf k
  LEFT JOIN Personal p ON p.ID = k.PersonalNr
  LEFT JOIN Fahrzeuge f ON f.KFZNr = k.KFZNr;

-- One row per active driver and RFID tag: last check, next check (last + Intervall days), days until it is
-- due (negative: overdue), and the device of the last check. Drivers never checked have NULLs there.
CREATE VIEW abfr_pfskontrollen AS
SELECT p.ID, p.FahrerNr, p.FahrerName, r.RFIDFührerschein, r.Intervall, l.LetztePrüfung,
  l.LetztePrüfung + INTERVAL r.Intervall DAY AS NächstePrüfung,
  DATEDIFF(l.LetztePrüfung + INTERVAL r.Intervall DAY, CURRENT_DATE) AS FälligIn,
  (SELECT c.LetzterZugriff_Benutzer FROM PersonalFührerscheinkontrollen c WHERE c.PersonalNr = p.ID
   ORDER BY c.Kontrollzeitpunkt DESC, c.ID DESC LIMIT 1) AS LetzterZugriff_Benutzer
FROM Personal p
  INNER JOIN PersonalRFIDFührerschein r ON r.PersonalNr = p.ID
  LEFT JOIN (SELECT PersonalNr, MAX(Kontrollzeitpunkt) AS LetztePrüfung FROM PersonalFührerscheinkontrollen
             GROUP BY PersonalNr) l ON l.PersonalNr = p.ID
WHERE p.Aktuell = 0;

CREATE VIEW abfr_personalliste AS
SELECT ID, FahrerNr, FahrerName, Personalkarte, AWSatz, SollAW, Mengeneinheit, Sozialversicherungsnummer,
  Versicherungsnummer, Adresse, Postleitzahl, Ort, TelefonPrivat, TelefonBeruflich, TelefonMobil, EmailAdresse,
  Bearbeiter, Fahrer, Aktuell
FROM Personal;
