-- Tabela programu: ustawienia kolumn importu dla baz (Form2, Odczytaj_Parametry_Kolumn)
-- Jeden wiersz na parametr bazy: nazwa parametru (Opis), kolumna dla sprzedaży i dla zakupu.
CREATE TABLE IF NOT EXISTS JK_ImportVAT3_KNF (
    JK_ImportVAT3_KNF_KNT      text NOT NULL,
    JK_ImportVAT3_KNF_Opis     text NOT NULL,
    JK_ImportVAT3_KNF_Sprzedaz text NOT NULL DEFAULT '',
    JK_ImportVAT3_KNF_Zakup    text NOT NULL DEFAULT '',
    JK_ImportVAT3_KNF_String   smallint NOT NULL DEFAULT 0
);
