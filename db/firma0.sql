-- The schema the program queries, with the documents of December 2026 (tables 2612_...) that the
-- example receipts in samples/ use, and the user of src/config.ini.
CREATE DATABASE IF NOT EXISTS firma0 CHARACTER SET utf8 COLLATE utf8_polish_ci;
USE firma0;

CREATE TABLE firma (nodb VARCHAR(60), nodb1 VARCHAR(60), nodb2 VARCHAR(60));
INSERT INTO firma VALUES ('Hurtownia', 'Łąka', 'Sp. z o.o.');

CREATE TABLE 2612_dowod (rd VARCHAR(3), nrd VARCHAR(9), tez VARCHAR(5), regon VARCHAR(20), nodb VARCHAR(60),
  nodb1 VARCHAR(60), kodb VARCHAR(6), modb VARCHAR(40), uodb VARCHAR(60), s_z VARCHAR(1));
INSERT INTO 2612_dowod VALUES
  ('PA', '101', '0', '', '', '', '', '', '', 'G'),
  ('FV', '102', '14', 'PL 526-104-08-28', 'Jan', 'Kowalski', '00-950', 'Warszawa', 'ul. Długa 5', 'G');

CREATE TABLE 2612_slow (rd VARCHAR(3), opis VARCHAR(60));
INSERT INTO 2612_slow VALUES ('PA', 'Paragon'), ('FV', 'Faktura VAT [FISK]');

CREATE TABLE 2612_prawa (id VARCHAR(3), nr_kasy VARCHAR(3));
INSERT INTO 2612_prawa VALUES ('1', '2');

CREATE TABLE 2612_as (mag VARCHAR(3), indeks VARCHAR(9), tow_gram DOUBLE, tow_jm VARCHAR(5));
INSERT INTO 2612_as VALUES ('1', '1001', 0.5, 'kg'), ('1', '1002', 1, 'l');

CREATE USER IF NOT EXISTS 'etiuda'@'%' IDENTIFIED BY 'etiuda';
GRANT ALL ON firma0.* TO 'etiuda'@'%';
