' Loads the program's configuration into shared module-level variables by reading named values
' through JK_Rejestry.Rejestr_Odczytaj, one key after another in a fixed order. Almost every value
' is converted to text with each "." replaced by "#"; two keys become string arrays split on ";",
' three mapping keys become ArrayLists of "#"-split pairs, and two become Booleans. A failure is
' written both to the status text and to the status tree, and the function then returns False at
' once. Variables assigned before the failure keep their new values and the rest keep whatever
' they held before, so callers should act on the result only when it is True.
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_TreeView
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_Form_StatusTree


''' <summary>
''' Members of a VB module are shared project-wide without qualification, so the variables this
''' function fills are visible to all other code.
''' </summary>
Module Module1

    ''' <summary>
    ''' Returns True only after every read and parse below has completed. It returns False at the
    ''' first failure, leaving the shared state partly refreshed.
    ''' </summary>
    Function Wczytaj_Zmienne_Publiczne() As Boolean
        Try
            ' The key text itself lists the allowed codes 1–4, and the lookup must match that
            ' whole text, description included. The value is trimmed but neither validated nor
            ' given the "." to "#" replacement.
            __Sortowanie = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK", False).ToString.Trim

            Try
                ' Has its own Try so that the reported message names this field. The value is
                ' trimmed as a whole and then split on ";", so " a.b ; c " becomes {"a#b ", " c"}:
                ' spaces inside the list are kept on each element.
                __Podmiot_pom = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podmiot", False).ToString.Replace(".", "#").Trim.Split(";")
            Catch ex As Exception
                ' The error is reported twice, as a status line and as a warning node in the
                ' status tree. Returning here skips every later read.
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, False)
                Form_StatusTree_Opis_AddNew(_TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, _TN_Poziom.Dol, -1, _TN_Image.Warning_Small, False, _Tlo.Blada_Seria_Szary, _TN_Poziom.Brak)
                Return False
            End Try

            Try
                ' Same handling as Podmiot above. The Podmiot and Podmiot_Nazwa arrays are parsed
                ' identically.
                __Podmiot_Nazwa_pom = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podmiot_Nazwa", False).ToString.Replace(".", "#").Trim.Split(";")
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, False)
                Form_StatusTree_Opis_AddNew(_TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, _TN_Poziom.Dol, -1, _TN_Image.Warning_Small, False, _Tlo.Blada_Seria_Szary, _TN_Poziom.Brak)
                Return False
            End Try

            ' These are cleared on every call, so no value chosen on an earlier run carries over
            ' into this one.
            __Podmiot_Wartosc = ""
            __Podmiot_Nazwa_Wartosc = ""

            ' From here on, reads have no Try of their own. Any exception they raise reaches the
            ' outer Catch, which reports the function name rather than the key. The replacement
            ' turns a value such as "X.Y" into "X#Y".
            __Podmiot_Ulica = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podmiot_Ulica", False).ToString.Replace(".", "#")
            __Podmiot_Kod_Pocztowy = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podmiot_Kod_Pocztowy", False).ToString.Replace(".", "#")
            __Podmiot_Miasto = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podmiot_Miasto", False).ToString.Replace(".", "#")
            __Podmiot_Kraj = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Podmiot_Kraj", False).ToString.Replace(".", "#")

            ' Contractor attribute name and its identifier are read as separate keys.
            __Atrybut_KNT = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Atrybut_KNT", False).ToString.Replace(".", "#")
            __Atrybut_KNT_ID = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Atrybut_KNT_ID", False).ToString.Replace(".", "#")


            __Atrybut_VAT_KNT_ID = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Atrybut_VAT_KNT_ID", False).ToString.Replace(".", "#")

            __Atrybut_DOK = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Atrybut_DOK", False).ToString.Replace(".", "#")
            __Atrybut_DOK_ID = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Atrybut_DOK_ID", False).ToString.Replace(".", "#")
            __PLATNOSC_VAT_W_PLN = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("PLATNOSC_VAT_W_PLN", False).ToString.Replace(".", "#")

            ' The key name says Tak/Nie, but the value stays a string here, unlike the two Boolean
            ' settings further down.
            __JPK_FA = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("JPK_FA <Tak/Nie>", False).ToString.Replace(".", "#")

            __Waluta = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Waluta", False).ToString.Replace(".", "#")

            __Kategoria_P = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kategoria_P", False).ToString.Replace(".", "#")
            __Kategoria_K = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kategoria_K", False).ToString.Replace(".", "#")

            __Kategoria_P_stala = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kategoria_P_stala", False).ToString.Replace(".", "#")
            __Kategoria_K_stala = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kategoria_K_stala", False).ToString.Replace(".", "#")

            __Opis = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Opis", False).ToString.Replace(".", "#")

            ' These key names contain spaces and must match the stored names exactly.
            __Numer_Kosz = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Numer dok koszty", False).ToString.Replace(".", "#")
            __Numer_Przy = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Numer dok przychody", False).ToString.Replace(".", "#")
            __Rejestr = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Rejestr", False).ToString.Replace(".", "#")

            __Inny_kurs_do_księgowania = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Inny_kurs_do_księgowania", False).ToString.Replace(".", "#")

            __Data_wystawienia = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Data_wystawienia", False).ToString.Replace(".", "#")
            __Data_sprzedazy = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Data_sprzedazy", False).ToString.Replace(".", "#")
            ' The key is spelled with "ł" while the variable is not; only the key spelling matters
            ' for the lookup.
            __Data_wplywu = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Data_wpływu", False).ToString.Replace(".", "#")
            __Data_zakupu = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Data_zakupu", False).ToString.Replace(".", "#")
            __Termin_Data = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Termin_Data", False).ToString.Replace(".", "#")

            ' Correction flag and correction number are read as a separate pair.
            __Korekta = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Korekta", False).ToString.Replace(".", "#")
            __Korekta_Numer = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Korekta_Numer", False).ToString.Replace(".", "#")

            ' VAT rate, proportional inclusion and VAT deduction settings are stored as plain
            ' text.
            __STAWKA_VAT = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("STAWKA_VAT", False).ToString.Replace(".", "#")
            __UWZ_W_PROPORCJI = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("UWZ_W_PROPORCJI", False).ToString.Replace(".", "#")
            __ODLICZENIA_VAT = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("ODLICZENIA_VAT", False).ToString.Replace(".", "#")

            __Status_VAT = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Status_VAT", False).ToString.Replace(".", "#")

            __Rodzaj_zakupu = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Rodzaj_zakupu", False).ToString.Replace(".", "#")
            ' The raw mapping is read without the "." to "#" replacement. A "." therefore stays
            ' literal, and only a "#" already in the stored text separates the two parts of an
            ' entry.
            __Rodzaj_zakupu_Mapowanie0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Rodzaj_zakupu_Mapowanie", False).ToString
            ' A fresh list is created on each call, so calling the function again does not append
            ' to old entries.
            __Rodzaj_zakupu_Mapowanie = New ArrayList
            ' This loop variable is reused by the two later mapping loops.
            Dim item As String
            Try
                ' Entries are separated by ";" and each entry is split on "#". For example,
                ' "A#1;B#2" gives the list {"A","1"}, {"B","2"}. An empty value gives one entry
                ' {""}, and an entry without "#" gives a one-element array.
                __Rodzaj_zakupu_Mapowanie1 = __Rodzaj_zakupu_Mapowanie0.Split(";")
                For Each item In __Rodzaj_zakupu_Mapowanie1
                    ' Elements are not trimmed, so "A # 1" yields {"A ", " 1"}.
                    __Rodzaj_zakupu_Mapowanie.Add(item.Split("#"))
                Next
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message, False)
                Form_StatusTree_Opis_AddNew(_TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message, _TN_Poziom.Dol, -1, _TN_Image.Warning_Small, False, _Tlo.Blada_Seria_Szary, _TN_Poziom.Brak)
                Return False
            End Try


            ' True only when the trimmed, upper-cased value equals "TAK". So "tak " gives True,
            ' while an empty value or any other word gives False.
            __Czy_Uzywac_PrzeliczPoZmianieWaluty = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Czy używać funkcji PrzeliczPoZmianieWaluty <Tak/Nie>", False).ToString.Replace(".", "#").Trim.ToUpper = "TAK"
            ' Uses the same rule as the line above, reduced to a Boolean.
            __Tylko_Kwota_Brutto = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Tylko_Kwota_Brutto", False).ToString.Replace(".", "#").Trim.ToUpper = "TAK"

            ' These nine keys cover the gross, net and VAT amounts in three variants each: Wal,
            ' Sys and SysDoVAT.
            __BRUTTOWal = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("BRUTTOWal", False).ToString.Replace(".", "#")
            __BRUTTOSys = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("BRUTTOSys", False).ToString.Replace(".", "#")
            __BRUTTOSysDoVAT = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("BRUTTOSysDoVAT", False).ToString.Replace(".", "#")
            __NETTOWal = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NETTOWal", False).ToString.Replace(".", "#")
            __NettoSys = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSys", False).ToString.Replace(".", "#")
            __NettoSysDoVAT = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT", False).ToString.Replace(".", "#")
            __VATWal = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATWal", False).ToString.Replace(".", "#")
            __VATSys = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSys", False).ToString.Replace(".", "#")
            __VATSysDoVAT = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT", False).ToString.Replace(".", "#")



            ' The same six net/VAT keys repeat for each suffix, in this order: NP, ZW, 0, 5, 8,
            ' 23. A key is formed from the base name plus "_" and the suffix, for example
            ' "VATSys_8".
            __NETTOWal_NP = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NETTOWal_NP", False).ToString.Replace(".", "#")
            __NettoSys_NP = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSys_NP", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_NP = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_NP", False).ToString.Replace(".", "#")
            __VATWal_NP = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATWal_NP", False).ToString.Replace(".", "#")
            __VATSys_NP = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSys_NP", False).ToString.Replace(".", "#")
            __VATSysDoVAT_NP = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_NP", False).ToString.Replace(".", "#")

            __NETTOWal_ZW = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NETTOWal_ZW", False).ToString.Replace(".", "#")
            __NettoSys_ZW = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSys_ZW", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_ZW = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_ZW", False).ToString.Replace(".", "#")
            __VATWal_ZW = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATWal_ZW", False).ToString.Replace(".", "#")
            __VATSys_ZW = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSys_ZW", False).ToString.Replace(".", "#")
            __VATSysDoVAT_ZW = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_ZW", False).ToString.Replace(".", "#")

            __NETTOWal_0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NETTOWal_0", False).ToString.Replace(".", "#")
            __NettoSys_0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSys_0", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_0", False).ToString.Replace(".", "#")
            __VATWal_0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATWal_0", False).ToString.Replace(".", "#")
            __VATSys_0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSys_0", False).ToString.Replace(".", "#")
            __VATSysDoVAT_0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_0", False).ToString.Replace(".", "#")

            __NETTOWal_5 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NETTOWal_5", False).ToString.Replace(".", "#")
            __NettoSys_5 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSys_5", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_5 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_5", False).ToString.Replace(".", "#")
            __VATWal_5 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATWal_5", False).ToString.Replace(".", "#")
            __VATSys_5 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSys_5", False).ToString.Replace(".", "#")
            __VATSysDoVAT_5 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_5", False).ToString.Replace(".", "#")

            __NETTOWal_8 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NETTOWal_8", False).ToString.Replace(".", "#")
            __NettoSys_8 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSys_8", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_8 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_8", False).ToString.Replace(".", "#")
            __VATWal_8 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATWal_8", False).ToString.Replace(".", "#")
            __VATSys_8 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSys_8", False).ToString.Replace(".", "#")
            __VATSysDoVAT_8 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_8", False).ToString.Replace(".", "#")

            __NETTOWal_23 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NETTOWal_23", False).ToString.Replace(".", "#")
            __NettoSys_23 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSys_23", False).ToString.Replace(".", "#")
            __NettoSysDoVAT_23 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NettoSysDoVAT_23", False).ToString.Replace(".", "#")
            __VATWal_23 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATWal_23", False).ToString.Replace(".", "#")
            __VATSys_23 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSys_23", False).ToString.Replace(".", "#")
            __VATSysDoVAT_23 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("VATSysDoVAT_23", False).ToString.Replace(".", "#")

            ' Two separate position-category keys are read.
            __Kategoria_POS = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kategoria_POS", False).ToString.Replace(".", "#")
            __Kategoria_POS2 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kategoria_POS2", False).ToString.Replace(".", "#")

            __Nip = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NIP", False).ToString.Replace(".", "#")
            ' The ISO key name contains spaces, like the other descriptive key names.
            __Nip_ISO = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("NIP kraj ISO", False).ToString.Replace(".", "#")

            ' The literal "BRAK", in any case and with surrounding spaces, clears the value. Any
            ' other value keeps its untrimmed form, so "brak " becomes "" while " PL " stays " PL
            ' ".
            If __Nip_ISO.Trim.ToUpper = "BRAK" Then __Nip_ISO = ""

            ' Payment form and its mapping are parsed the same way as Rodzaj_zakupu_Mapowanie: no
            ' "." replacement, ";" between entries and "#" inside each entry.
            __Forma_Platnosci = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Forma_Platnosci", False).ToString.Replace(".", "#")
            __Forma_Platnosci_Mapowanie0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Forma_Platnosci_Mapowanie", False).ToString
            ' The list is rebuilt per call; the shared item variable from the first mapping loop
            ' is reused.
            __Forma_Platnosci_Mapowanie = New ArrayList
            Try
                __Forma_Platnosci_Mapowanie1 = __Forma_Platnosci_Mapowanie0.Split(";")
                For Each item In __Forma_Platnosci_Mapowanie1
                    __Forma_Platnosci_Mapowanie.Add(item.Split("#"))
                Next
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message, False)
                Form_StatusTree_Opis_AddNew(_TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message, _TN_Poziom.Dol, -1, _TN_Image.Warning_Small, False, _Tlo.Blada_Seria_Szary, _TN_Poziom.Brak)
                Return False
            End Try


            ' Settlement method mapping follows the same three-step pattern as the two mappings
            ' above.
            __Sposob_rozliczenia = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Sposob_rozliczenia", False).ToString.Replace(".", "#")
            __Sposob_rozliczenia_Mapowanie0 = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Sposob_rozliczenia_Mapowanie", False).ToString
            __Sposob_rozliczenia_Mapowanie = New ArrayList
            Try
                __Sposob_rozliczenia_Mapowanie1 = __Sposob_rozliczenia_Mapowanie0.Split(";")
                For Each item In __Sposob_rozliczenia_Mapowanie1
                    __Sposob_rozliczenia_Mapowanie.Add(item.Split("#"))
                Next
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message, False)
                Form_StatusTree_Opis_AddNew(_TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message, _TN_Poziom.Dol, -1, _TN_Image.Warning_Small, False, _Tlo.Blada_Seria_Szary, _TN_Poziom.Brak)
                Return False
            End Try


            ' The registry key name differs from the variable name, so a search by either name
            ' alone will not find the other.
            __SprawdzDuplikatVATEx = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Sprawdz_Duplikat_VAT", False).ToString.Replace(".", "#")

            ' Exchange rate and rate date settings are read as text with the usual replacement.
            __KursL = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("KursL", False).ToString.Replace(".", "#")
            __DataKur = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("DataKur", False).ToString.Replace(".", "#")

            ' These three JPK_V7 settings are the last values loaded before success is reported.
            __JPK_V7_GTU = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("JPK_V7_GTU", False).ToString.Replace(".", "#")
            __JPK_V7_PROCEDURA = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("JPK_V7_PROCEDURA", False).ToString.Replace(".", "#")
            __JPK_V7_TYP_DOKUMENTU = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("JPK_V7_TYP_DOKUMENTU", False).ToString.Replace(".", "#")

            ' Reached only when every read and all three mapping parses succeeded.
            Return True

        Catch ex As Exception
            ' Catches any failure from the reads that have no Try of their own. The message names
            ' the function rather than the key, so the status text alone does not show which field
            ' failed.
            Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Wczytaj_Zmienne_Publiczne; " & ex.Message, False)
            Form_StatusTree_Opis_AddNew(_TN_Status.Bazowanie, "Błąd w zapisie konfiguracji pola: Wczytaj_Zmienne_Publiczne; " & ex.Message, _TN_Poziom.Dol, -1, _TN_Image.Warning_Small, False, _Tlo.Blada_Seria_Szary, _TN_Poziom.Brak)
            Return False
        End Try

    End Function


End Module
