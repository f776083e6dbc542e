' Loads the VAT import's column and mapping settings into module-wide public fields that the rest
' of the import reads. Odczytaj_Parametry_Kolumn is the entry point. When the licence version
' number is above 1, it reads one row per setting from the JK_ImportVAT3_KNF table for the company
' chosen in the form's combo box, taking either the sales or the purchase column; otherwise it
' delegates to Wczytaj_Zmienne_Publiczne, which reads the same settings by key text through
' JK_Rejestry. Both paths split the Podmiot lists on ";" and turn each mapping setting into an
' ArrayList of "#"-separated string arrays. In the table path, values holding a ";" are swapped by
' KolumnaSrednik for numbered aliases kept in ___tablica_kolumn_ze_srednikami.
Imports JK_Bibliotekax_4
Imports System.Xml.Serialization
Imports ICDNRVAT

''' <summary>
''' Shared state lives only in public fields. A failed load returns False after some fields are
''' already overwritten, and in the table path a setting with no row keeps whatever value an earlier
''' load left in its field.
''' </summary>
Module JK_ImportVAT3_Module

    ''' <summary>
    ''' Sort-order setting kept as text. Its key in the registry and its row name in the table are
    ''' the whole prompt string listing options 1 to 4, so the Rejestr_Odczytaj key and the Select
    ''' Case label must match that string character for character. Only the registry path trims it.
    ''' </summary>
    Public __Sortowanie As String
    ''' <summary>
    ''' Cleared whenever the Podmiot lists are reloaded: in the registry path after both lists are
    ''' read, and in the table path on the Podmiot_Nazwa row. Values tied to an earlier Podmiot
    ''' setup therefore do not carry over.
    ''' </summary>
    Public __Podmiot_Kod_Wartosc As String = ""
    Public __Podmiot_Nazwa_Wartosc As String = ""

    '-------------------------------------------------------------------------------------------------
    Function Wczytaj_Zmienne_Publiczne() As Boolean

        ' Reads each setting by its key text into the module fields and returns True only when the
        ' last read is reached. Several groups get their own Try so that the message names the
        ' field that failed. Most values have every "." replaced by "#" and are not trimmed; the
        ' exceptions are noted below.
        Try

            ' The sort setting is trimmed here, and its dots are left as read.
            __Sortowanie = JK_Rejestry.Rejestr_Odczytaj("Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK", False).ToString.Trim

            ' Separate Try so that a failure here reports "Podmiot" by name instead of the generic
            ' function-level message, and stops before any later setting is read.
            Try
                ' Trims the whole string but not the parts. For example, " A.B; C " becomes "A#B;
                ' C" and then the array {"A#B", " C"}, where the second element keeps its leading
                ' space. An empty setting gives a one-element array {""}.
                __Podmiot_pom = JK_Rejestry.Rejestr_Odczytaj("Podmiot", False).ToString.Replace(".", "#").Trim.Split(CChar(";"))
            Catch ex As Exception
                ' Each failure is written both to the status text and as a warning node in the
                ' status tree, and the same pair of calls repeats for every field-specific error
                ' below.
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                Return False
            End Try

            Try
                __Podmiot_Nazwa_pom = JK_Rejestry.Rejestr_Odczytaj("Podmiot_Nazwa", False).ToString.Replace(".", "#").Trim.Split(CChar(";"))
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                Return False
            End Try

            ' Reset only after both Podmiot lists have been read successfully; an earlier return
            ' leaves the old values in place.
            __Podmiot_Kod_Wartosc = ""
            __Podmiot_Nazwa_Wartosc = ""


            ' Address columns keep surrounding spaces, because unlike the Podmiot lists they are
            ' not trimmed.
            __Podmiot_Ulica = JK_Rejestry.Rejestr_Odczytaj("Podmiot_Ulica", False).ToString.Replace(".", "#")
            __Podmiot_Kod_Pocztowy = JK_Rejestry.Rejestr_Odczytaj("Podmiot_Kod_Pocztowy", False).ToString.Replace(".", "#")
            __Podmiot_Miasto = JK_Rejestry.Rejestr_Odczytaj("Podmiot_Miasto", False).ToString.Replace(".", "#")
            __Podmiot_Kraj = JK_Rejestry.Rejestr_Odczytaj("Podmiot_Kraj", False).ToString.Replace(".", "#")

            ' Attribute settings for the contractor and the document are stored as single strings.
            ' A ";" in them is kept as is, because only the table path routes some fields through
            ' KolumnaSrednik.
            __Atrybut_KNT = JK_Rejestry.Rejestr_Odczytaj("Atrybut_KNT", False).ToString.Replace(".", "#")
            __Atrybut_KNT_ID = JK_Rejestry.Rejestr_Odczytaj("Atrybut_KNT_ID", False).ToString.Replace(".", "#")
            __Atrybut_VAT_KNT_ID = JK_Rejestry.Rejestr_Odczytaj("Atrybut_VAT_KNT_ID", False).ToString.Replace(".", "#")
            __Atrybut_DOK = JK_Rejestry.Rejestr_Odczytaj("Atrybut_DOK", False).ToString.Replace(".", "#")
            __Atrybut_DOK_ID = JK_Rejestry.Rejestr_Odczytaj("Atrybut_DOK_ID", False).ToString.Replace(".", "#")

            ' Every remaining scalar read below follows the same pattern: ToString, then "." to
            ' "#", with no trimming.
            __PLATNOSC_VAT_W_PLN = JK_Rejestry.Rejestr_Odczytaj("PLATNOSC_VAT_W_PLN", False).ToString.Replace(".", "#")

            __JPK_FA = JK_Rejestry.Rejestr_Odczytaj("JPK_FA <Tak/Nie>", False).ToString.Replace(".", "#")
            __Waluta = JK_Rejestry.Rejestr_Odczytaj("Waluta", False).ToString.Replace(".", "#")
            __Kategoria_P = JK_Rejestry.Rejestr_Odczytaj("Kategoria_P", False).ToString.Replace(".", "#")
            __Kategoria_K = JK_Rejestry.Rejestr_Odczytaj("Kategoria_K", False).ToString.Replace(".", "#")
            ' These two are taken exactly as Rejestr_Odczytaj returns them, with no ToString and
            ' no dot replacement, so a "." in them stays a ".".
            __Kategoria_P_stala = JK_Rejestry.Rejestr_Odczytaj("Kategoria_P_stala", False)
            __Kategoria_K_stala = JK_Rejestry.Rejestr_Odczytaj("Kategoria_K_stala", False)
            __Opis = JK_Rejestry.Rejestr_Odczytaj("Opis", False).ToString.Replace(".", "#")
            __Numer_Kosz = JK_Rejestry.Rejestr_Odczytaj("Numer dok koszty", False).ToString.Replace(".", "#")
            __Numer_Przy = JK_Rejestry.Rejestr_Odczytaj("Numer dok przychody", False).ToString.Replace(".", "#")
            __Rejestr = JK_Rejestry.Rejestr_Odczytaj("Rejestr", False).ToString.Replace(".", "#")
            __Inny_kurs_do_księgowania = JK_Rejestry.Rejestr_Odczytaj("Inny_kurs_do_księgowania", False).ToString.Replace(".", "#")
            __Data_wystawienia = JK_Rejestry.Rejestr_Odczytaj("Data_wystawienia", False).ToString.Replace(".", "#")
            __Data_sprzedazy = JK_Rejestry.Rejestr_Odczytaj("Data_sprzedazy", False).ToString.Replace(".", "#")
            __Data_wplywu = JK_Rejestry.Rejestr_Odczytaj("Data_wpływu", False).ToString.Replace(".", "#")
            __Data_zakupu = JK_Rejestry.Rejestr_Odczytaj("Data_zakupu", False).ToString.Replace(".", "#")
            __Termin_Data = JK_Rejestry.Rejestr_Odczytaj("Termin_Data", False).ToString.Replace(".", "#")
            __Korekta = JK_Rejestry.Rejestr_Odczytaj("Korekta", False).ToString.Replace(".", "#")
            __Korekta_Numer = JK_Rejestry.Rejestr_Odczytaj("Korekta_Numer", False).ToString.Replace(".", "#")
            __STAWKA_VAT = JK_Rejestry.Rejestr_Odczytaj("STAWKA_VAT", False).ToString.Replace(".", "#")
            __UWZ_W_PROPORCJI = JK_Rejestry.Rejestr_Odczytaj("UWZ_W_PROPORCJI", False).ToString.Replace(".", "#")
            __ODLICZENIA_VAT = JK_Rejestry.Rejestr_Odczytaj("ODLICZENIA_VAT", False).ToString.Replace(".", "#")
            __Status_VAT = JK_Rejestry.Rejestr_Odczytaj("Status_VAT", False).ToString.Replace(".", "#")
            __Rodzaj_zakupu = JK_Rejestry.Rejestr_Odczytaj("Rodzaj_zakupu", False).ToString.Replace(".", "#")

            ' Read raw, without the dot replacement, so only an actual "#" separates the parts of
            ' each entry.
            __Rodzaj_zakupu_Mapowanie0 = JK_Rejestry.Rejestr_Odczytaj("Rodzaj_zakupu_Mapowanie", False).ToString
            ' A new list on every load keeps entries from an earlier load from piling up.
            __Rodzaj_zakupu_Mapowanie = New ArrayList
            Try
                ' For example, "FV#1;PAR#2" gives {{"FV","1"}, {"PAR","2"}}. An entry without "#"
                ' becomes a one-element array, and an empty setting adds the single array {""}.
                __Rodzaj_zakupu_Mapowanie1 = __Rodzaj_zakupu_Mapowanie0.Split(CChar(";"))
                For Each wartosc In __Rodzaj_zakupu_Mapowanie1

                    __Rodzaj_zakupu_Mapowanie.Add(wartosc.Split(CChar("#")))

                Next
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message, False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                Return False
            End Try

            ' Becomes True only for "TAK" after trimming and uppercasing. For example, " tak "
            ' gives True, while "Nie", "1" or an empty value give False.
            __Czy_Uzywac_PrzeliczPoZmianieWaluty = (JK_Rejestry.Rejestr_Odczytaj("Czy używać funkcji PrzeliczPoZmianieWaluty <Tak/Nie>", False).ToString.Replace(".", "#").Trim.ToUpper = "TAK")

            ' Same Tak/Nie rule as above.
            __Tylko_Kwota_Brutto = (JK_Rejestry.Rejestr_Odczytaj("Tylko_Kwota_Brutto", False).ToString.Replace(".", "#").Trim.ToUpper = "TAK")

            ' Gross-amount column settings, in the Wal, Sys and SysDoVAT variants.
            __BRUTTOWal = JK_Rejestry.Rejestr_Odczytaj("BRUTTOWal", False).ToString.Replace(".", "#")
            __BRUTTOSys = JK_Rejestry.Rejestr_Odczytaj("BRUTTOSys", False).ToString.Replace(".", "#")
            __BRUTTOSysDoVAT = JK_Rejestry.Rejestr_Odczytaj("BRUTTOSysDoVAT", False).ToString.Replace(".", "#")

            ' Transport position categories and descriptions, held apart from the ordinary
            ' Kategoria_Poz settings read later.
            __Kategoria_Poz_Transport = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz_Transport", False).ToString.Replace(".", "#")
            __Kategoria_Poz_Opis_Transport = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz_Opis_Transport", False).ToString.Replace(".", "#")

            __Kategoria_Poz2_Transport = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz2_Transport", False).ToString.Replace(".", "#")
            __Kategoria_Poz2_Opis_Transport = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz2_Opis_Transport", False).ToString.Replace(".", "#")


            __NETTOWal_Transport = JK_Rejestry.Rejestr_Odczytaj("NETTOWal_Transport", False).ToString.Replace(".", "#")
            __VATWal_Transport = JK_Rejestry.Rejestr_Odczytaj("VATWal_Transport", False).ToString.Replace(".", "#")

            __STAWKA_VAT_Transport = JK_Rejestry.Rejestr_Odczytaj("STAWKA_VAT_Transport", False).ToString.Replace(".", "#")

            ' Net and VAT column settings come in groups of six: Wal, Sys and SysDoVAT for both
            ' net and VAT. The groups below repeat the same six names with the suffixes NP, ZW, 0,
            ' 5, 8 and 23, and each must be read under its exact key.
            __NETTOWal = JK_Rejestry.Rejestr_Odczytaj("NETTOWal", False).ToString.Replace(".", "#")
            __NettoSys = JK_Rejestry.Rejestr_Odczytaj("NettoSys", False).ToString.Replace(".", "#")
            __NettoSysDoVAT = JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT", False).ToString.Replace(".", "#")
            __VATWal = JK_Rejestry.Rejestr_Odczytaj("VATWal", False).ToString.Replace(".", "#")
            __VATSys = JK_Rejestry.Rejestr_Odczytaj("VATSys", False).ToString.Replace(".", "#")
            __VATSysDoVAT = JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT", False).ToString.Replace(".", "#")

            __NETTOWal_NP = JK_Rejestry.Rejestr_Odczytaj("NETTOWal_NP", False).ToString.Replace(".", "#")
            __NettoSys_NP = JK_Rejestry.Rejestr_Odczytaj("NettoSys_NP", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_NP = JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_NP", False).ToString.Replace(".", "#")
            __VATWal_NP = JK_Rejestry.Rejestr_Odczytaj("VATWal_NP", False).ToString.Replace(".", "#")
            __VATSys_NP = JK_Rejestry.Rejestr_Odczytaj("VATSys_NP", False).ToString.Replace(".", "#")
            __VATSysDoVAT_NP = JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_NP", False).ToString.Replace(".", "#")

            __NETTOWal_ZW = JK_Rejestry.Rejestr_Odczytaj("NETTOWal_ZW", False).ToString.Replace(".", "#")
            __NettoSys_ZW = JK_Rejestry.Rejestr_Odczytaj("NettoSys_ZW", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_ZW = JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_ZW", False).ToString.Replace(".", "#")
            __VATWal_ZW = JK_Rejestry.Rejestr_Odczytaj("VATWal_ZW", False).ToString.Replace(".", "#")
            __VATSys_ZW = JK_Rejestry.Rejestr_Odczytaj("VATSys_ZW", False).ToString.Replace(".", "#")
            __VATSysDoVAT_ZW = JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_ZW", False).ToString.Replace(".", "#")

            __NETTOWal_0 = JK_Rejestry.Rejestr_Odczytaj("NETTOWal_0", False).ToString.Replace(".", "#")
            __NettoSys_0 = JK_Rejestry.Rejestr_Odczytaj("NettoSys_0", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_0 = JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_0", False).ToString.Replace(".", "#")
            __VATWal_0 = JK_Rejestry.Rejestr_Odczytaj("VATWal_0", False).ToString.Replace(".", "#")
            __VATSys_0 = JK_Rejestry.Rejestr_Odczytaj("VATSys_0", False).ToString.Replace(".", "#")
            __VATSysDoVAT_0 = JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_0", False).ToString.Replace(".", "#")

            __NETTOWal_5 = JK_Rejestry.Rejestr_Odczytaj("NETTOWal_5", False).ToString.Replace(".", "#")
            __NettoSys_5 = JK_Rejestry.Rejestr_Odczytaj("NettoSys_5", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_5 = JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_5", False).ToString.Replace(".", "#")
            __VATWal_5 = JK_Rejestry.Rejestr_Odczytaj("VATWal_5", False).ToString.Replace(".", "#")
            __VATSys_5 = JK_Rejestry.Rejestr_Odczytaj("VATSys_5", False).ToString.Replace(".", "#")
            __VATSysDoVAT_5 = JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_5", False).ToString.Replace(".", "#")

            __NETTOWal_8 = JK_Rejestry.Rejestr_Odczytaj("NETTOWal_8", False).ToString.Replace(".", "#")
            __NettoSys_8 = JK_Rejestry.Rejestr_Odczytaj("NettoSys_8", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_8 = JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_8", False).ToString.Replace(".", "#")
            __VATWal_8 = JK_Rejestry.Rejestr_Odczytaj("VATWal_8", False).ToString.Replace(".", "#")
            __VATSys_8 = JK_Rejestry.Rejestr_Odczytaj("VATSys_8", False).ToString.Replace(".", "#")
            __VATSysDoVAT_8 = JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_8", False).ToString.Replace(".", "#")

            __NETTOWal_23 = JK_Rejestry.Rejestr_Odczytaj("NETTOWal_23", False).ToString.Replace(".", "#")
            __NettoSys_23 = JK_Rejestry.Rejestr_Odczytaj("NettoSys_23", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_23 = JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_23", False).ToString.Replace(".", "#")
            __VATWal_23 = JK_Rejestry.Rejestr_Odczytaj("VATWal_23", False).ToString.Replace(".", "#")
            __VATSys_23 = JK_Rejestry.Rejestr_Odczytaj("VATSys_23", False).ToString.Replace(".", "#")
            __VATSysDoVAT_23 = JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_23", False).ToString.Replace(".", "#")

            __Kategoria_Poz = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz", False).ToString.Replace(".", "#")
            __Kategoria_Poz_Opis = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz_Opis", False).ToString.Replace(".", "#")
            __Kategoria_Poz2 = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz2", False).ToString.Replace(".", "#")
            __Kategoria_Poz2_Opis = JK_Rejestry.Rejestr_Odczytaj("Kategoria_Poz2_Opis", False).ToString.Replace(".", "#")
            ' The NIP column and its ISO country setting are read separately.
            __Nip = JK_Rejestry.Rejestr_Odczytaj("NIP", False).ToString.Replace(".", "#")
            __Nip_ISO = JK_Rejestry.Rejestr_Odczytaj("NIP kraj ISO", False).ToString.Replace(".", "#")
            __Forma_Platnosci = JK_Rejestry.Rejestr_Odczytaj("Forma_Platnosci", False).ToString.Replace(".", "#")

            ' Same raw split into "#"-separated arrays as Rodzaj_zakupu_Mapowanie, stored in its
            ' own three fields.
            __Forma_Platnosci_Mapowanie0 = JK_Rejestry.Rejestr_Odczytaj("Forma_Platnosci_Mapowanie", False).ToString
            __Forma_Platnosci_Mapowanie = New ArrayList
            Try
                __Forma_Platnosci_Mapowanie1 = __Forma_Platnosci_Mapowanie0.Split(CChar(";"))
                For Each wartosc In __Forma_Platnosci_Mapowanie1

                    __Forma_Platnosci_Mapowanie.Add(wartosc.Split(CChar("#")))

                Next
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message, False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                Return False
            End Try

            __Sposob_rozliczenia = JK_Rejestry.Rejestr_Odczytaj("Sposob_rozliczenia", False).ToString.Replace(".", "#")

            ' Third mapping, built the same way: the raw string, the ";"-split array and the
            ' ArrayList of arrays.
            __Sposob_rozliczenia_Mapowanie0 = JK_Rejestry.Rejestr_Odczytaj("Sposob_rozliczenia_Mapowanie", False).ToString
            __Sposob_rozliczenia_Mapowanie = New ArrayList
            Try
                __Sposob_rozliczenia_Mapowanie1 = __Sposob_rozliczenia_Mapowanie0.Split(CChar(";"))
                For Each wartosc In __Sposob_rozliczenia_Mapowanie1

                    __Sposob_rozliczenia_Mapowanie.Add(wartosc.Split(CChar("#")))

                Next
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message, False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                Return False
            End Try

            ' The key text differs from the field name (Sprawdz_Duplikat_VAT is stored in
            ' __SprawdzDuplikatVATEx). The table path uses the same key text.
            __SprawdzDuplikatVATEx = JK_Rejestry.Rejestr_Odczytaj("Sprawdz_Duplikat_VAT", False).ToString.Replace(".", "#")

            ' Exchange-rate settings.
            __KursL = JK_Rejestry.Rejestr_Odczytaj("KursL", False).ToString.Replace(".", "#")
            __DataKur = JK_Rejestry.Rejestr_Odczytaj("DataKur", False).ToString.Replace(".", "#")

            ' JPK_V7 settings for GTU, procedure and document type.
            __JPK_V7_GTU = JK_Rejestry.Rejestr_Odczytaj("JPK_V7_GTU", False).ToString.Replace(".", "#")
            __JPK_V7_PROCEDURA = JK_Rejestry.Rejestr_Odczytaj("JPK_V7_PROCEDURA", False).ToString.Replace(".", "#")
            __JPK_V7_TYP_DOKUMENTU = JK_Rejestry.Rejestr_Odczytaj("JPK_V7_TYP_DOKUMENTU", False).ToString.Replace(".", "#")

            ' Reached only when no read threw, so True means every field above was refreshed by
            ' this call.
            Return True

        Catch ex As Exception

            ' Catches errors from the reads outside the inner Try blocks. For example, a read that
            ' comes back as Nothing makes ToString throw and ends up here. The message names the
            ' function, not the field.
            Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Wczytaj_Zmienne_Publiczne; " & ex.Message, False, "", False, False)
            Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Wczytaj_Zmienne_Publiczne; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Holds {alias, original text} pairs produced by KolumnaSrednik. Its Count is the number used
    ''' for the next alias. It is replaced with an empty list at the start of each table-based load,
    ''' and the registry path neither clears nor fills it.
    ''' </summary>
    Public ___tablica_kolumn_ze_srednikami As New ArrayList

    ''' <summary>
    ''' Stores a column setting in the given field. A value containing ";" is stored as a numbered
    ''' alias, and the alias and the original are recorded together, so the original text can be
    ''' found again from the alias. The argument is a String field passed to a ByRef Object
    ''' parameter, and the value assigned here is copied back into that field when the call returns.
    ''' </summary>
    Private Sub KolumnaSrednik(ByRef zmienna As Object, wartosc As String)
        ' InStr returns a 1-based position, or 0 when the ";" is absent, so "> 0" means
        ' "contains".
        If InStr(wartosc, ";") > 0 Then
            Dim ___numer As Integer = ___tablica_kolumn_ze_srednikami.Count
            ' The number comes from the list size before the Add. For example, the first value
            ' "A;B" after a reset becomes "col_0_A;B", and the next such value gets "col_1_". The
            ' alias still contains the original text, ";" included.
            zmienna = "col_" & ___numer & "_" & wartosc

            ' Each entry is a two-element Object array: the alias at index 0 and the original
            ' value at index 1.
            ___tablica_kolumn_ze_srednikami.Add(New Object() {zmienna, wartosc})

        Else
            ' Values without ";" are stored unchanged and leave the list untouched.
            zmienna = wartosc
        End If
    End Sub

    ''' <summary>
    ''' Loads the settings for either sales (Czy_Sprzedaz True) or purchases, from the per-company
    ''' table or from the registry, depending on the licence. It returns False after informing the
    ''' user when the company has no rows or when any row fails.
    ''' </summary>
    Public Function Odczytaj_Parametry_Kolumn(Czy_Sprzedaz As Boolean) As Boolean


        ' A licence version number above 1 uses the per-company table; any other value falls
        ' through to the registry settings at the end.
        If _Licencja_WersjaNr > 1 Then


            ' The company code is the text before the first ";" in the combo box, with each "'"
            ' doubled so that it fits inside the N'...' literal. For example, "FIRMA1;Opis"
            ' selects rows with JK_ImportVAT3_KNF_KNT = N'FIRMA1', and "O'Brien" is sent as
            ' N'O''Brien'.
            Dim DatatableImportVAT3 As DataTable = JK_Bibliotekax_4.Tabela_Select("*", "JK_ImportVAT3_KNF", "JK_ImportVAT3_KNF_KNT = N'" & Form1.ComboBox_Bazy_Wielofirmowosc.Text.Split(CChar(";"))(0).Replace("'", "''") & "'", "", True, 0)


            ' No rows means this company has no table configuration. The user is shown a dialog
            ' and nothing is changed.
            If DatatableImportVAT3.Rows.Count = 0 Then
                JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_Funkcje_Graficzne._Ikona.Warning_Big, "Błąd", "|||Prawdopodobnie błędnie określono parametry w konfiguracji bazy klienta!", "", JK_Funkcje_Graficzne._Button_Ikona.Ok, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
                Return False
            End If

            ' A fresh list so that the aliases for this load start again at col_0. Because the
            ' reset happens before the rows are read, the old pairs are dropped even if the load
            ' then fails.
            ___tablica_kolumn_ze_srednikami = New ArrayList

            Dim wartosc As String = ""
            Dim name As String = ""

            Try


                ' Each row carries one setting: its name in JK_ImportVAT3_KNF_Opis and a value for
                ' sales and for purchases. If two rows share a name, the later one wins, because
                ' it is assigned last.
                For Each row As DataRow In DatatableImportVAT3.Rows


                    ' Only one of the two value columns is used per call. Its dots become "#"
                    ' before any handling, so every case below sees the replaced text.
                    If Czy_Sprzedaz = True Then
                        wartosc = row("JK_ImportVAT3_KNF_Sprzedaz").ToString.Replace(".", "#")
                    Else
                        wartosc = row("JK_ImportVAT3_KNF_Zakup").ToString.Replace(".", "#")
                    End If
                    ' The names must equal the registry key texts used in
                    ' Wczytaj_Zmienne_Publiczne, prompt strings included. A row whose name matches
                    ' no Case is skipped without notice.
                    name = row("JK_ImportVAT3_KNF_Opis")
                    Select Case name

                        ' The income and cost sheet names are set only in this path; the registry
                        ' path never assigns them.
                        Case "Arkusz przychodowy" : __Arkusz_przychodowy = wartosc

                        Case "Arkusz kosztowy" : __Arkusz_kosztowy = wartosc

                        ' Unlike the registry path, this value is not trimmed.
                        Case "Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK" : __Sortowanie = wartosc

                        Case "Podmiot"

                            Try
                                ' The dots were already replaced above, so only the trim and split
                                ' happen here. For example, "K.1;K2" arrives as "K#1;K2" and
                                ' becomes {"K#1", "K2"}.
                                __Podmiot_pom = wartosc.Trim.Split(CChar(";"))
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, False, "", False, False)
                                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                                Return False
                            End Try

                        Case "Podmiot_Nazwa"

                            Try
                                ' Same trim and split as Podmiot, for the name list.
                                __Podmiot_Nazwa_pom = wartosc.Trim.Split(CChar(";"))
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, False, "", False, False)
                                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                                Return False
                            End Try

                            ' Both values are cleared only when the Podmiot_Nazwa row is
                            ' processed; a Podmiot row alone leaves them as they were.
                            __Podmiot_Kod_Wartosc = ""
                            __Podmiot_Nazwa_Wartosc = ""

                        ' Fields routed through KolumnaSrednik may come out as "col_N_..."
                        ' aliases, and code reading them has to look up the original text in
                        ' ___tablica_kolumn_ze_srednikami.
                        Case "Podmiot_Ulica" : KolumnaSrednik(__Podmiot_Ulica, wartosc)

                        Case "Podmiot_Kod_Pocztowy" : KolumnaSrednik(__Podmiot_Kod_Pocztowy, wartosc)

                        Case "Podmiot_Miasto" : KolumnaSrednik(__Podmiot_Miasto, wartosc)

                        Case "Podmiot_Kraj" : KolumnaSrednik(__Podmiot_Kraj, wartosc)

                        ' Fields assigned directly keep any ";" in their value, and no alias is
                        ' recorded for them.
                        Case "Atrybut_KNT" : __Atrybut_KNT = wartosc

                        Case "Atrybut_KNT_ID" : __Atrybut_KNT_ID = wartosc

                        Case "Atrybut_VAT_KNT_ID" : __Atrybut_VAT_KNT_ID = wartosc

                        Case "Atrybut_DOK" : KolumnaSrednik(__Atrybut_DOK, wartosc)

                        Case "Atrybut_DOK_ID" : __Atrybut_DOK_ID = wartosc

                        Case "PLATNOSC_VAT_W_PLN" : __PLATNOSC_VAT_W_PLN = wartosc

                        Case "JPK_FA <Tak/Nie>" : __JPK_FA = wartosc

                        Case "Waluta" : __Waluta = wartosc

                        Case "Kategoria_P" : KolumnaSrednik(__Kategoria_P, wartosc)

                        Case "Kategoria_K" : KolumnaSrednik(__Kategoria_K, wartosc)

                        ' Unlike the registry path, these two go through the dot replacement and
                        ' the alias step.
                        Case "Kategoria_P_stala" : KolumnaSrednik(__Kategoria_P_stala, wartosc)

                        Case "Kategoria_K_stala" : KolumnaSrednik(__Kategoria_K_stala, wartosc)

                        Case "Opis" : KolumnaSrednik(__Opis, wartosc)

                        Case "Numer dok koszty" : KolumnaSrednik(__Numer_Kosz, wartosc)

                        Case "Numer dok przychody" : KolumnaSrednik(__Numer_Przy, wartosc)

                        Case "Rejestr" : KolumnaSrednik(__Rejestr, wartosc)

                        Case "Inny_kurs_do_księgowania" : __Inny_kurs_do_księgowania = wartosc

                        Case "Data_wystawienia" : KolumnaSrednik(__Data_wystawienia, wartosc)

                        Case "Data_sprzedazy" : KolumnaSrednik(__Data_sprzedazy, wartosc)

                        Case "Data_wpływu" : KolumnaSrednik(__Data_wplywu, wartosc)

                        Case "Data_zakupu" : KolumnaSrednik(__Data_zakupu, wartosc)

                        Case "Termin_Data" : KolumnaSrednik(__Termin_Data, wartosc)

                        Case "Korekta" : __Korekta = wartosc

                        Case "Korekta_Numer" : KolumnaSrednik(__Korekta_Numer, wartosc)

                        ' The VAT rate and the settings that follow are stored as given, even when
                        ' they contain ";".
                        Case "STAWKA_VAT" : __STAWKA_VAT = wartosc

                        Case "UWZ_W_PROPORCJI" : __UWZ_W_PROPORCJI = wartosc

                        Case "ODLICZENIA_VAT" : __ODLICZENIA_VAT = wartosc

                        Case "Status_VAT" : __Status_VAT = wartosc

                        Case "Rodzaj_zakupu" : KolumnaSrednik(__Rodzaj_zakupu, wartosc)

                        Case "Rodzaj_zakupu_Mapowanie"

                            ' Here the dots were already turned into "#" before the split on "#".
                            ' So "FV.1;PAR.2" gives {{"FV","1"}, {"PAR","2"}}, whereas the
                            ' registry path would keep "FV.1" as a single element.
                            __Rodzaj_zakupu_Mapowanie0 = wartosc
                            ' A fresh ArrayList for each mapping row; a second row with the same
                            ' name replaces the first one's entries instead of adding to them.
                            __Rodzaj_zakupu_Mapowanie = New ArrayList
                            Try
                                __Rodzaj_zakupu_Mapowanie1 = __Rodzaj_zakupu_Mapowanie0.Split(CChar(";"))
                                For Each wart In __Rodzaj_zakupu_Mapowanie1

                                    __Rodzaj_zakupu_Mapowanie.Add(wart.Split(CChar("#")))

                                Next
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message, False, "", False, False)
                                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                                Return False
                            End Try

                        ' The same "TAK" test as in the registry path, applied to the value after
                        ' its dots were replaced.
                        Case "Czy używać funkcji PrzeliczPoZmianieWaluty <Tak/Nie>" : __Czy_Uzywac_PrzeliczPoZmianieWaluty = (wartosc.Trim.ToUpper = "TAK")

                        Case "Tylko_Kwota_Brutto" : __Tylko_Kwota_Brutto = (wartosc.Trim.ToUpper = "TAK")

                        Case "BRUTTOWal" : __BRUTTOWal = wartosc

                        Case "BRUTTOSys" : __BRUTTOSys = wartosc

                        Case "BRUTTOSysDoVAT" : __BRUTTOSysDoVAT = wartosc

                        Case "Kategoria_Poz_Transport" : KolumnaSrednik(__Kategoria_Poz_Transport, wartosc)

                        Case "Kategoria_Poz_Opis_Transport" : KolumnaSrednik(__Kategoria_Poz_Opis_Transport, wartosc)

                        Case "Kategoria_Poz2_Transport" : KolumnaSrednik(__Kategoria_Poz2_Transport, wartosc)

                        Case "Kategoria_Poz2_Opis_Transport" : KolumnaSrednik(__Kategoria_Poz2_Opis_Transport, wartosc)

                        Case "NETTOWal_Transport" : __NETTOWal_Transport = wartosc

                        Case "VATWal_Transport" : __VATWal_Transport = wartosc

                        Case "STAWKA_VAT_Transport" : __STAWKA_VAT_Transport = wartosc


                        ' The six-name net/VAT groups below map one row name to one field each,
                        ' with no alias step. They must stay in step with the keys read in
                        ' Wczytaj_Zmienne_Publiczne.
                        Case "NETTOWal" : __NETTOWal = wartosc

                        Case "NettoSys" : __NettoSys = wartosc

                        Case "NettoSysDoVAT" : __NettoSysDoVAT = wartosc

                        Case "VATWal" : __VATWal = wartosc

                        Case "VATSys" : __VATSys = wartosc

                        Case "VATSysDoVAT" : __VATSysDoVAT = wartosc


                        Case "NETTOWal_NP" : __NETTOWal_NP = wartosc

                        Case "NettoSys_NP" : __NettoSys_NP = wartosc

                        Case "NettoSysDoVAT_NP" : __NettoSysDoVAT_NP = wartosc

                        Case "VATWal_NP" : __VATWal_NP = wartosc

                        Case "VATSys_NP" : __VATSys_NP = wartosc

                        Case "VATSysDoVAT_NP" : __VATSysDoVAT_NP = wartosc


                        Case "NETTOWal_ZW" : __NETTOWal_ZW = wartosc

                        Case "NettoSys_ZW" : __NettoSys_ZW = wartosc

                        Case "NettoSysDoVAT_ZW" : __NettoSysDoVAT_ZW = wartosc

                        Case "VATWal_ZW" : __VATWal_ZW = wartosc

                        Case "VATSys_ZW" : __VATSys_ZW = wartosc

                        Case "VATSysDoVAT_ZW" : __VATSysDoVAT_ZW = wartosc


                        Case "NETTOWal_0" : __NETTOWal_0 = wartosc

                        Case "NettoSys_0" : __NettoSys_0 = wartosc

                        Case "NettoSysDoVAT_0" : __NettoSysDoVAT_0 = wartosc

                        Case "VATWal_0" : __VATWal_0 = wartosc

                        Case "VATSys_0" : __VATSys_0 = wartosc

                        Case "VATSysDoVAT_0" : __VATSysDoVAT_0 = wartosc


                        Case "NETTOWal_5" : __NETTOWal_5 = wartosc

                        Case "NettoSys_5" : __NettoSys_5 = wartosc

                        Case "NettoSysDoVAT_5" : __NettoSysDoVAT_5 = wartosc

                        Case "VATWal_5" : __VATWal_5 = wartosc

                        Case "VATSys_5" : __VATSys_5 = wartosc

                        Case "VATSysDoVAT_5" : __VATSysDoVAT_5 = wartosc


                        Case "NETTOWal_8" : __NETTOWal_8 = wartosc

                        Case "NettoSys_8" : __NettoSys_8 = wartosc

                        Case "NettoSysDoVAT_8" : __NettoSysDoVAT_8 = wartosc

                        Case "VATWal_8" : __VATWal_8 = wartosc

                        Case "VATSys_8" : __VATSys_8 = wartosc

                        Case "VATSysDoVAT_8" : __VATSysDoVAT_8 = wartosc


                        Case "NETTOWal_23" : __NETTOWal_23 = wartosc

                        Case "NettoSys_23" : __NettoSys_23 = wartosc

                        Case "NettoSysDoVAT_23" : __NettoSysDoVAT_23 = wartosc

                        Case "VATWal_23" : __VATWal_23 = wartosc

                        Case "VATSys_23" : __VATSys_23 = wartosc

                        Case "VATSysDoVAT_23" : __VATSysDoVAT_23 = wartosc

                        Case "Kategoria_Poz" : KolumnaSrednik(__Kategoria_Poz, wartosc)

                        Case "Kategoria_Poz_Opis" : KolumnaSrednik(__Kategoria_Poz_Opis, wartosc)

                        Case "Kategoria_Poz2" : KolumnaSrednik(__Kategoria_Poz2, wartosc)

                        Case "Kategoria_Poz2_Opis" : KolumnaSrednik(__Kategoria_Poz2_Opis, wartosc)

                        ' The NIP column goes through the alias step, while its ISO country
                        ' setting is assigned directly.
                        Case "NIP" : KolumnaSrednik(__Nip, wartosc)

                        Case "NIP kraj ISO" : __Nip_ISO = wartosc

                        Case "Forma_Platnosci" : KolumnaSrednik(__Forma_Platnosci, wartosc)

                        Case "Forma_Platnosci_Mapowanie"

                            ' Same construction as the Rodzaj_zakupu mapping above, including the
                            ' early dot replacement.
                            __Forma_Platnosci_Mapowanie0 = wartosc
                            __Forma_Platnosci_Mapowanie = New ArrayList
                            Try
                                __Forma_Platnosci_Mapowanie1 = __Forma_Platnosci_Mapowanie0.Split(CChar(";"))
                                For Each wart In __Forma_Platnosci_Mapowanie1

                                    __Forma_Platnosci_Mapowanie.Add(wart.Split(CChar("#")))

                                Next
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message, False, "", False, False)
                                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                                Return False
                            End Try

                        Case "Sposob_rozliczenia" : KolumnaSrednik(__Sposob_rozliczenia, wartosc)

                        Case "Sposob_rozliczenia_Mapowanie"

                            ' Same construction for the settlement-method mapping.
                            __Sposob_rozliczenia_Mapowanie0 = wartosc
                            __Sposob_rozliczenia_Mapowanie = New ArrayList
                            Try
                                __Sposob_rozliczenia_Mapowanie1 = __Sposob_rozliczenia_Mapowanie0.Split(CChar(";"))
                                For Each wart In __Sposob_rozliczenia_Mapowanie1

                                    __Sposob_rozliczenia_Mapowanie.Add(wart.Split(CChar("#")))

                                Next
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message, False, "", False, False)
                                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message, JK_TreeView._TN_Poziom.Dol, -1, JK_Funkcje_Graficzne._TN_Image.Warning_Small, False, JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_TreeView._TN_Poziom.Brak)
                                Return False
                            End Try

                        ' Stored under the same field as in the registry path, although the row
                        ' name differs from the field name.
                        Case "Sprawdz_Duplikat_VAT" : __SprawdzDuplikatVATEx = wartosc

                        Case "KursL" : __KursL = wartosc

                        ' Rate date and the JPK_V7 columns go through the alias step, while KursL
                        ' does not.
                        Case "DataKur" : KolumnaSrednik(__DataKur, wartosc)

                        Case "JPK_V7_GTU" : KolumnaSrednik(__JPK_V7_GTU, wartosc)

                        Case "JPK_V7_PROCEDURA" : KolumnaSrednik(__JPK_V7_PROCEDURA, wartosc)

                        Case "JPK_V7_TYP_DOKUMENTU" : KolumnaSrednik(__JPK_V7_TYP_DOKUMENTU, wartosc)

                    End Select

                Next

                ' Reached after every row is handled. Fields with no matching row keep their
                ' previous values.
                Return True

            Catch ex As Exception

                ' The dialog shows the name and value of the row being handled, or of the last row
                ' read successfully if reading the row itself failed, followed by the exception
                ' text.
                JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Blada_Seria_Szary, JK_Funkcje_Graficzne._Ikona.Warning_Big, "Błąd!", "funkcja => Odczytaj_Parametry_Kolumn|pole: " & name & "|wartość: " & wartosc & "||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona.Ok, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
                Return False
            End Try

        Else

            ' Older licences load every setting from the registry keys instead. In that case
            ' ___tablica_kolumn_ze_srednikami stays empty, and none of the values are aliased.
            Return Wczytaj_Zmienne_Publiczne()

        End If
    End Function


    Public Podmioty As Object

    Public excelConnection As OleDb.OleDbConnection
    Public connectionString As String

    ''' <summary>
    ''' Sheet names are filled only from the table path.
    ''' </summary>
    Public __Arkusz_przychodowy As String
    Public __Arkusz_kosztowy As String
    Public __JPK_FA As String

    ''' <summary>
    ''' Arrays produced by splitting the Podmiot settings on ";". Their elements are not trimmed
    ''' individually.
    ''' </summary>
    Public __Podmiot_pom() As String
    Public __Podmiot_Nazwa_pom() As String
    Public __Podmiot_Ulica As String
    Public __Podmiot_Kod_Pocztowy As String
    Public __Podmiot_Miasto As String
    Public __Podmiot_Kraj As String

    Public __Atrybut_KNT_ID As String
    Public __Atrybut_VAT_KNT_ID As String
    Public __Atrybut_KNT As String

    Public __Atrybut_DOK_ID As String
    Public __Atrybut_DOK As String


    Public __PLATNOSC_VAT_W_PLN As String

    Public __Waluta As String

    Public __Kategoria_P As String
    Public __Kategoria_K As String
    Public __Kategoria_P_stala As String
    Public __Kategoria_K_stala As String

    Public __Opis As String
    Public __Numer_Kosz As String
    Public __Numer_Przy As String
    Public __Rejestr As String
    Public __Inny_kurs_do_księgowania As String

    Public __Data_wystawienia As String
    Public __Data_sprzedazy As String
    Public __Data_wplywu As String
    Public __Data_zakupu As String
    Public __Termin_Data As String
    Public __Korekta As String
    Public __Korekta_Numer As String
    Public __STAWKA_VAT As String
    Public __UWZ_W_PROPORCJI As String
    Public __ODLICZENIA_VAT As String
    Public __Status_VAT As String

    Public __Rodzaj_zakupu As String
    ''' <summary>
    ''' The raw mapping string, its ";"-split parts, and the ArrayList of "#"-split arrays built
    ''' from those parts. All three are replaced together on each load.
    ''' </summary>
    Public __Rodzaj_zakupu_Mapowanie0 As String
    Public __Rodzaj_zakupu_Mapowanie1() As String
    Public __Rodzaj_zakupu_Mapowanie As New ArrayList

    ''' <summary>
    ''' Flags derived from Tak/Nie text; any value other than "TAK", after trimming and ignoring
    ''' case, leaves them False.
    ''' </summary>
    Public __Czy_Uzywac_PrzeliczPoZmianieWaluty As Boolean
    Public __Tylko_Kwota_Brutto As Boolean

    Public __BRUTTOWal As String
    Public __BRUTTOSys As String
    Public __BRUTTOSysDoVAT As String

    Public __Kategoria_Poz_Transport As String
    Public __Kategoria_Poz_Opis_Transport As String

    Public __Kategoria_Poz2_Transport As String
    Public __Kategoria_Poz2_Opis_Transport As String

    Public __NETTOWal_Transport As String
    Public __VATWal_Transport As String

    Public __STAWKA_VAT_Transport As String

    Public __NETTOWal As String
    Public __NettoSys As String
    Public __NettoSysDoVAT As String
    Public __VATWal As String
    Public __VATSys As String
    Public __VATSysDoVAT As String

    Public __NETTOWal_NP As String
    Public __NettoSys_NP As String
    Public __NettoSysDoVAT_NP As String
    Public __VATWal_NP As String
    Public __VATSys_NP As String
    Public __VATSysDoVAT_NP As String

    Public __NETTOWal_ZW As String
    Public __NettoSys_ZW As String
    Public __NettoSysDoVAT_ZW As String
    Public __VATWal_ZW As String
    Public __VATSys_ZW As String
    Public __VATSysDoVAT_ZW As String

    Public __NETTOWal_0 As String
    Public __NettoSys_0 As String
    Public __NettoSysDoVAT_0 As String
    Public __VATWal_0 As String
    Public __VATSys_0 As String
    Public __VATSysDoVAT_0 As String

    Public __NETTOWal_5 As String
    Public __NettoSys_5 As String
    Public __NettoSysDoVAT_5 As String
    Public __VATWal_5 As String
    Public __VATSys_5 As String
    Public __VATSysDoVAT_5 As String

    Public __NETTOWal_8 As String
    Public __NettoSys_8 As String
    Public __NettoSysDoVAT_8 As String
    Public __VATWal_8 As String
    Public __VATSys_8 As String
    Public __VATSysDoVAT_8 As String

    Public __NETTOWal_23 As String
    Public __NettoSys_23 As String
    Public __NettoSysDoVAT_23 As String
    Public __VATWal_23 As String
    Public __VATSys_23 As String
    Public __VATSysDoVAT_23 As String

    Public __Kategoria_Poz As String
    Public __Kategoria_Poz_Opis As String
    Public __Kategoria_Poz2 As String
    Public __Kategoria_Poz2_Opis As String
    Public __Nip As String
    Public __Nip_ISO As String
    Public __Forma_Platnosci As String
    ''' <summary>
    ''' The payment-form and settlement-method mappings use the same three-field layout as
    ''' Rodzaj_zakupu.
    ''' </summary>
    Public __Forma_Platnosci_Mapowanie0 As String
    Public __Forma_Platnosci_Mapowanie1() As String
    Public __Forma_Platnosci_Mapowanie As New ArrayList
    Public __Sposob_rozliczenia As String
    Public __Sposob_rozliczenia_Mapowanie0 As String
    Public __Sposob_rozliczenia_Mapowanie1() As String
    Public __Sposob_rozliczenia_Mapowanie As New ArrayList

    ''' <summary>
    ''' Filled from the Sprawdz_Duplikat_VAT setting in both load paths.
    ''' </summary>
    Public __SprawdzDuplikatVATEx As String
    Public __KursL As String
    Public __DataKur As String

    Public __JPK_V7_GTU As String
    Public __JPK_V7_PROCEDURA As String
    Public __JPK_V7_TYP_DOKUMENTU As String


    Public _DataTable As New DataTable

End Module
