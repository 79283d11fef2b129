-- Workshop: faults, workshop orders with their documents, part and labour lines, and time tracking
-- (WorkshopERP.Faults*.vb, WorkshopERP.Orders*.vb, TimeTracking*.vb). Needs 00_general.sql (Personal, Kunden, Fahrzeuge,
-- MangelFreifelder, WerkstattauftragFreifelder) and 30_warehouse.sql (Artikel, Lagerbewegungen).

CREATE TABLE MangelKopf (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KFZNr int NOT NULL DEFAULT 0,
  MNr varchar(50) NULL,
  MBez varchar(1000) NULL,
  Kilometerstand int NOT NULL DEFAULT 0,
  LauflEinheit int NOT NULL DEFAULT 1,
  Datum datetime NOT NULL,
  Zeitvorgabe int NOT NULL DEFAULT 0,
  Erledigt bit NOT NULL DEFAULT 0,
  ErledigtDatum datetime NULL,
  PersonalID int NOT NULL DEFAULT 0,
  FahrerID int NOT NULL DEFAULT 0,
  Priorität varchar(50) NOT NULL DEFAULT '',
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE MangelDokumente (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  MAID int NOT NULL,
  Bezeichnung varchar(255) NULL,
  Pfad varchar(2000) NULL,
  PersonalID int NOT NULL DEFAULT 0,
  Datum datetime NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- KFZNr or KundenNr is NULL when the order is for a customer or for a vehicle alone.
CREATE TABLE WerkstattauftragKopf (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KFZNr int NULL,
  KundenNr int NULL,
  WANr varchar(50) NULL,
  WABez varchar(1000) NULL,
  Kilometerstand int NOT NULL DEFAULT 0,
  LauflEinheit int NOT NULL DEFAULT 1,
  freiesKennzeichen varchar(50) NULL,
  freieZulassung varchar(50) NULL,
  freieFahrgestellNr varchar(50) NULL,
  Datum datetime NOT NULL,
  Zeitvorgabe int NOT NULL DEFAULT 0,
  Erledigt bit NOT NULL DEFAULT 0,
  Fremdauftrag bit NOT NULL DEFAULT 0,
  PersonalID int NOT NULL DEFAULT 0,
  TerminVon datetime NULL,
  TerminBis datetime NULL,
  TerminGUID varchar(50) NULL,
  Gebucht bit NOT NULL DEFAULT 0,
  Exportiert bit NOT NULL DEFAULT 0,
  Standort varchar(100) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE WerkstattauftragDokumente (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  WAID int NOT NULL,
  Bezeichnung varchar(255) NULL,
  Pfad varchar(2000) NULL,
  PersonalID int NOT NULL DEFAULT 0,
  Datum datetime NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Part lines; a stocked item's line has its issue (Bewegart 3) in Lagerbewegungen with WAPosID = ID.
CREATE TABLE WerkstattauftragPositionen (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  WAID int NOT NULL,
  ArtikelID int NOT NULL,
  Menge decimal(18,4) NOT NULL DEFAULT 0,
  "E-Preis" decimal(19,4) NOT NULL DEFAULT 0,
  Gesamtpreis decimal(19,4) NOT NULL DEFAULT 0,
  Bemerkung varchar(255) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Labour lines.
CREATE TABLE WerkstattauftragLohn (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  WAID int NOT NULL,
  PersonalID int NOT NULL DEFAULT 0,
  Datum datetime NOT NULL,
  Menge decimal(18,4) NOT NULL DEFAULT 0,
  "E-Preis" decimal(19,4) NOT NULL DEFAULT 0,
  Gesamtpreis decimal(19,4) NOT NULL DEFAULT 0,
  Bemerkung varchar(255) NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Time bookings on an order; IndustrieStd (hours) is computed by UpdateBookingPosition only.
CREATE TABLE Zeiterfassung (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  WAID int NOT NULL DEFAULT 0,
  PersonalID int NOT NULL DEFAULT 0,
  Beginn datetime NULL,
  Ende datetime NULL,
  GeräteID varchar(100) NULL,
  IndustrieStd decimal(10,2) NOT NULL DEFAULT 0,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

-- Faults with their vehicle, recorder (PersonalName), driver and user fields.
-- Fahrleistung: the vehicle's current reading; LauflFormat: the text of the unit (2 = operating hours).
CREATE VIEW abfr_maliste AS
SELECT m.ID, m.KFZNr, f.Kennzeichen, f.Hersteller, f.Typ, f.FahrgestellNr, f.Zulassung, f.Kostenträger,
  m.MNr, m.MBez, m.Kilometerstand, m.LauflEinheit, COALESCE(f.Kilometerstand, 0) AS Fahrleistung,
  CASE m.LauflEinheit WHEN 2 THEN 'Bh' ELSE 'km' END AS LauflFormat,
  m.Datum, m.Zeitvorgabe, m.Erledigt, m.ErledigtDatum, m.PersonalID, p.FahrerName AS PersonalName,
  m.FahrerID, d.FahrerName, m.Priorität,
  u.Freifeld0, u.Freifeld1, u.Freifeld2, u.Freifeld3, u.Freifeld4, u.Freifeld5, u.Freifeld6, u.Freifeld7, u.Freifeld8, u.Freifeld9,
  u.Freifeld10, u.Freifeld11, u.Freifeld12, u.Freifeld13, u.Freifeld14, u.Freifeld15, u.Freifeld16, u.Freifeld17, u.Freifeld18, u.Freifeld19,
  u.Freifeld20, u.Freifeld21, u.Freifeld22, u.Freifeld23, u.Freifeld24, u.Freifeld25, u.Freifeld26, u.Freifeld27, u.Freifeld28, u.Freifeld29
FROM MangelKopf m
LEFT JOIN Fahrzeuge f ON f.KFZNr = m.KFZNr
LEFT JOIN Personal p ON p.ID = m.PersonalID
LEFT JOIN Personal d ON d.ID = m.FahrerID
LEFT JOIN MangelFreifelder u ON u.MAID = m.ID;

-- Orders with vehicle (KundenNr = its owner), the order's customer (WAKundenNr; else the owner), mechanic,
-- user fields, and Summe = the order's part and labour totals.
CREATE VIEW abfr_waliste AS
SELECT w.ID, w.KFZNr, f.Kennzeichen, f.Hersteller, f.Typ, f.FahrgestellNr, f.Zulassung, f.Kostenträger,
  w.WANr, w.WABez, w.Kilometerstand, w.LauflEinheit, COALESCE(f.Kilometerstand, 0) AS Fahrleistung,
  CASE w.LauflEinheit WHEN 2 THEN 'Bh' ELSE 'km' END AS LauflFormat,
  w.Datum, w.Zeitvorgabe, CASE WHEN w.Fremdauftrag = 1 THEN 'Fremdauftrag' ELSE 'Eigenauftrag' END AS Auftragsart,
  w.Erledigt, w.Fremdauftrag, w.Exportiert, w.PersonalID, p.FahrerName,
  w.freiesKennzeichen, w.freieZulassung, w.freieFahrgestellNr, f.Aktuell, f.Fremdfahrzeug,
  COALESCE((SELECT SUM(Gesamtpreis) FROM WerkstattauftragPositionen WHERE WAID = w.ID), 0)
    + COALESCE((SELECT SUM(Gesamtpreis) FROM WerkstattauftragLohn WHERE WAID = w.ID), 0) AS Summe,
  f.KundenNr, w.KundenNr AS WAKundenNr, k.DebitorNr, k.Firma,
  w.TerminVon, w.TerminBis, w.Gebucht, w.TerminGUID, w.Standort,
  u.Freifeld0, u.Freifeld1, u.Freifeld2, u.Freifeld3, u.Freifeld4, u.Freifeld5, u.Freifeld6, u.Freifeld7, u.Freifeld8, u.Freifeld9,
  u.Freifeld10, u.Freifeld11, u.Freifeld12, u.Freifeld13, u.Freifeld14, u.Freifeld15, u.Freifeld16, u.Freifeld17, u.Freifeld18, u.Freifeld19,
  u.Freifeld20, u.Freifeld21, u.Freifeld22, u.Freifeld23, u.Freifeld24, u.Freifeld25, u.Freifeld26, u.Freifeld27, u.Freifeld28, u.Freifeld29
FROM WerkstattauftragKopf w
LEFT JOIN Fahrzeuge f ON f.KFZNr = w.KFZNr
LEFT JOIN Kunden k ON k.KundenNr = COALESCE(w.KundenNr, f.KundenNr)
LEFT JOIN Personal p ON p.ID = w.PersonalID
LEFT JOIN WerkstattauftragFreifelder u ON u.WAID = w.ID;

-- Every part and labour line of an order.
CREATE VIEW abfr_wadetunion AS
SELECT WAID, ID FROM WerkstattauftragPositionen
UNION ALL SELECT WAID, ID FROM WerkstattauftragLohn;

-- Part lines with the item and the location of their stock movement.
CREATE VIEW abfr_waposabrdetail AS
SELECT p.ID, p.WAID, p.ArtikelID, a.ArtikelNr, a.Artikelbez, a.Mengeneinheit, b.Lagerstelle, p.Bemerkung,
  p.Menge, p."E-Preis", p.Gesamtpreis
FROM WerkstattauftragPositionen p
LEFT JOIN Artikel a ON a.ID = p.ArtikelID
LEFT JOIN Lagerbewegungen b ON b.WAPosID = p.ID AND b.MR = 0 AND b.BW = 0;

-- Labour lines with the mechanic and his unit (default hours).
CREATE VIEW abfr_walohnabrdetail AS
SELECT l.ID, l.WAID, l.PersonalID, p.FahrerName, COALESCE(p.Mengeneinheit, 'Std') AS Mengeneinheit, l.Bemerkung,
  l.Datum, l.Menge, l."E-Preis", l.Gesamtpreis
FROM WerkstattauftragLohn l
LEFT JOIN Personal p ON p.ID = l.PersonalID;
