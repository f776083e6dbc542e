-- Stand-in for the ERP host's (Optima) tables: the part of schema cdn that the program and
-- the CDN* stand-ins use, with seed rows. Re-runnable: the schema cdn is dropped and created anew.
-- Names are unquoted, so PostgreSQL folds them to lower case.

-----------------------------------------------------------------------------------------------
-- text + text: the program's SQL joins text with "+", SQL Server's way
CREATE OR REPLACE FUNCTION public.jk_tekst_plus(text, text) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
DROP OPERATOR IF EXISTS public.+ (text, text);
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = public.jk_tekst_plus);

-----------------------------------------------------------------------------------------------
DROP SCHEMA IF EXISTS cdn CASCADE;
CREATE SCHEMA cdn;

-- Firmy (bazy)
CREATE TABLE cdn.Bazy (
    Baz_BazID serial PRIMARY KEY,
    Baz_Nazwa text,
    Baz_NazwaBazy text,
    Baz_Nieaktywna smallint NOT NULL DEFAULT 0
);

-- Typy kursów walut (CDN.TypyKursowWalut)
CREATE TABLE cdn.WalKursy (
    WKu_WKuID serial PRIMARY KEY,
    WKu_Symbol text,
    WKu_Nazwa text,
    WKu_NieAktywny smallint NOT NULL DEFAULT 0
);

-- Waluty (CDN.Waluty)
CREATE TABLE cdn.WalNazwy (
    WNa_WNaID serial PRIMARY KEY,
    WNa_Symbol text,
    WNa_Nazwa text
);

-- Formy płatności (CDN.FormyPlatnosci)
CREATE TABLE cdn.FormyPlatnosci (
    FPl_FPlId serial PRIMARY KEY,
    FPl_Nazwa text
);

-- Kategorie (CDN.Kategorie)
CREATE TABLE cdn.Kategorie (
    Kat_KatID serial PRIMARY KEY,
    Kat_KodSzczegol text,
    Kat_Opis text
);

-- Kontrahenci (CDN.Kontrahenci)
CREATE TABLE cdn.Kontrahenci (
    Knt_KntId serial PRIMARY KEY,
    Knt_Kod text,
    Knt_NipE text,
    Knt_Nazwa1 text,
    Knt_Nazwa2 text,
    Knt_Nazwa3 text,
    Knt_Ulica text,
    Knt_KodPocztowy text,
    Knt_Miasto text,
    Knt_Kraj text,
    Knt_Dodatkowe text,
    Knt_Finalny smallint NOT NULL DEFAULT 0
);

-- Atrybuty kontrahentów
CREATE TABLE cdn.KntAtrybuty (
    KnA_KnAId serial PRIMARY KEY,
    KnA_PodmiotId int NOT NULL,
    KnA_DeAId int NOT NULL,
    KnA_WartoscTxt text
);

-- Rejestry VAT: nagłówki (CDN.RejestryVat)
CREATE TABLE cdn.VatNag (
    VaN_VaNID serial PRIMARY KEY,
    VaN_Lp int,
    VaN_Typ smallint NOT NULL DEFAULT 0,
    VaN_Rejestr text,
    VaN_Dokument text,
    VaN_PodID int,
    VaN_PodNazwa1 text,
    VaN_PodNazwa2 text,
    VaN_PodNazwa3 text,
    VaN_PodNipE text,
    VaN_PodNipKraj text,
    VaN_PodUlica text,
    VaN_PodKodPocztowy text,
    VaN_PodMiasto text,
    VaN_PodKraj text,
    VaN_DataZap date,
    VaN_DataOpe date,
    VaN_DataWys date,
    VaN_Termin date,
    VaN_DataKur date,
    VaN_FPlId int,
    VaN_Export smallint NOT NULL DEFAULT 0,
    VaN_Waluta text,
    VaN_WalutaDoVAT text,
    VaN_WKuID int,
    VaN_WKuIDDoVAT int,
    VaN_KursL numeric(10,4),
    VaN_KursLDoVAT numeric(10,4),
    VaN_KursDoKsiegowania smallint NOT NULL DEFAULT 0,
    VaN_KatID int,
    VaN_KategoriaOpis text,
    VaN_Korekta smallint NOT NULL DEFAULT 0,
    VaN_KorektaDo text,
    VaN_JPK_FA smallint NOT NULL DEFAULT 0
);

