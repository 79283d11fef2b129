-- Warehouse, items and receipt labels (WorkshopERP.Warehouse*.vb, WorkshopERP.Items*.vb; workshop orders write Lagerbewegungen too).

CREATE TABLE Kategorie (
  KategorieNr int NOT NULL PRIMARY KEY,
  Kategorie varchar(100) NULL
);

-- No Datum, Lieferantenname or E-Preis column: Artikel.* is read next to abfr_bestellvorschlag's.
CREATE TABLE Artikel (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ArtikelNr varchar(50) NULL,
  Artikelbez varchar(100) NULL,
  ArtikelbezLang varchar(500) NULL,
  EANCode varchar(50) NULL,
  Mengeneinheit varchar(20) NULL,
  Kategorie int NULL,
  Einkaufspreis decimal(19,4) NOT NULL DEFAULT 0,
  BewertungsEk decimal(19,4) NOT NULL DEFAULT 0,
  keinLager bit NOT NULL DEFAULT 0,
  Altteil bit NOT NULL DEFAULT 0,
  Auslage bit NOT NULL DEFAULT 0,
  Archiv bit NOT NULL DEFAULT 0
);

-- LieferantenID holds the supplier number (Lieferanten.LieferantenNr).
CREATE TABLE Artikelpreisliste (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ArtikelID int NOT NULL,
  LieferantenID int NOT NULL,
  EANCode varchar(50) NULL,
  HerstellerNr varchar(50) NULL,
  BestellNr varchar(50) NULL,
  LEK decimal(19,4) NULL,
  Datum datetime NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL
);

CREATE TABLE Lager (
  LagerNr varchar(50) NOT NULL PRIMARY KEY,
  Kurzbezeichnung varchar(100) NULL
);

