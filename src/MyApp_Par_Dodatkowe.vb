''' <summary>
''' Parametry programu (ustawienia kolumn arkusza i importu), w kolejności Odczytaj_Parametry_Kolumn.
''' Form2 zakłada z nich ustawienia bazy (Opis = nazwa parametru, wartość z konfiguracji).
''' </summary>
Module MyApp_Par_Dodatkowe

    ''' <summary>
    ''' Only the description is stored; each entry is identified by its position in Par_Dodatkowe,
    ''' not by any key.
    ''' </summary>
    Public Class Parametr
        Public Opis As String
    End Class

    ''' <summary>
    ''' ConvertAll makes one Parametr per string, keeping the order, so an entry's index is its
    ''' position in the list. Inserting or removing a string in the middle shifts the index of every
    ''' later entry, which changes what each position in Odczytaj_Parametry_Kolumn refers to. Hints
    ''' in angle brackets, such as "&lt;Tak/Nie&gt;", are part of the Opis text itself. ReadOnly
    ''' only stops the field from being reassigned; the array's elements and their Opis can still be
    ''' changed at run time.
    ''' </summary>
    Public ReadOnly Par_Dodatkowe() As Parametr = Array.ConvertAll(New String() { _
        "Arkusz przychodowy", "Arkusz kosztowy", _
        "Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK", "Podmiot", _
        "Podmiot_Nazwa", "Podmiot_Ulica", "Podmiot_Kod_Pocztowy", "Podmiot_Miasto", "Podmiot_Kraj", _
        "Atrybut_KNT", "Atrybut_KNT_ID", "Atrybut_VAT_KNT_ID", "Atrybut_DOK", "Atrybut_DOK_ID", _
        "PLATNOSC_VAT_W_PLN", "JPK_FA <Tak/Nie>", "Waluta", "Kategoria_P", "Kategoria_K", _
        "Kategoria_P_stala", "Kategoria_K_stala", "Opis", "Numer dok koszty", "Numer dok przychody", _
        "Rejestr", "Inny_kurs_do_księgowania", "Data_wystawienia", "Data_sprzedazy", "Data_wpływu", _
        "Data_zakupu", "Termin_Data", "Korekta", "Korekta_Numer", "STAWKA_VAT", "UWZ_W_PROPORCJI", _
        "ODLICZENIA_VAT", "Status_VAT", "Rodzaj_zakupu", "Rodzaj_zakupu_Mapowanie", _
        "Czy używać funkcji PrzeliczPoZmianieWaluty <Tak/Nie>", "Tylko_Kwota_Brutto", "BRUTTOWal", _
        "BRUTTOSys", "BRUTTOSysDoVAT", "Kategoria_Poz_Transport", "Kategoria_Poz_Opis_Transport", _
        "Kategoria_Poz2_Transport", "Kategoria_Poz2_Opis_Transport", "NETTOWal_Transport", _
        "VATWal_Transport", "STAWKA_VAT_Transport", "NETTOWal", "NettoSys", "NettoSysDoVAT", "VATWal", _
        "VATSys", "VATSysDoVAT", "NETTOWal_NP", "NettoSys_NP", "NettoSysDoVAT_NP", "VATWal_NP", "VATSys_NP", _
        "VATSysDoVAT_NP", "NETTOWal_ZW", "NettoSys_ZW", "NettoSysDoVAT_ZW", "VATWal_ZW", "VATSys_ZW", _
        "VATSysDoVAT_ZW", "NETTOWal_0", "NettoSys_0", "NettoSysDoVAT_0", "VATWal_0", "VATSys_0", _
        "VATSysDoVAT_0", "NETTOWal_5", "NettoSys_5", "NettoSysDoVAT_5", "VATWal_5", "VATSys_5", _
        "VATSysDoVAT_5", "NETTOWal_8", "NettoSys_8", "NettoSysDoVAT_8", "VATWal_8", "VATSys_8", _
        "VATSysDoVAT_8", "NETTOWal_23", "NettoSys_23", "NettoSysDoVAT_23", "VATWal_23", "VATSys_23", _
        "VATSysDoVAT_23", "Kategoria_Poz", "Kategoria_Poz_Opis", "Kategoria_Poz2", "Kategoria_Poz2_Opis", _
        "NIP", "NIP kraj ISO", "Forma_Platnosci", "Forma_Platnosci_Mapowanie", "Sposob_rozliczenia", _
        "Sposob_rozliczenia_Mapowanie", "Sprawdz_Duplikat_VAT", "KursL", "DataKur", "JPK_V7_GTU", _
        "JPK_V7_PROCEDURA", "JPK_V7_TYP_DOKUMENTU"}, Function(_Opis) New Parametr With {.Opis = _Opis})

End Module
