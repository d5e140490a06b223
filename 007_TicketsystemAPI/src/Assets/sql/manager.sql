-- Schema of the external manager (ERP) database for MySQL/MariaDB, as far as the ticket system reads
-- and writes it: addresses, contact persons, articles, employees' passwords, orders and documents.
-- Load with: mariadb DB < manager.sql
CREATE TABLE IF NOT EXISTS Adressen (
  Adresse INT AUTO_INCREMENT PRIMARY KEY,
  Mandant INT NULL, Art INT NULL, Rechnungsanschrift INT NULL, Vertreter INT NULL, Mitarbeiter INT NULL,
  Nummer VARCHAR(50) NULL, Suchbegriff VARCHAR(255) NULL, Anrede VARCHAR(100) NULL, Firma1 VARCHAR(255) NULL, Firma2 VARCHAR(255) NULL,
  Name VARCHAR(255) NULL, Vorname VARCHAR(255) NULL, Titel VARCHAR(100) NULL, Strasse VARCHAR(255) NULL, Land VARCHAR(100) NULL,
  Plz VARCHAR(20) NULL, Ort VARCHAR(255) NULL, `Plz-Postfach` VARCHAR(20) NULL, Postfach VARCHAR(50) NULL,
  Telefon VARCHAR(100) NULL, Telefon2 VARCHAR(100) NULL, Telefax VARCHAR(100) NULL, Handy VARCHAR(100) NULL, Bild1 LONGBLOB NULL,
  `E-Mail` VARCHAR(255) NULL, Internet VARCHAR(255) NULL, Notiz TEXT NULL, Warnung TEXT NULL
);

CREATE TABLE IF NOT EXISTS Ansprechpartner (
  Zaehler INT AUTO_INCREMENT PRIMARY KEY,
  Adresse INT NULL, Anrede VARCHAR(100) NULL, Vorname VARCHAR(255) NULL, Name VARCHAR(255) NULL, Titel VARCHAR(100) NULL,
  Abteilung VARCHAR(255) NULL, Funktion VARCHAR(255) NULL, Telefon VARCHAR(100) NULL, Handy VARCHAR(100) NULL, EMail VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS Artikel (
  Artikel INT AUTO_INCREMENT PRIMARY KEY,
  Mandant INT NULL, Art INT NULL, Artikelnummer VARCHAR(100) NULL, EANNummer VARCHAR(100) NULL, Bezeichnung VARCHAR(255) NULL,
  VK1 DOUBLE NULL, VK2 DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS Mitarbeiter (
  Mitarbeiter INT AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NULL, Passwort VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS Auftrag (
  Auftrag INT AUTO_INCREMENT PRIMARY KEY,
  Adresse1 INT NULL, Art INT NULL, storniert SMALLINT NULL, Deaktiviert SMALLINT NULL, Start DATETIME NULL, Ende DATETIME NULL, inc_Min INT NULL
);

CREATE TABLE IF NOT EXISTS Dokument (
  Dokument INT AUTO_INCREMENT PRIMARY KEY,
  Adresse INT NULL, Mitarbeiter INT NULL, Titel VARCHAR(1000) NULL, Dateiname VARCHAR(1000) NULL, Erfasst DATETIME NULL,
  Uhrzeit DATETIME NULL, Bemerkung LONGTEXT NULL, Art INT NULL
);