-- The item-to-location assignment: bin, minimum stock and minimum order quantity.
CREATE TABLE ArtikelLagerstellen (
  ArtikelID int NOT NULL,
  Lagerstelle varchar(50) NOT NULL,
  Lagerplatz varchar(50) NULL,
  Mindestmenge decimal(19,4) NOT NULL DEFAULT 0,
  Mindestbestellmenge decimal(19,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (ArtikelID, Lagerstelle)
);

-- Bewegart: 1 receipt, 2 receipt from inventory, 3 issue (also by a workshop order), 4 issue from inventory.
-- Workshop order lines find their movement by WAPosID with MR=0 AND BW=0.
CREATE TABLE Lagerbewegungen (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Bewegart int NOT NULL,
  ArtikelID int NOT NULL,
  LieferantenID int NULL,
  WAID int NULL,
  WAPosID int NULL,
  MR int NOT NULL DEFAULT 0,
  BW int NOT NULL DEFAULT 0,
  Menge decimal(19,4) NOT NULL DEFAULT 0,
  [E-Preis] decimal(19,4) NULL,
  Lagerstelle varchar(50) NULL,
  Datum datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL,
  KEY (ArtikelID, Lagerstelle),
  KEY (WAPosID)
);

-- Counted stock; keyed by (ArtikelID, Lagerstelle) in the code, inserted without a check.
CREATE TABLE Inventurliste (
  ArtikelID int NOT NULL,
  Lagerstelle varchar(50) NOT NULL,
  IstBestand decimal(19,4) NULL,
  Datum datetime NULL,
  LetzterZugriff_Benutzer varchar(150) NULL,
  LetzterZugriff_Datum datetime NULL,
  KEY (ArtikelID, Lagerstelle)
);

CREATE TABLE MDELabelPrinters (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DisplayName varchar(100) NULL,
  TargetType varchar(10) NOT NULL DEFAULT 'TCP',
  HostNameOrPath varchar(500) NULL,
  Port int NULL,
  PrinterLanguage varchar(20) NULL,
  IsActive bit NOT NULL DEFAULT 1
);

CREATE TABLE MDELabelPrinterDeviceMap (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PrinterID int NOT NULL,
  DeviceID varchar(100) NOT NULL,
  IsActive bit NOT NULL DEFAULT 1,
  IsDefault bit NOT NULL DEFAULT 0
);

-- TemplateJson: {"raw": "label text with {{Placeholders}}"}.
CREATE TABLE MDELabelTemplates (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TemplateType varchar(50) NOT NULL,
  PrinterLanguage varchar(20) NOT NULL,
  IsActive bit NOT NULL DEFAULT 1,
  VersionNo int NOT NULL DEFAULT 1,
  TemplateJson longtext NULL
);

CREATE TABLE MDELabelPrintLog (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ReceiptPositionID int NULL,
  PrinterID int NULL,
  DeviceID varchar(100) NULL,
  Copies int NULL,
  IsSuccessful bit NOT NULL DEFAULT 0,
  Message longtext NULL,
  CreatedAt datetime NULL
);

CREATE VIEW abfr_artikellagerstellen AS
SELECT s.ArtikelID, s.Lagerstelle, l.Kurzbezeichnung, s.Lagerplatz, s.Mindestmenge, s.Mindestbestellmenge
FROM ArtikelLagerstellen s LEFT JOIN Lager l ON l.LagerNr = s.Lagerstelle;

-- Stock per item and location: Zugang = Bewegart 1,2; Abgang = Bewegart 3,4. tempBEK is the item's valuation
-- price, else the average price of its priced receipts there.
CREATE VIEW abfr_lagerbestand AS
SELECT b.ArtikelID, a.ArtikelNr, a.Artikelbez, a.Mengeneinheit, k.Kategorie, b.Lagerstelle, s.Lagerplatz,
  CASE WHEN a.BewertungsEk <> 0 THEN a.BewertungsEk ELSE COALESCE(b.EKWert / NULLIF(b.EKMenge, 0), 0) END AS tempBEK,
  b.Zugang, b.Abgang, b.Zugang - b.Abgang AS Bestand
FROM (SELECT ArtikelID, Lagerstelle,
        SUM(CASE WHEN Bewegart IN (1, 2) THEN Menge ELSE 0 END) AS Zugang,
        SUM(CASE WHEN Bewegart IN (3, 4) THEN Menge ELSE 0 END) AS Abgang,
        SUM(CASE WHEN Bewegart IN (1, 2) AND [E-Preis] > 0 THEN Menge * [E-Preis] ELSE 0 END) AS EKWert,
        SUM(CASE WHEN Bewegart IN (1, 2) AND [E-Preis] > 0 THEN Menge ELSE 0 END) AS EKMenge
      FROM Lagerbewegungen GROUP BY ArtikelID, Lagerstelle) b
  JOIN Artikel a ON a.ID = b.ArtikelID
  LEFT JOIN Kategorie k ON k.KategorieNr = a.Kategorie
  LEFT JOIN ArtikelLagerstellen s ON s.ArtikelID = b.ArtikelID AND s.Lagerstelle = b.Lagerstelle;

-- The count sheet: each counted row against the booked stock at that location.
CREATE VIEW abfr_inventur AS
SELECT i.ArtikelID, a.ArtikelNr, a.Artikelbez, a.Mengeneinheit, k.Kategorie, i.Lagerstelle, s.Lagerplatz,
  b.tempBEK, b.Zugang, b.Abgang, COALESCE(b.Bestand, 0) AS Bestand,
  i.IstBestand, i.IstBestand - COALESCE(b.Bestand, 0) AS Differenz, i.Datum
FROM Inventurliste i
  JOIN Artikel a ON a.ID = i.ArtikelID
  LEFT JOIN Kategorie k ON k.KategorieNr = a.Kategorie
  LEFT JOIN ArtikelLagerstellen s ON s.ArtikelID = i.ArtikelID AND s.Lagerstelle = i.Lagerstelle
  LEFT JOIN abfr_lagerbestand b ON b.ArtikelID = i.ArtikelID AND b.Lagerstelle = i.Lagerstelle;

-- The last purchase of each item: its latest receipt (Bewegart 1) with supplier, date and price.
CREATE VIEW abfr_bestellvorschlag AS
SELECT lb.ArtikelID, l.Lieferantenname, lb.Datum, lb.[E-Preis]
FROM Lagerbewegungen lb LEFT JOIN Lieferanten l ON l.LieferantenNr = lb.LieferantenID
WHERE lb.ID = (SELECT x.ID FROM Lagerbewegungen x WHERE x.ArtikelID = lb.ArtikelID AND x.Bewegart = 1
               ORDER BY x.Datum DESC, x.ID DESC LIMIT 1);
