'-----------------------------------------------------------------------
' "Rozpocznij import" i jego opcje, przez stand-in hosta (za bramką licencji hosta:
' logowanie jak przycisk, potem Dodaj_Vat)
'-----------------------------------------------------------------------
Public Class ImportTesty
    Inherits Test_Bazowy

    ''' <summary>
    ''' Sale sheet header: contractor, address, number, dates, payment term and form, net and VAT
    ''' for rates 23 and 8, and a GTU code.
    ''' </summary>
    Public Shared ReadOnly Naglowek As Object() = {"Kontrahent", "Nazwa", "NIP", "Ulica", "Kod pocztowy", "Miasto", "Numer", "Data wystawienia", "Data sprzedaży", "Termin", "Forma płatności", "Netto 23", "VAT 23", "Netto 8", "VAT 8", "GTU"}

    Public Shared Function Sprzedaz() As String
        ' FV/1 spans two rows, one per rate, and BETA's NIP is written without dashes. GAMMA's NIP
        ' is the one the tests treat as invalid, and only BETA has a GTU code, "12".
        Return Xlsx("Arkusz1", Naglowek,
            {"ALFA", "Alfa Sp. z o.o.", "526-025-02-74", "ul. Prosta 1", "00-850", "Warszawa", "FV/1", #1/15/2024#, #1/15/2024#, #1/29/2024#, "przelew", 1000, 230, 0, 0, ""},
            {"ALFA", "Alfa Sp. z o.o.", "526-025-02-74", "ul. Prosta 1", "00-850", "Warszawa", "FV/1", #1/15/2024#, #1/15/2024#, #1/29/2024#, "przelew", 0, 0, 100, 8, ""},
            {"BETA", "Beta S.A.", "7740001454", "ul. Długa 5", "09-411", "Płock", "FV/2", #1/16/2024#, #1/16/2024#, #1/30/2024#, "gotówka", 500, 115, 0, 0, "12"},
            {"GAMMA", "Gamma Jan Nowak", "1234567890", "ul. Krótka 2", "30-001", "Kraków", "FV/3", #1/17/2024#, #1/17/2024#, #1/31/2024#, "przelew", 200, 46, 0, 0, ""})
    End Function

    ''' <summary>Arkusze testów zasad mają tylko swoje kolumny: pozostałe ustawienia "BRAK"</summary>
    Private Shared Sub Tylko_Kolumny_Podstawowe(ParamArray ustawienia() As String)
        ' Columns these sheets lack are switched off with BRAK, and the contractor name is read
        ' from Kontrahent. The arguments are then applied as name, value pairs, so their count
        ' must be even or ustawienia(i + 1) is out of range.
        For Each n In {"Podmiot_Ulica", "Podmiot_Kod_Pocztowy", "Podmiot_Miasto", "Termin_Data", "Forma_Platnosci", "JPK_V7_GTU", "NETTOWal_8", "VATWal_8"}
            JK_Rejestry.Rejestr_Zapisz(n, "BRAK", False)
        Next
        JK_Rejestry.Rejestr_Zapisz("Podmiot_Nazwa", "Kontrahent", False)
        For i = 0 To ustawienia.Length - 1 Step 2
            JK_Rejestry.Rejestr_Zapisz(ustawienia(i), ustawienia(i + 1), False)
        Next
    End Sub

    Private Shared Function Jedna(zapytanie As String, ParamArray p() As Object) As Object
        ' Returns the first cell of the first row; an empty result throws on Rows(0).
        Return Sql(zapytanie, p).Rows(0)(0)
    End Function

    <Fact>
    Public Sub Import_sprzedazy_z_kontrahentami()
        Dim f = Okno()
        Wczytaj(f, Sprzedaz(), "Arkusz1$")
        Importuj(f)

        ' VaN_Typ 2 with register Sprzedaż is the sale register; the four rows give three records.
        Assert.Equal("FV/1 FV/2 FV/3", String.Join(" ", Sql("select VaN_Dokument from cdn.VatNag where VaN_Typ = 2 and VaN_Rejestr = 'Sprzedaż' order by VaN_Lp").AsEnumerable.Select(Function(r) r(0))))
        'dwa wiersze jednego dokumentu: jeden zapis, dwie pozycje; kontrahent znaleziony po NIP-ie
        Assert.Equal("23:1000,00:230,00 8:100,00:8,00", String.Join(" ", Sql("select VaT_Stawka, VaT_Netto, VaT_VAT from cdn.VatTab t join cdn.VatNag n on VaN_VaNID = VaT_VaNID where VaN_Dokument = 'FV/1' order by VaT_Stawka desc").AsEnumerable.Select(Function(r) CDbl(r(0)) & ":" & r(1) & ":" & r(2))))
        Assert.Equal(2, Jedna("select VaN_PodID from cdn.VatNag where VaN_Dokument = 'FV/1'"))
        ' The record date is 15 Jan (the issue and sale date in the row), and the due date of 29
        ' Jan comes from Termin.
        Assert.Equal(#1/15/2024#, Jedna("select VaN_DataZap from cdn.VatNag where VaN_Dokument = 'FV/1'"))
        Assert.Equal(#1/29/2024#, Jedna("select VaN_Termin from cdn.VatNag where VaN_Dokument = 'FV/1'"))
        'nowy kontrahent (akronim = NIP), forma płatności, kod GTU z dopełnieniem
        Assert.Equal("Beta S.A.", Jedna("select Knt_Nazwa1 from cdn.Kontrahenci k join cdn.VatNag n on VaN_PodID = Knt_KntId where VaN_Dokument = 'FV/2' and Knt_Kod = '7740001454'"))
        Assert.Equal("gotówka", Jedna("select FPl_Nazwa from cdn.FormyPlatnosci join cdn.VatNag on VaN_FPlId = FPl_FPlId where VaN_Dokument = 'FV/2'"))
        Assert.Equal("GTU_12", Jedna("select VKJ_Kod from cdn.VatKodyJPK join cdn.VatNag on VaN_VaNID = VKJ_VaNID where VaN_Dokument = 'FV/2'"))
        'błędny NIP: !NIEOKREŚLONY! z danymi z wiersza na zapisie
        Assert.Equal("1 Gamma Jan Nowak 1234567890 Kraków", String.Join(" ", Sql("select VaN_PodID, VaN_PodNazwa1, VaN_PodNipE, VaN_PodMiasto from cdn.VatNag where VaN_Dokument = 'FV/3'").Rows(0).ItemArray))
        ' Three contractors in total: IDs 1 and 2 seen above, plus the BETA made by this import;
        ' GAMMA adds none.
        Assert.Equal(3, Jedna("select count(*) from cdn.Kontrahenci"))
        'okno statusu: linia zapisu na zielono, bez prefiksu
        Dim linia = Module_Form_Status.Form_Status_Okno.Lista.Items.Cast(Of ListViewItem).First(Function(x) x.Text.Contains("Zapisano dokument - (FV/1)"))
        Assert.Equal(Drawing.Color.Green, linia.ForeColor)
        ' The saving line for FV/3 is logged too, even though its contractor was invalid.
        Assert.Contains("Zapisano dokument - (FV/3)", Log())
    End Sub

    <Fact>
    Public Sub Ten_sam_arkusz_ponownie_duplikaty_bez_zapisu()
        Dim f = Okno()
        Dim plik = Sprzedaz()
        Wczytaj(f, plik, "Arkusz1$")
        Importuj(f)
        ' Second pass over the same file: no new record is added, three remain in all, and the log
        ' names each clashing record by its VAT register Lp.
        Wczytaj(f, plik, "Arkusz1$")
        Importuj(f)
        Assert.Equal(3, Jedna("select count(*) from cdn.VatNag"))
        Assert.Contains("duplikacja z dokumentem(ami): Lp VAT2: 1 dokument: FV/1", Log())
        Assert.Contains("duplikacja z dokumentem(ami): Lp VAT2: 3 dokument: FV/3", Log())
    End Sub

    ''' <summary>Zapis co kilka dokumentów: duplikat nie trafia do bazy i nie gubi reszty partii</summary>
    <Theory>
    <InlineData("2", "FV/1 FV/4 FV/5 FV/2 FV/6", "FV/1 FV/2 FV/3 FV/4 FV/5 FV/6")>
    <InlineData("3", "FV/1 FV/4 FV/2 FV/5 FV/1", "FV/1 FV/2 FV/3 FV/4 FV/5")>
    Public Sub Zapis_partiami_z_duplikatami(co_ile As String, numery As String, zapisane As String)
        Dim f = Okno()
        Wczytaj(f, Sprzedaz(), "Arkusz1$")
        Importuj(f)
        ' Set after the first import, so FV/1 to FV/3 are already stored and count as duplicates
        ' in the batched run.
        JK_Rejestry.Rejestr_Zapisz("Co ile dokumentów zapisywać do bazy", co_ile, False)
        'kolejność wierszy jak w arkuszu: sortowanie po dacie operacji
        JK_Rejestry.Rejestr_Zapisz("Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK", "3", False)
        ' A sale date of 1 Feb plus the row's index keeps sheet order under sort mode 3. FV/2 rows
        ' carry BETA's data like the stored FV/2; the others carry ALFA's.
        Dim wiersze = numery.Split(" "c).Select(Function(n, i) If(n = "FV/2",
            New Object() {"BETA", "Beta S.A.", "7740001454", "", "", "", n, #1/16/2024#, #2/1/2024#.AddDays(i), #1/30/2024#, "gotówka", 500, 115, 0, 0, ""},
            New Object() {"ALFA", "Alfa Sp. z o.o.", "526-025-02-74", "", "", "", n, #1/15/2024#, #2/1/2024#.AddDays(i), #1/29/2024#, "przelew", 1000, 230, 0, 0, ""}))
        Wczytaj(f, Xlsx("Arkusz1", {Naglowek}.Concat(wiersze).ToArray), "Arkusz1$")
        Importuj(f)
        ' Batch size 2 gives [FV/1 FV/4] [FV/5 FV/2] [FV/6]: FV/1 and FV/2 add nothing, and FV/4,
        ' FV/5 and FV/6 are still saved. Batch size 3 gives [FV/1 FV/4 FV/2] [FV/5 FV/1]: FV/1
        ' appears twice in the sheet yet still ends as a single record.
        Assert.Equal(zapisane, Jedna("select string_agg(VaN_Dokument, ' ' order by VaN_Dokument) from cdn.VatNag"))
    End Sub

    <Fact>
    Public Sub Import_zakupu_stala_data_rodzaj_zakupu_i_odliczenia()
        Tylko_Kolumny_Podstawowe("Rodzaj_zakupu", "Rodzaj", "ODLICZENIA_VAT", "Odliczenia")
        Dim f = Okno()
        Dim plik = Xlsx("Zakup", {"Kontrahent", "Nazwa", "NIP", "Numer", "Data wystawienia", "Data sprzedaży", "Netto 23", "VAT 23", "Rodzaj", "Odliczenia"},
            {"ALFA", "Alfa", "5260250274", "FZ/7", #1/10/2024#, #1/9/2024#, 300, 69, "TOW", "TAK"},
            {"ALFA", "Alfa", "5260250274", "FZ/7", #1/10/2024#, #1/9/2024#, 50, 11.5, "USŁ", "WARUNKOWO"})
        Odpowiedzi.Plik(f.OpenFileDialog1) = plik
        f.Button_Wczytaj.PerformClick()
        f.ComboBox1.Text = "Zakup"
        Assert.True(f.CheckBox2.Enabled)
        ' The fixed receipt date is offered only for purchase, and its picker works only once the
        ' box is ticked.
        f.CheckBox2.Checked = True
        Assert.True(f.DateTimePicker1.Enabled)
        f.DateTimePicker1.Value = #2/1/2024#
        f.CheckBox_Excel.Checked = True
        f.ComboBox_Arkusz.Text = "Zakup$"
        f.Button_WczytajArkusz.PerformClick()
        Importuj(f)

        ' Type 1 is purchase. The record date is the fixed 1 Feb, and the operation date is 9 Jan
        ' from Data sprzedaży, not the 10 Jan issue date.
        Assert.Equal("1 Zakup 2024-02-01 2024-01-09", String.Join(" ", Sql("select VaN_Typ, VaN_Rejestr, to_char(VaN_DataZap, 'YYYY-MM-DD'), to_char(VaN_DataOpe, 'YYYY-MM-DD') from cdn.VatNag").Rows(0).ItemArray))
        ' Purchase kind TOW is stored as 1 and USŁ as 4; deduction TAK is stored as 1 and
        ' WARUNKOWO as 2.
        Assert.Equal("300,00:1:1 50,00:4:2", String.Join(" ", Sql("select VaT_Netto, VaT_RodzajZakupu, VaT_Odliczenia from cdn.VatTab order by VaT_Netto desc").AsEnumerable.Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))))

        f.ComboBox1.Text = "Sprzedaż"           'stała data wpływu tylko dla zakupu; wczytane wiersze innego rodzaju
        Assert.False(f.CheckBox2.Enabled Or f.CheckBox2.Checked Or f.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Zasady_pozycji_stawka_z_kolumny_NP_i_ZW()
        ' The rate-23 columns are switched off in favour of one net column, one VAT column and one
        ' rate column.
        Tylko_Kolumny_Podstawowe("NETTOWal_23", "BRAK", "VATWal_23", "BRAK", "NETTOWal", "Netto", "VATWal", "VAT", "STAWKA_VAT", "Stawka")
        Dim f = Okno()
        Wczytaj(f, Xlsx("Arkusz1", {"Kontrahent", "NIP", "Numer", "Data wystawienia", "Data sprzedaży", "Netto", "VAT", "Stawka"},
            {"ALFA", "5260250274", "A/1", #1/2/2024#, #1/2/2024#, 100, 23, "0.23"},
            {"ALFA", "5260250274", "A/2", #1/2/2024#, #1/2/2024#, 100, 8, "8%"},
            {"ALFA", "5260250274", "A/3", #1/2/2024#, #1/2/2024#, 100, 0, "NP"},
            {"ALFA", "5260250274", "A/4", #1/2/2024#, #1/2/2024#, 100, 0, "ZW"},
            {"ALFA", "5260250274", "A/5", #1/2/2024#, #1/2/2024#, -100, -23, "23%"}), "Arkusz1$")
        Importuj(f)
        'bez kolumny korekty: ujemna suma netto pozycji oznacza korektę
        Assert.Equal("A/5", Jedna("select string_agg(VaN_Dokument, ' ') from cdn.VatNag where VaN_Korekta = 1"))
        ' Rate texts "0.23" and "23%" give 23 and "8%" gives 8, all with flag 2. NP gives rate 0
        ' with flag 4, and ZW gives rate 0 with flag 1.
        Assert.Equal("A/1:23:2 A/2:8:2 A/3:0:4 A/4:0:1 A/5:23:2", String.Join(" ", Sql("select VaN_Dokument, VaT_Stawka, VaT_Flaga from cdn.VatTab join cdn.VatNag on VaN_VaNID = VaT_VaNID order by VaN_Dokument").AsEnumerable.Select(Function(r) r(0) & ":" & CDbl(r(1)) & ":" & r(2))))
    End Sub

    <Fact>
    Public Sub Stale_wartosci_rozliczenie_i_stawka_NP()
        ' Values starting with @ are taken as constants rather than column names, so the record
        ' gets eksport/import, stored as VaN_Export 1, and rate NP.
        Tylko_Kolumny_Podstawowe("Sposob_rozliczenia", "@eksport/import", "STAWKA_VAT", "@NP", "NETTOWal_23", "BRAK", "VATWal_23", "BRAK", "NETTOWal_0", "Netto", "NETTOWal_NP", "Netto")
        Dim f = Okno()
        Wczytaj(f, Xlsx("Arkusz1", {"Kontrahent", "NIP", "Numer", "Data wystawienia", "Data sprzedaży", "Netto"},
            {"ALFA", "5260250274", "C/1", #1/2/2024#, #1/2/2024#, 100}), "Arkusz1$")
        Importuj(f)
        Assert.Equal(1, Jedna("select VaN_Export from cdn.VatNag"))
        'pozycja stawki 0 ze stałą stawką NP bierze kwotę z kolumny NP, jak pozycja NP
        Assert.Equal("0:4:100,00 0:4:100,00", String.Join(" ", Sql("select VaT_Stawka, VaT_Flaga, VaT_Netto from cdn.VatTab").AsEnumerable.Select(Function(r) CDbl(r(0)) & ":" & r(1) & ":" & r(2))))
    End Sub

    <Fact>
    Public Sub Kontrahent_NIEOKRESLONY_z_biezacego_logowania_z_jednym_adresem()
        Dim f = Okno()
        JK_Module_Optima.JK_CDN_LogowanieAutomatyczne("KH", f.ComboBox_Bazy_Wielofirmowosc)
        JK_Module_Optima.JK_OPT_Uzyj_KNT_Nieokreslony(False, "", "", "Alfa", "00-850", "Warszawa", "ul. Prosta 1")
        ' With True, the single address text goes whole into Dodatkowe, leaving street and town
        ' empty, as the assert checks.
        Dim k = JK_Module_Optima.JK_OPT_Uzyj_KNT_Nieokreslony(True, "Płock, ul. Długa 5", "", "Beta", "", "", "")
        Assert.Equal("||Płock, ul. Długa 5", k.Adres.Ulica & "|" & k.Adres.Miasto & "|" & k.Adres.Dodatkowe)
        ' Logging in again must yield a different object, so the result is not kept across logins.
        JK_Module_Optima.JK_CDN_LogowanieAutomatyczne("KH", f.ComboBox_Bazy_Wielofirmowosc)
        Assert.NotSame(k, JK_Module_Optima.JK_OPT_Uzyj_KNT_Nieokreslony(False, "", "", "Gamma", "", "", ""))
    End Sub

    <Fact>
    Public Sub Zasady_naglowka_rozliczenie_platnosc_korekta_GTU()
        ' Mappings are source#target pairs joined by ';': WDT becomes Z obszaru UE and blik
        ' becomes gotówka. Korekta_Numer reads the Do column.
        Tylko_Kolumny_Podstawowe("Sposob_rozliczenia", "Rozliczenie", "Sposob_rozliczenia_Mapowanie", "WDT#Z obszaru UE", "Forma_Platnosci", "Forma płatności",
            "Forma_Platnosci_Mapowanie", "przelew#przelew;czek#czek;blik#gotówka", "Korekta", "Korekta", "Korekta_Numer", "Do", "JPK_V7_GTU", "GTU", "Termin_Data", "Termin")
        Dim f = Okno()
        Wczytaj(f, Xlsx("Arkusz1", {"Kontrahent", "NIP", "Numer", "Data wystawienia", "Data sprzedaży", "Termin", "Netto 23", "VAT 23", "Forma płatności", "Rozliczenie", "Korekta", "Do", "GTU"},
            {"ALFA", "5260250274", "B/1", #1/2/2024#, #1/2/2024#, #1/9/2024#, 100, 23, "przelew", "krajowa", "NIE", "", "1;GTU_12"},
            {"ALFA", "5260250274", "B/2", #1/2/2024#, #1/2/2024#, #1/9/2024#, 100, 23, "karta", "eksport/import", "TAK", "B/1", ""},
            {"ALFA", "5260250274", "B/3", #1/2/2024#, #1/2/2024#, #1/9/2024#, -100, -23, "czek", "wdt", "1", "", ""},
            {"ALFA", "5260250274", "B/4", #1/2/2024#, #1/2/2024#, #1/9/2024#, 100, 23, "blik", "krajowa", "NIE", "", ""}), "Arkusz1$")
        ' Expected below: krajowa gives 0, eksport/import 1 and wdt 3. B/2 becomes a correction of
        ' B/1 through its number. B/3 says 1 and has negative amounts yet stays 0, having no
        ' number. karta and czek are both logged and stored as przelew.
        Importuj(f)
        'numer korekty, gdy jest kolumna, rozstrzyga o fladze korekty; forma płatności z mapowania
        Assert.Equal("B/1:0:przelew:0: B/2:1:przelew:1:B/1 B/3:3:przelew:0: B/4:0:gotówka:0:", String.Join(" ", Sql("select VaN_Dokument, VaN_Export, FPl_Nazwa, VaN_Korekta, VaN_KorektaDo from cdn.VatNag join cdn.FormyPlatnosci on VaN_FPlId = FPl_FPlId order by VaN_Dokument").AsEnumerable.Select(Function(r) String.Join(":", r.ItemArray))))
        ' "1;GTU_12" on B/1 splits into two codes, and the bare 1 is padded to GTU_01.
        Assert.Equal("GTU_01 GTU_12", String.Join(" ", Sql("select VKJ_Kod from cdn.VatKodyJPK order by VKJ_Kod").AsEnumerable.Select(Function(r) r(0))))
        Assert.Contains("Błędna forma płatności (nie ustawiono mapowania) użyję PRZELEW zamiast: karta", Log())
        Assert.Contains("Błędna forma płatności (nie ustawiono mapowania) użyję PRZELEW zamiast: czek", Log())
    End Sub

    <Theory>
    <InlineData(False, "EUR:PLN:NBP:0,0000")>
    <InlineData(True, "EUR:PLN:<-->:4,3215")>
    Public Sub Waluta_obca_typ_kursu_i_VAT_w_PLN(kurs_reczny As Boolean, oczekiwane As String)
        Tylko_Kolumny_Podstawowe("Waluta", "Waluta", "PLATNOSC_VAT_W_PLN", "VAT w PLN", "KursL", "Kurs")
        Dim f = Okno()
        f.CheckBox_Kurs_Reczny.Checked = kurs_reczny
        ' The currency choice is disabled while the rate is typed by hand.
        Assert.Equal(Not kurs_reczny, f.ComboBox_Waluta.Enabled)
        Wczytaj(f, Xlsx("Arkusz1", {"Kontrahent", "NIP", "Numer", "Data wystawienia", "Data sprzedaży", "Netto 23", "VAT 23", "Waluta", "VAT w PLN", "Kurs"},
            {"ALFA", "5260250274", "E/1", #1/2/2024#, #1/2/2024#, 100, 23, "EUR", "TAK", 4.3215}), "Arkusz1$")
        Importuj(f)
        ' With a hand-typed rate, the rate type is <--> and the rate is the sheet's 4.3215;
        ' otherwise it is NBP with rate 0. VAT stays in PLN in both cases.
        Assert.Equal(oczekiwane, String.Join(":", Sql("select VaN_Waluta, VaN_WalutaDoVAT, WKu_Symbol, VaN_KursL from cdn.VatNag join cdn.WalKursy on VaN_WKuID = WKu_WKuID").Rows(0).ItemArray))
    End Sub

    <Theory>
    <InlineData("NIP", "BETA 1132191233")>
    <InlineData("NIP+akronim", "BETA ALFA")>
    <InlineData("akronim+NIP", "ALFA ALFA")>
    Public Sub Identyfikacja_kontrahenta(tryb As String, kontrahenci As String)
        Tylko_Kolumny_Podstawowe()
        ' BETA holds the NIP written in K/1's row, although that row's code is ALFA.
        Sql("insert into cdn.Kontrahenci (Knt_Kod, Knt_NipE, Knt_Nazwa1) values ('BETA', '7740001454', 'Beta S.A.')")
        Dim f = Okno()
        If tryb = "akronim+NIP" Then f.RadioButton_Po_Akronimie.Checked = True
        f.CheckBox_Tylko_Po_Nipie.Checked = (tryb = "NIP")
        Wczytaj(f, Xlsx("Arkusz1", {"Kontrahent", "NIP", "Numer", "Data wystawienia", "Data sprzedaży", "Netto 23", "VAT 23"},
            {"ALFA", "7740001454", "K/1", #1/2/2024#, #1/2/2024#, 100, 23},
            {"ALFA", "1132191233", "K/2", #1/2/2024#, #1/2/2024#, 100, 23}), "Arkusz1$")
        Importuj(f)
        ' NIP only: K/1 goes to BETA and K/2 to a contractor coded by its NIP. NIP, then code: K/2
        ' falls back to ALFA. Code first: both rows go to ALFA.
        Assert.Equal(kontrahenci, String.Join(" ", Sql("select Knt_Kod from cdn.VatNag join cdn.Kontrahenci on VaN_PodID = Knt_KntId order by VaN_Dokument").AsEnumerable.Select(Function(r) r(0))))
    End Sub

    <Fact>
    Public Sub Rozpocznij_import_konczy_sie_odmowa_serwera_licencji_hosta()
        Dim f = Okno()
        Wczytaj(f, Sprzedaz(), "Arkusz1$")
        ' Save is clicked directly rather than through Importuj, so the host's licence check
        ' refuses, HASPError is logged and nothing is written. PostgreSQL's count(*) is bigint,
        ' hence 0L.
        f.Button_Zapisz.PerformClick()
        Assert.Contains("HASPError", Log())
        Assert.Equal(0L, Jedna("select count(*) from cdn.VatNag"))
    End Sub

End Class
