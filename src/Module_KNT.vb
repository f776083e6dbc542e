' Reads one client's column configuration for a VAT import into module-wide variables, then uses
' those column names to find or create a contractor (Kontrahent) for each imported data row.
' Odczytaj_Parametry_Kolumn has to run first, because every other method reads the row through the
' column names it stores, such as __Nip, __Nip_ISO and the address columns, and also uses
' __Podmiot_Wartosc and __Podmiot_Nazwa_Wartosc. Oddaj_KNT is the per-row entry point: it searches
' by acronym and/or NIP according to form options. When the search fails it calls Dodaj_KNT, which
' creates the contractor if the form allows it. When creation is not allowed or fails,
' Uzyj_KNT_Nieokreslony returns the shared !NIEOKREŚLONY! contractor instead. All state is global,
' so one call can see values left by earlier calls.
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_JK_Logi
Imports JK_Bibliotekax_4.Module_JK_Pliki
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_SQL
Imports JK_Bibliotekax_4.Module_Konwersje
Imports JK_Bibliotekax_4.Module_Form_StatusTree
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_TreeView
Imports System.Data.OleDb
Imports System.Math
Imports CDNHeal
Imports CDNBase

Module Module_KNT
    ''' <summary>
    ''' Podmioty and sesja_KNT are overwritten on each contractor creation; Uzyj_KNT_Nieokreslony
    ''' also replaces sesja_KNT. A contractor returned from those paths therefore belongs to the
    ''' most recently opened session.
    ''' </summary>
    Public Podmioty As Object, excelConnection As OleDbConnection, connectionString As String, sesja_KNT As AdoSession, _DataTable As New DataTable

    'Zmienne podmiotów
    Public __Podmiot_Wartosc As String = "", __Podmiot_Nazwa_Wartosc As String = "", __Podmiot_pom() As String, __Podmiot_Nazwa_pom() As String, __Podmiot_Ulica As String, __Podmiot_Kod_Pocztowy As String, __Podmiot_Miasto As String, __Podmiot_Kraj As String, __Atrybut_KNT_ID As String, __Atrybut_VAT_KNT_ID As String, __Atrybut_KNT As String, __Atrybut_DOK_ID As String, __Atrybut_DOK As String

    'Zmienne kolumn
    Public __Arkusz_przychodowy As String, __Arkusz_kosztowy As String, __JPK_FA As String, __Sortowanie As String, __PLATNOSC_VAT_W_PLN As String, __Waluta As String, __Kategoria_P As String, __Kategoria_K As String, __Kategoria_P_stala As String, __Kategoria_K_stala As String, __Opis As String, __Numer_Kosz As String, __Numer_Przy As String, __Rejestr As String, __Inny_kurs_do_księgowania As String, __Data_wystawienia As String, __Data_sprzedazy As String, __Data_wplywu As String, __Data_zakupu As String, __Termin_Data As String, __Korekta As String, __Korekta_Numer As String, __STAWKA_VAT As String, __UWZ_W_PROPORCJI As String, __ODLICZENIA_VAT As String, __Status_VAT As String, __Rodzaj_zakupu As String, __Rodzaj_zakupu_Mapowanie0 As String, __Rodzaj_zakupu_Mapowanie1() As String, __Rodzaj_zakupu_Mapowanie As New ArrayList, __Czy_Uzywac_PrzeliczPoZmianieWaluty As Boolean, __Tylko_Kwota_Brutto As Boolean
    ''' <summary>
    ''' Column names for gross, net and VAT amounts, with one set per rate suffix (none, NP, ZW, 0,
    ''' 5, 8, 23), plus payment and settlement columns. The *_Mapowanie ArrayLists hold String
    ''' arrays built by Odczytaj_Parametry_Kolumn.
    ''' </summary>
    Public __BRUTTOWal As String, __BRUTTOSys As String, __BRUTTOSysDoVAT As String, __NETTOWal As String, __NettoSys As String, __NettoSysDoVAT As String, __VATWal As String, __VATSys As String, __VATSysDoVAT As String, __NETTOWal_NP As String, __NettoSys_NP As String, __NettoSysDoVAT_NP As String, __VATWal_NP As String, __VATSys_NP As String, __VATSysDoVAT_NP As String, __NETTOWal_ZW As String, __NettoSys_ZW As String, __NettoSysDoVAT_ZW As String, __VATWal_ZW As String, __VATSys_ZW As String, __VATSysDoVAT_ZW As String, __NETTOWal_0 As String, __NettoSys_0 As String, __NettoSysDoVAT_0 As String, __VATWal_0 As String, __VATSys_0 As String, __VATSysDoVAT_0 As String, __NETTOWal_5 As String, __NettoSys_5 As String, __NettoSysDoVAT_5 As String, __VATWal_5 As String, __VATSys_5 As String, __VATSysDoVAT_5 As String, __NETTOWal_8 As String, __NettoSys_8 As String, __NettoSysDoVAT_8 As String, __VATWal_8 As String, __VATSys_8 As String, __VATSysDoVAT_8 As String, __NETTOWal_23 As String, __NettoSys_23 As String, __NettoSysDoVAT_23 As String, __VATWal_23 As String, __VATSys_23 As String, __VATSysDoVAT_23 As String, __Kategoria_POS As String, __Kategoria_POS2 As String, __Nip As String, __Nip_ISO As String, __Forma_Platnosci As String, __Forma_Platnosci_Mapowanie0 As String, __Forma_Platnosci_Mapowanie1() As String, __Forma_Platnosci_Mapowanie As New ArrayList, __Sposob_rozliczenia As String, __Sposob_rozliczenia_Mapowanie0 As String, __Sposob_rozliczenia_Mapowanie1() As String, __Sposob_rozliczenia_Mapowanie As New ArrayList
    ''' <summary>
    ''' Like every field here, these keep their previous value when the configuration table has no
    ''' row with the matching description.
    ''' </summary>
    Public __SprawdzDuplikatVATEx As String, __KursL As String, __DataKur As String
    Public __JPK_V7_GTU As String, __JPK_V7_PROCEDURA As String, __JPK_V7_TYP_DOKUMENTU As String

    ''' <summary>
    ''' Fills the module variables from table JK_ImportVAT3_KNF, reading the sales column when
    ''' Czy_Sprzedaz is True and the purchase column otherwise. Returns True only when every
    ''' configuration row was processed without an error.
    ''' </summary>
    Public Function Odczytaj_Parametry_Kolumn(Czy_Sprzedaz As Boolean) As Boolean
        ' Low licence numbers take their settings from Wczytaj_Zmienne_Publiczne instead, and the
        ' table is never queried.
        If _Licencja_WersjaNr <= 1 Then Return Wczytaj_Zmienne_Publiczne()

        ' The client key is the combo text before its first ";", with quotes doubled for the SQL
        ' literal; for example "KLIENT1;Firma" selects the rows whose KNT column is N'KLIENT1'.
        Dim tabela_KNF As DataTable = Tabela_Select("*", "JK_ImportVAT3_KNF", "JK_ImportVAT3_KNF_KNT = N'" & Form1.ComboBox_Bazy_Wielofirmowosc.Text.Split(";")(0).Replace("'", "''") & "'")
        ' With no rows the method stops before touching any module variable, so values from an
        ' earlier client stay in place.
        If tabela_KNF.Rows.Count = 0 Then
            JK_Komunikat(_Tlo.Błąd, _Ikona.Ostrzeżenie, "Błąd", "|||Prawdopodobnie błędnie określono parametry w konfiguracji bazy klienta!")
            Return False
        End If

        ' Declared outside the Try so the outer Catch can report which field and value were being
        ' handled when the failure happened.
        Dim pom_col As String = "", pom_description As String = ""
        Try
            For Each DataRow As DataRow In tabela_KNF.Rows
                If Czy_Sprzedaz Then
                    ' Every dot becomes "#", column names included. This lets mapping entries
                    ' written with dots, such as "Gotówka.GOT", later split on "#".
                    pom_col = DataRow("JK_ImportVAT3_KNF_Sprzedaz").ToString.Replace(".", "#")
                Else
                    pom_col = DataRow("JK_ImportVAT3_KNF_Zakup").ToString.Replace(".", "#")
                End If
                pom_description = CType(DataRow("JK_ImportVAT3_KNF_Opis"), String)

                ' Matching is on the exact description text, including the long labels. Rows with
                ' an unknown description are skipped without error.
                Select Case pom_description
                    Case "Arkusz przychodowy" : __Arkusz_przychodowy = pom_col
                    Case "Arkusz kosztowy" : __Arkusz_kosztowy = pom_col
                    Case "Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK" : __Sortowanie = pom_col

                    Case "Podmiot"
                        Try
                            ' A semicolon-separated value becomes an array of parts; only the
                            ' whole string is trimmed, not each part.
                            __Podmiot_pom = pom_col.Trim.Split(";")
                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot; " & ex.Message)
                            Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Błąd)
                            Return False
                        End Try

                    Case "Podmiot_Nazwa"
                        Try
                            __Podmiot_Nazwa_pom = pom_col.Trim.Split(";")
                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message)
                            Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Błąd)
                            Return False
                        End Try
                        ' Reading the name configuration clears the current subject acronym and
                        ' name, so no value from a previous row survives a reload.
                        __Podmiot_Wartosc = "" : __Podmiot_Nazwa_Wartosc = ""

                    Case "Podmiot_Ulica" : __Podmiot_Ulica = pom_col
                    Case "Podmiot_Kod_Pocztowy" : __Podmiot_Kod_Pocztowy = pom_col
                    Case "Podmiot_Miasto" : __Podmiot_Miasto = pom_col
                    Case "Podmiot_Kraj" : __Podmiot_Kraj = pom_col
                    Case "Atrybut_KNT" : __Atrybut_KNT = pom_col
                    Case "Atrybut_KNT_ID" : __Atrybut_KNT_ID = pom_col
                    Case "Atrybut_VAT_KNT_ID" : __Atrybut_VAT_KNT_ID = pom_col
                    Case "Atrybut_DOK" : __Atrybut_DOK = pom_col
                    Case "Atrybut_DOK_ID" : __Atrybut_DOK_ID = pom_col

                    Case "PLATNOSC_VAT_W_PLN" : __PLATNOSC_VAT_W_PLN = pom_col
                    Case "JPK_FA <Tak/Nie>" : __JPK_FA = pom_col
                    Case "Waluta" : __Waluta = pom_col
                    Case "Kategoria_P" : __Kategoria_P = pom_col
                    Case "Kategoria_K" : __Kategoria_K = pom_col
                    Case "Kategoria_P_stala" : __Kategoria_P_stala = pom_col
                    Case "Kategoria_K_stala" : __Kategoria_K_stala = pom_col
                    Case "Opis" : __Opis = pom_col
                    Case "Numer dok koszty" : __Numer_Kosz = pom_col
                    Case "Numer dok przychody" : __Numer_Przy = pom_col
                    Case "Rejestr" : __Rejestr = pom_col
                    Case "Inny_kurs_do_księgowania" : __Inny_kurs_do_księgowania = pom_col
                    Case "Data_wystawienia" : __Data_wystawienia = pom_col
                    Case "Data_sprzedazy" : __Data_sprzedazy = pom_col
                    Case "Data_wpływu" : __Data_wplywu = pom_col
                    Case "Data_zakupu" : __Data_zakupu = pom_col
                    Case "Termin_Data" : __Termin_Data = pom_col
                    Case "Korekta" : __Korekta = pom_col
                    Case "Korekta_Numer" : __Korekta_Numer = pom_col

                    Case "STAWKA_VAT" : __STAWKA_VAT = pom_col
                    Case "UWZ_W_PROPORCJI" : __UWZ_W_PROPORCJI = pom_col
                    Case "ODLICZENIA_VAT" : __ODLICZENIA_VAT = pom_col
                    Case "Status_VAT" : __Status_VAT = pom_col
                    Case "Rodzaj_zakupu" : __Rodzaj_zakupu = pom_col

                    Case "Rodzaj_zakupu_Mapowanie"
                        __Rodzaj_zakupu_Mapowanie0 = pom_col
                        ' A fresh list on every load keeps entries from piling up across calls.
                        __Rodzaj_zakupu_Mapowanie = New ArrayList
                        Try
                            __Rodzaj_zakupu_Mapowanie1 = __Rodzaj_zakupu_Mapowanie0.Split(";")
                            For Each __Rodzaj_zakupu_Mapowanie1_wiersz As String In __Rodzaj_zakupu_Mapowanie1
                                ' Each ";" entry is split on "#". For example "A.1;B.2" arrives as
                                ' "A#1;B#2" and yields {"A","1"} and {"B","2"}. An entry with no
                                ' "#" gives a one-element array, and a trailing ";" adds {""}.
                                __Rodzaj_zakupu_Mapowanie.Add(__Rodzaj_zakupu_Mapowanie1_wiersz.Split("#"))
                            Next
                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message)
                            Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd w zapisie konfiguracji pola: Rodzaj_zakupu_Mapowanie; " & ex.Message, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Błąd)
                            Return False
                        End Try

                    ' Flag values count as true only for "TAK" after trimming, in any letter case;
                    ' any other text gives False.
                    Case "Czy używać funkcji PrzeliczPoZmianieWaluty <Tak/Nie>" : __Czy_Uzywac_PrzeliczPoZmianieWaluty = (pom_col.Trim.ToUpper = "TAK")
                    Case "Tylko_Kwota_Brutto" : __Tylko_Kwota_Brutto = (pom_col.Trim.ToUpper = "TAK")
                    Case "BRUTTOWal" : __BRUTTOWal = pom_col
                    Case "BRUTTOSys" : __BRUTTOSys = pom_col
                    Case "BRUTTOSysDoVAT" : __BRUTTOSysDoVAT = pom_col

                    Case "NETTOWal" : __NETTOWal = pom_col
                    Case "NettoSys" : __NettoSys = pom_col
                    Case "NettoSysDoVAT" : __NettoSysDoVAT = pom_col
                    Case "VATWal" : __VATWal = pom_col
                    Case "VATSys" : __VATSys = pom_col
                    Case "VATSysDoVAT" : __VATSysDoVAT = pom_col

                    Case "NETTOWal_NP" : __NETTOWal_NP = pom_col
                    Case "NettoSys_NP" : __NettoSys_NP = pom_col
                    Case "NettoSysDoVAT_NP" : __NettoSysDoVAT_NP = pom_col
                    Case "VATWal_NP" : __VATWal_NP = pom_col
                    Case "VATSys_NP" : __VATSys_NP = pom_col
                    Case "VATSysDoVAT_NP" : __VATSysDoVAT_NP = pom_col

                    Case "NETTOWal_ZW" : __NETTOWal_ZW = pom_col
                    Case "NettoSys_ZW" : __NettoSys_ZW = pom_col
                    Case "NettoSysDoVAT_ZW" : __NettoSysDoVAT_ZW = pom_col
                    Case "VATWal_ZW" : __VATWal_ZW = pom_col
                    Case "VATSys_ZW" : __VATSys_ZW = pom_col
                    Case "VATSysDoVAT_ZW" : __VATSysDoVAT_ZW = pom_col

                    Case "NETTOWal_0" : __NETTOWal_0 = pom_col
                    Case "NettoSys_0" : __NettoSys_0 = pom_col
                    Case "NettoSysDoVAT_0" : __NettoSysDoVAT_0 = pom_col
                    Case "VATWal_0" : __VATWal_0 = pom_col
                    Case "VATSys_0" : __VATSys_0 = pom_col
                    Case "VATSysDoVAT_0" : __VATSysDoVAT_0 = pom_col

                    Case "NETTOWal_5" : __NETTOWal_5 = pom_col
                    Case "NettoSys_5" : __NettoSys_5 = pom_col
                    Case "NettoSysDoVAT_5" : __NettoSysDoVAT_5 = pom_col
                    Case "VATWal_5" : __VATWal_5 = pom_col
                    Case "VATSys_5" : __VATSys_5 = pom_col
                    Case "VATSysDoVAT_5" : __VATSysDoVAT_5 = pom_col

                    Case "NETTOWal_8" : __NETTOWal_8 = pom_col
                    Case "NettoSys_8" : __NettoSys_8 = pom_col
                    Case "NettoSysDoVAT_8" : __NettoSysDoVAT_8 = pom_col
                    Case "VATWal_8" : __VATWal_8 = pom_col
                    Case "VATSys_8" : __VATSys_8 = pom_col
                    Case "VATSysDoVAT_8" : __VATSysDoVAT_8 = pom_col

                    Case "NETTOWal_23" : __NETTOWal_23 = pom_col
                    Case "NettoSys_23" : __NettoSys_23 = pom_col
                    Case "NettoSysDoVAT_23" : __NettoSysDoVAT_23 = pom_col
                    Case "VATWal_23" : __VATWal_23 = pom_col
                    Case "VATSys_23" : __VATSys_23 = pom_col
                    Case "VATSysDoVAT_23" : __VATSysDoVAT_23 = pom_col

                    Case "Kategoria_POS" : __Kategoria_POS = pom_col
                    Case "Kategoria_POS2" : __Kategoria_POS2 = pom_col
                    Case "NIP" : __Nip = pom_col
                    ' "BRAK" means no country-code source. It is stored as "", which Dodaj_KNT and
                    ' Uzyj_KNT_Nieokreslony treat as no ISO prefix.
                    Case "NIP kraj ISO" : __Nip_ISO = pom_col : If __Nip_ISO.Trim.ToUpper = "BRAK" Then __Nip_ISO = ""

                    Case "Forma_Platnosci" : __Forma_Platnosci = pom_col
                    Case "Forma_Platnosci_Mapowanie"
                        __Forma_Platnosci_Mapowanie0 = pom_col
                        __Forma_Platnosci_Mapowanie = New ArrayList
                        Try
                            __Forma_Platnosci_Mapowanie1 = __Forma_Platnosci_Mapowanie0.Split(";")
                            For Each __Forma_Platnosci_Mapowanie1_wiersz As String In __Forma_Platnosci_Mapowanie1
                                __Forma_Platnosci_Mapowanie.Add(__Forma_Platnosci_Mapowanie1_wiersz.Split("#"))
                            Next
                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message)
                            Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd w zapisie konfiguracji pola: Forma_Platnosci_Mapowanie; " & ex.Message, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Błąd)
                            Return False
                        End Try
                    Case "Sposob_rozliczenia" : __Sposob_rozliczenia = pom_col

                    Case "Sposob_rozliczenia_Mapowanie"
                        ' The mapping text comes from Rejestr_Odczytaj, not from pom_col. The
                        ' table row only decides when the list is rebuilt.
                        __Sposob_rozliczenia_Mapowanie0 = Rejestr_Odczytaj("Sposob_rozliczenia_Mapowanie").ToString
                        __Sposob_rozliczenia_Mapowanie = New ArrayList
                        Try
                            __Sposob_rozliczenia_Mapowanie1 = __Sposob_rozliczenia_Mapowanie0.Split(";")
                            For Each __Sposob_rozliczenia_Mapowanie1_wiersz As String In __Sposob_rozliczenia_Mapowanie1
                                __Sposob_rozliczenia_Mapowanie.Add(__Sposob_rozliczenia_Mapowanie1_wiersz.Split("#"))
                            Next
                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message)
                            Form_StatusTree_Opis_AddNew(_TN_Status.Błąd, "Błąd w zapisie konfiguracji pola: Sposob_rozliczenia_Mapowanie; " & ex.Message, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Błąd)
                            Return False
                        End Try

                    Case "Sprawdz_Duplikat_VAT" : __SprawdzDuplikatVATEx = pom_col

                    Case "KursL" : __KursL = pom_col
                    Case "DataKur" : __DataKur = pom_col

                    Case "JPK_V7_GTU" : __JPK_V7_GTU = pom_col
                    Case "JPK_V7_PROCEDURA" : __JPK_V7_PROCEDURA = pom_col
                    Case "JPK_V7_TYP_DOKUMENTU" : __JPK_V7_TYP_DOKUMENTU = pom_col
                End Select
            Next

            ' Reached only after every row has been assigned without an exception.
            Return True
        Catch ex As Exception
            ' Reports the description and the already dot-replaced value being processed.
            ' Variables assigned from earlier rows in this call keep their new values.
            JK_Komunikat(_Tlo.Błąd, _Ikona.Ostrzeżenie, "Błąd!", "funkcja => Odczytaj_Parametry_Kolumn|pole: " & pom_description & "|wartość: " & pom_col & "||" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a contractor from the row when CheckBox_Zakladac_KNT is checked. Otherwise, or on
    ''' any error during creation, it returns the !NIEOKREŚLONY! contractor filled with this row's
    ''' data.
    ''' </summary>
    Public Function Dodaj_KNT(ByVal wiersz As DataRow) As Kontrahent
        Dim rKontrahent As Kontrahent = New KontrahentClass
        rKontrahent = Nothing

        ' NIP normalisation: spaces and hyphens are removed and the text is upper-cased, so "pl
        ' 526-000-12-34" becomes "PL5260001234".
        Dim rNIP As String = (wiersz(__Nip) & "").Replace(" ", "").Replace("-", "").Trim.ToUpper

        If Form1.CheckBox_Zakladac_KNT.Checked Then
            Try
                'Podmioty
                sesja_KNT = JK_OPT_Login.CreateSession
                ' A new session is opened for each creation; the new record is saved through it
                ' and later reloaded from it.
                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")

                'Robimy podmiot
                rKontrahent = Podmioty.addNew

                ' EU VAT country prefixes, with EL rather than GR for Greece, as VAT numbers use.
                ' The first two characters of prefix+NIP are looked up here.
                Dim tablica_krajow_UE() As String = {"AT", "BE", "CY", "CZ", "DK", "EE", "FI", "FR", "EL", "ES", "NL", "IE", "LT", "LU", "LV", "MT", "DE", "PL", "PT", "SK", "SI", "SE", "HU", "IT", "RO", "BG", "HR"}, __Nip_ISO_Pom As String = ""
                ' A configured value starting with "@" is a fixed code; any other value names the
                ' column holding the code.
                If __Nip_ISO.Trim <> "" Then
                    If Mid(__Nip_ISO, 1, 1) = "@" Then
                        __Nip_ISO_Pom = Mid(__Nip_ISO, 2)
                    Else
                        __Nip_ISO_Pom = (wiersz(__Nip_ISO) & "").Trim.ToUpper
                    End If
                    ' A PL code is dropped, so domestic contractors get an acronym and NIP without
                    ' a prefix.
                    If __Nip_ISO_Pom = "PL" Then __Nip_ISO_Pom = ""
                End If
                ' Example: ISO "DE" and NIP "123456789" give "DE123456789", and "DE" is in the
                ' list, so Export becomes 3. With no ISO, "5260001234" gives "52", which is not
                ' found. A NIP typed with its own prefix, such as "PL5260…", still matches because
                ' PL is in the list.
                If Array.IndexOf(tablica_krajow_UE, Mid(IIf(__Nip_ISO_Pom.Trim.ToUpper <> "BRAK", __Nip_ISO_Pom.Trim, "") & rNIP, 1, 2)) >= 0 Then
                    rKontrahent.Export = 3
                    If __Nip_ISO_Pom.Trim.ToUpper <> "BRAK" Then
                        rKontrahent.NumerNIP.NIPKraj = Mid(IIf(__Nip_ISO_Pom.Trim.ToUpper <> "BRAK", __Nip_ISO_Pom.ToString.Trim, "") & rNIP, 1, 2)
                    Else
                        ' With a "BRAK" code the country is taken from the NIP's own first two
                        ' characters.
                        rKontrahent.NumerNIP.NIPKraj = Mid(rNIP, 1, 2)
                    End If
                Else
                    Try
                        ' The numeric NIP check runs only when no ISO source is configured. A
                        ' configured non-EU code such as "US" skips both the check and any Export
                        ' assignment.
                        If __Nip_ISO = "" Then
                            ' The conversion throws for any letter in the NIP. The Catch then
                            ' marks Export = 1 and keeps the NIP unvalidated.
                            Dim pom_nip_liczba As Long = CType(rNIP, Long)
                            ' A result of 0 is treated as an invalid NIP: a warning is logged and
                            ' the NIP is cleared, so the contractor is created under the subject
                            ' acronym instead.
                            If rKontrahent.NumerNIP.SprawdzNIP("", rNIP) = 0 Then
                                Form_Status_Dodaj_Opis("#PBłędny NIP: " & rNIP & " !|Akronimem kontrahenta będzie: " & __Podmiot_Wartosc)
                                Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Błędny NIP: " & rNIP & " !|Akronimem kontrahenta będzie: " & __Podmiot_Wartosc, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                                rNIP = "" ' Jeżeli chcemy zapisywac kontrahentów z blednym numerem NIP to ten kod nalezy usunac
                            End If
                        End If
                    Catch ex As Exception
                        rKontrahent.Export = 1
                    End Try
                End If
                If rNIP <> "" Then
                    ' The acronym is prefix+NIP, for example "DE123456789", while NipE keeps the
                    ' bare "123456789".
                    If __Nip_ISO_Pom.ToString.Trim.ToUpper <> "BRAK" Then rKontrahent.Akronim = IIf(__Nip_ISO_Pom.ToString.Trim.ToUpper <> "BRAK", __Nip_ISO_Pom.ToString.Trim, "") & rNIP Else rKontrahent.Akronim = rNIP
                    rKontrahent.NipE = rNIP
                    rKontrahent.Finalny = 0
                Else
                    ' Without a usable NIP the subject value becomes the acronym and the
                    ' contractor is marked Finalny = 1.
                    rKontrahent.Akronim = __Podmiot_Wartosc
                    rKontrahent.Finalny = 1
                End If
                ' The name is cut into three 50-character pieces. A 120-character name gives 50,
                ' 50 and 20 characters, and anything beyond 150 characters is dropped.
                rKontrahent.Nazwa1 = Mid(__Podmiot_Nazwa_Wartosc, 1, 50)
                rKontrahent.Nazwa2 = Mid(__Podmiot_Nazwa_Wartosc, 51, 50)
                rKontrahent.Nazwa3 = Mid(__Podmiot_Nazwa_Wartosc, 101, 50)
                ' An address setting of "BRAK" leaves that field unset; any other value is the
                ' row's column name for it.
                If __Podmiot_Ulica.Trim.ToUpper <> "BRAK" Then rKontrahent.Adres.Ulica = wiersz(__Podmiot_Ulica) & ""
                If __Podmiot_Kod_Pocztowy.Trim.ToUpper <> "BRAK" Then rKontrahent.Adres.KodPocztowyZKreska = wiersz(__Podmiot_Kod_Pocztowy) & ""
                If __Podmiot_Miasto.Trim.ToUpper <> "BRAK" Then
                    rKontrahent.Adres.Miasto = wiersz(__Podmiot_Miasto) & ""
                    rKontrahent.Adres.Poczta = wiersz(__Podmiot_Miasto) & ""
                End If
                If __Podmiot_Kraj.Trim.ToUpper <> "BRAK" Then rKontrahent.Adres.Kraj = wiersz(__Podmiot_Kraj) & ""
                ' Persists the new contractor; nothing is written to the database before this
                ' call.
                sesja_KNT.Save()
                Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & __Podmiot_Wartosc & " , NIP: " & rNIP)

                ' The returned object is reloaded by the saved acronym, with quotes doubled. If
                ' that lookup throws, the Catch below replaces it with the fallback contractor.
                rKontrahent = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Replace(rKontrahent.Akronim, "'", "''") & "'")

            Catch ex As Exception
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & __Podmiot_Wartosc & " , NIP: " & rNIP & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Błąd dodawania kontrahenta: " & __Podmiot_Wartosc & " , NIP: " & rNIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)

                ' Any error while creating or reloading falls back to the shared unspecified
                ' contractor. Errors raised by the fallback itself leave Dodaj_KNT unhandled.
                rKontrahent = Uzyj_KNT_Nieokreslony(rKontrahent, wiersz)
            End Try
        Else
            Form_Status_Dodaj_Opis("#PBrak kontrahenta: " & __Podmiot_Wartosc & " , NIP: " & rNIP & ",|" & "a nie zaznaczono zakładania kontrahentów!" & "|Użyję kontrahenta: !NIEOKREŚLONY!")
            Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Brak kontrahenta: " & __Podmiot_Wartosc & " , NIP: " & rNIP & ",|" & "a nie zaznaczono zakładania kontrahentów!" & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)

            ' With creation switched off the row still gets a contractor, namely the shared
            ' unspecified one.
            rKontrahent = Uzyj_KNT_Nieokreslony(rKontrahent, wiersz)
        End If
        Return rKontrahent
    End Function

    ''' <summary>
    ''' Loads the contractor with code !NIEOKREŚLONY! in a new session and overwrites its country,
    ''' NIP, name and address in memory with this row's data. The incoming rKontrahent value is not
    ''' used.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent As Kontrahent, ByVal wiersz As DataRow) As Kontrahent
        sesja_KNT = JK_OPT_Login.CreateSession

        ' There is no Try here, so if the fixed contractor does not exist the exception reaches
        ' the caller.
        rKontrahent = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

        ' If __Nip_ISO is empty, KrajISO stays "".
        rKontrahent.KrajISO = __Nip_ISO
        ' As in Dodaj_KNT: "@DE" is a fixed code, any other value names the column with the code.
        If Mid(__Nip_ISO, 1, 1) = "@" Then
            rKontrahent.KrajISO = Mid(__Nip_ISO, 2)
        ElseIf __Nip_ISO.Trim <> "" Then
            rKontrahent.KrajISO = (wiersz(__Nip_ISO) & "").Trim.ToUpper
        End If

        ' Same normalisation as Dodaj_KNT except for upper-casing.
        rKontrahent.NipE = (wiersz(__Nip) & "").Replace(" ", "").Replace("-", "").Trim
        ' Same 50/50/50 name split as in Dodaj_KNT.
        rKontrahent.Nazwa1 = Mid(__Podmiot_Nazwa_Wartosc, 1, 50)
        rKontrahent.Nazwa2 = Mid(__Podmiot_Nazwa_Wartosc, 51, 50)
        rKontrahent.Nazwa3 = Mid(__Podmiot_Nazwa_Wartosc, 101, 50)
        If __Podmiot_Ulica.Trim.ToUpper <> "BRAK" Then rKontrahent.Adres.Ulica = wiersz(__Podmiot_Ulica) & ""
        If __Podmiot_Kod_Pocztowy.Trim.ToUpper <> "BRAK" Then rKontrahent.Adres.KodPocztowyZKreska = wiersz(__Podmiot_Kod_Pocztowy) & ""
        If __Podmiot_Miasto.Trim.ToUpper <> "BRAK" Then
            rKontrahent.Adres.Miasto = wiersz(__Podmiot_Miasto) & ""
            rKontrahent.Adres.Poczta = wiersz(__Podmiot_Miasto) & ""
        End If
        If __Podmiot_Kraj.Trim.ToUpper <> "BRAK" Then rKontrahent.Adres.Kraj = wiersz(__Podmiot_Kraj) & ""
        ' No Save is called, so the changes live only on the returned object.
        Return rKontrahent
    End Function

    ''' <summary>
    ''' Finds the contractor for a row in the shared JK_OPT_Sesja session. Form options choose one
    ''' of three search orders, and each ends in Dodaj_KNT when nothing is found. A failed Item
    ''' lookup throws, and that exception is what moves control to the next step.
    ''' </summary>
    Public Function Oddaj_KNT(ByVal wiersz As DataRow) As Kontrahent
        Oddaj_KNT = Nothing

        Dim rKontrahent As Kontrahent = New KontrahentClass
        rKontrahent = Nothing

        ' Not upper-cased, so the Knt_Nip filter uses the case written in the row.
        Dim rNIP As String = (wiersz(__Nip) & "").Replace(" ", "").Replace("-", "").Trim

        ' Acronym-first mode: acronym, then NIP if present, then creation.
        If Form1.RadioButton_Po_Akronimie.Checked Then
            'Szukamy podmiotu po Akronimie
            Try
                ' The acronym is trimmed and its quotes doubled before being placed in the Knt_Kod
                ' filter.
                rKontrahent = JK_OPT_Sesja.createObject("CDN.Kontrahenci").Item("Knt_Kod='" & __Podmiot_Wartosc.Trim.Replace("'", "''") & "'")
            Catch ex As Exception
                Try
                    If rNIP <> "" Then
                        Form_Status_Dodaj_Opis("#PNie znalazłem po akronimie, szukam kontrahenta po NIP-ie: " & __Podmiot_Wartosc & " , NIP: " & rNIP)
                        Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Nie znalazłem po akronimie, szukam kontrahenta po NIP-ie: " & __Podmiot_Wartosc & " , NIP: " & rNIP, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                        'Szukamy podmiotu po NIP-ie
                        rKontrahent = JK_OPT_Sesja.createObject("CDN.Kontrahenci").Item("Knt_Nip='" & rNIP.Replace("'", "''") & "'")
                    Else
                        Form_Status_Dodaj_Opis("#PNie znalazłem po akronimie, NIP jest pusty, zakładam nowego kontrahenta...")
                        Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Nie znalazłem po akronimie, NIP jest pusty, zakładam nowego kontrahenta...", _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                        ' No NIP to try, so creation follows the failed acronym search directly.
                        rKontrahent = Dodaj_KNT(wiersz)
                    End If
                Catch ex2 As Exception
                    Form_Status_Dodaj_Opis("#PNie znalazłem kontrahenta po NIP-ie ani po akronimie, zakładam nowego kontrahenta...")
                    Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Nie znalazłem kontrahenta po NIP-ie ani po akronimie, zakładam nowego kontrahenta...", _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                    ' Reached when the NIP lookup throws. An exception from Dodaj_KNT itself is
                    ' not caught here.
                    rKontrahent = Dodaj_KNT(wiersz)
                End Try
            End Try

        ElseIf Not Form1.CheckBox_Tylko_Po_Nipie.Checked Then
            'Szukamy podmiotu po Akronimie i NIP-ie
            Try
                ' Mixed mode: search by NIP when one is present, otherwise by acronym.
                If rNIP <> "" Then
                    'Szukamy podmiotu po NIP-ie
                    rKontrahent = JK_OPT_Sesja.createObject("CDN.Kontrahenci").Item("Knt_Nip='" & rNIP.Replace("'", "''") & "'")
                Else
                    Form_Status_Dodaj_Opis("#PNIP jest pusty, szukam kontrahenta po akronimie: " & __Podmiot_Wartosc & " , NIP: " & rNIP)
                    Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "NIP jest pusty, szukam kontrahenta po akronimie: " & __Podmiot_Wartosc & " , NIP: " & rNIP, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                    'Szukamy podmiotu po Akronimie
                    rKontrahent = JK_OPT_Sesja.createObject("CDN.Kontrahenci").Item("Knt_Kod='" & __Podmiot_Wartosc.Trim.Replace("'", "''") & "'")
                End If
            Catch ex As Exception
                ' Every failure in the block above leads to an acronym search, so an empty NIP
                ' means the same acronym lookup runs a second time.
                Try
                    Form_Status_Dodaj_Opis("#PNie znalazłem po NIP-ie, szukam kontrahenta po akronimie: " & __Podmiot_Wartosc & " , NIP: " & rNIP)
                    Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Nie znalazłem po NIP-ie, szukam kontrahenta po akronimie: " & __Podmiot_Wartosc & " , NIP: " & rNIP, _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                    'Szukamy podmiotu po Akronimie
                    rKontrahent = JK_OPT_Sesja.createObject("CDN.Kontrahenci").Item("Knt_Kod='" & __Podmiot_Wartosc.Trim.Replace("'", "''") & "'")
                Catch ex2 As Exception
                    Form_Status_Dodaj_Opis("#PNie znalazłem kontrahenta po NIP-ie ani po akronimie, zakładam nowego kontrahenta...")
                    Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Nie znalazłem kontrahenta po NIP-ie ani po akronimie, zakładam nowego kontrahenta...", _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                    ' Both searches failed, so a new contractor is attempted.
                    rKontrahent = Dodaj_KNT(wiersz)
                End Try
            End Try

        Else
            'Szukamy podmiotu po NIP-ie
            Try
                ' NIP-only mode: the acronym is never searched, and an empty NIP goes straight to
                ' creation.
                If rNIP <> "" Then
                    'Szukamy podmiotu po NIP-ie
                    rKontrahent = JK_OPT_Sesja.createObject("CDN.Kontrahenci").Item("Knt_Nip='" & rNIP.Replace("'", "''") & "'")
                Else
                    Form_Status_Dodaj_Opis("#PNie znalazłem kontrahenta po NIP-ie , zakładam nowego kontrahenta...")
                    Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Nie znalazłem kontrahenta po NIP-ie , zakładam nowego kontrahenta...", _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                    rKontrahent = Dodaj_KNT(wiersz)
                End If
            Catch ex As Exception
                ' A NIP lookup that throws also leads straight to creation.
                Form_Status_Dodaj_Opis("#PNie znalazłem kontrahenta po NIP-ie , zakładam nowego kontrahenta...")
                Form_StatusTree_Opis_AddNew(_TN_Status.Ostrzeżenie, "Nie znalazłem kontrahenta po NIP-ie , zakładam nowego kontrahenta...", _TN_Poziom.Poziom_4, , _TN_Image.Ostrzeżenie, , _Tlo.Ostrzeżenie)
                rKontrahent = Dodaj_KNT(wiersz)
            End Try
        End If

        ' The result comes from JK_OPT_Sesja when found, or from sesja_KNT when created or
        ' replaced by the fallback.
        Return rKontrahent
    End Function
End Module
