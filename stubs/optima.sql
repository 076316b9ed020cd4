-- Stand-in for Optima's databases: the configuration database listing two companies, and each
-- company's database with the counterparties and the VAT register that the program uses.
CREATE DATABASE "CDN_KNF_Konfiguracja";
CREATE DATABASE "CDN_Firma_Demo";
\connect CDN_KNF_Konfiguracja
CREATE SCHEMA CDN;
CREATE TABLE CDN.Bazy (Baz_BazID serial PRIMARY KEY, Baz_Nazwa varchar(255) NOT NULL, Baz_NazwaBazy varchar(128) NOT NULL);
INSERT INTO CDN.Bazy (Baz_Nazwa, Baz_NazwaBazy) VALUES ('Firma Demo', 'CDN_Firma_Demo'), ('Druga Firma', 'CDN_Druga_Firma');
\connect CDN_Firma_Demo
CREATE SCHEMA CDN;
CREATE TABLE CDN.Kontrahenci (Knt_KntId serial PRIMARY KEY, Knt_Kod varchar(50) NOT NULL UNIQUE, Knt_Nip varchar(20), Knt_Nazwa1 varchar(255), Knt_Adres varchar(255));
INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nazwa1) VALUES ('!NIEOKREŚLONY!', 'Kontrahent nieokreślony');
CREATE TABLE CDN.VatNag (VaN_VaNID serial PRIMARY KEY, VaN_Dokument varchar(255) NOT NULL, VaN_DataWys date NOT NULL, VaN_Termin date,
  VaN_PodmiotID integer NOT NULL REFERENCES CDN.Kontrahenci, VaN_RazemNetto numeric(15,2) NOT NULL, VaN_RazemVAT numeric(15,2) NOT NULL, VaN_RazemBrutto numeric(15,2) NOT NULL);
\connect postgres
CREATE DATABASE "CDN_Druga_Firma" TEMPLATE "CDN_Firma_Demo";