-- Rejestry VAT: elementy (kwoty wg stawek)
CREATE TABLE cdn.VatTab (
    VaT_VaTID serial PRIMARY KEY,
    VaT_VaNID int NOT NULL,
    VaT_Stawka numeric(10,4),
    VaT_Flaga smallint NOT NULL DEFAULT 0,
    VaT_Netto numeric(15,2),
    VaT_VAT numeric(15,2),
    VaT_NettoSys numeric(15,2),
    VaT_NettoSysDoVAT numeric(15,2),
    VaT_VATSys numeric(15,2),
    VaT_VATSysDoVAT numeric(15,2),
    VaT_Brutto numeric(15,2),
    VaT_BruttoSys numeric(15,2),
    VaT_BruttoSysDoVAT numeric(15,2),
    VaT_KatID int,
    VaT_KatOpis text,
    VaT_Kat2ID int,
    VaT_Kat2Opis text,
    VaT_RodzajZakupu smallint NOT NULL DEFAULT 0,
    VaT_Odliczenia smallint NOT NULL DEFAULT 0
);

-- Kody JPK_V7 zapisów VAT
CREATE TABLE cdn.VatKodyJPK (
    VKJ_VaNID int NOT NULL,
    VKJ_Kod text
);

-- Atrybuty zapisów VAT
CREATE TABLE cdn.DokAtrybuty (
    DAt_VaNID int NOT NULL,
    DAt_DeAId int NOT NULL,
    DAt_WartoscTxt text
);

-----------------------------------------------------------------------------------------------
-- Dane startowe
INSERT INTO cdn.Bazy (Baz_Nazwa, Baz_NazwaBazy, Baz_Nieaktywna) VALUES
    ('DEMO', 'CDN_DEMO', 0),
    ('FIRMA', 'CDN_FIRMA', 0),
    ('ARCHIWUM', 'CDN_ARCHIWUM', 1);

INSERT INTO cdn.WalKursy (WKu_Symbol, WKu_Nazwa, WKu_NieAktywny) VALUES
    ('NBP', 'Średni kurs NBP', 0),
    ('SPRZ', 'Kurs sprzedaży', 0),
    ('<-->', 'Kurs ręczny', 0),
    ('<NIE>', 'Nie przeliczaj', 0),
    ('KUPNO', 'Kurs kupna', 1);

INSERT INTO cdn.WalNazwy (WNa_Symbol, WNa_Nazwa) VALUES
    ('PLN', 'złoty polski'),
    ('EUR', 'euro');

INSERT INTO cdn.FormyPlatnosci (FPl_Nazwa) VALUES ('gotówka'), ('przelew'), ('karta');

INSERT INTO cdn.Kategorie (Kat_KodSzczegol, Kat_Opis) VALUES
    ('SPRZEDAŻ', 'Sprzedaż towarów'),
    ('USŁUGI', 'Usługi'),
    ('TRANSPORT', 'Usługi transportowe'),
    ('MATERIAŁY', 'Materiały');

-- ID 1 is the generic contractor
INSERT INTO cdn.Kontrahenci (Knt_KntId, Knt_Kod, Knt_NipE, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3,
        Knt_Ulica, Knt_KodPocztowy, Knt_Miasto, Knt_Kraj, Knt_Dodatkowe, Knt_Finalny) VALUES
    (1, '!NIEOKREŚLONY!', '', '!NIEOKREŚLONY!', '', '', '', '', '', 'Polska', '', 0),
    (2, 'ALFA', '5260250274', 'ALFA Sp. z o.o.', '', '', 'ul. Prosta 1', '00-001', 'Warszawa', 'Polska', '', 0);
ALTER SEQUENCE cdn.kontrahenci_knt_kntid_seq RESTART WITH 3;
