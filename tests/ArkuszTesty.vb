'-----------------------------------------------------------------------
' "Otwórz plik XLS", "Używam programu MS Office Excel", "Wczytaj dane z arkusza"
'-----------------------------------------------------------------------
Public Class ArkuszTesty
    Inherits Test_Bazowy

    ''' <summary>
    ''' Header row of the sheets built in this class; Wiersz returns data rows in the same column
    ''' order.
    ''' </summary>
    Public Shared ReadOnly Naglowek As Object() = {"Kontrahent", "Nazwa", "NIP", "Numer", "Data wystawienia", "Data sprzedaży", "Netto 23", "VAT 23"}

    ''' <summary>
    ''' The company name gets the suffix, NIP stays empty, issue and sale date are the same and VAT
    ''' is 23% of net: netto 100 gives 23.
    ''' </summary>
    Public Shared Function Wiersz(kontrahent As String, numer As String, Optional data As Date = #1/15/2024#, Optional netto As Double = 100) As Object()
        Return {kontrahent, kontrahent & " Sp. z o.o.", "", numer, data, data, netto, netto * 0.23}
    End Function

    <Fact>
    Public Sub Arkusz_wybrany_w_wersji_demo_wczytuje_5_wierszy()
        Dim f = Okno()
        ' Seven data rows are written but 5 are expected after loading, which is the limit the
        ' test name gives for the demo version.
        Dim plik = Xlsx("Arkusz1", Naglowek, Wiersz("A", "FV/1"), Wiersz("A", "FV/2"), Wiersz("B", "FV/3"), Wiersz("C", "FV/4"), Wiersz("D", "FV/5"), Wiersz("E", "FV/6"), Wiersz("F", "FV/7"))
        Odpowiedzi.Plik(f.OpenFileDialog1) = plik
        f.Button_Wczytaj.PerformClick()
        ' Each sheet is listed with a trailing $, the form that GetSchema gives.
        Assert.Equal({"Arkusz1$"}, f.ComboBox_Arkusz.Items.Cast(Of String))
        Assert.True(f.CheckBox_Excel.Enabled And f.Button_WczytajArkusz.Enabled)
        Assert.False(f.ComboBox_Arkusz.Enabled)
        ' The sheet list becomes usable only once the Excel option is ticked.
        f.CheckBox_Excel.Checked = True
        Assert.True(f.ComboBox_Arkusz.Enabled)

        f.Button_WczytajArkusz.PerformClick()
        Assert.Equal(5, JK_ImportVAT3_Module._DataTable.Rows.Count)
        Assert.Equal("Wczytano rekordów: 5", Odpowiedzi.Teksty.Last)
        Assert.True(f.Button_Zapisz.Enabled)
        Assert.False(f.Button_WczytajArkusz.Enabled)
    End Sub

    <Fact>
    Public Sub Plik_ktorego_nie_mozna_otworzyc()
        Dim f = Okno()
        Dim plik = IO.Path.GetTempFileName()
        ' A text file that is not a workbook: opening fails, exactly one message is shown and the
        ' sheet controls stay disabled.
        IO.File.WriteAllText(plik, "to nie arkusz")
        Odpowiedzi.Plik(f.OpenFileDialog1) = plik
        f.Button_Wczytaj.PerformClick()
        Assert.StartsWith("Nie można otworzyć pliku:", Odpowiedzi.Teksty.Single)
        Assert.False(f.CheckBox_Excel.Enabled Or f.Button_WczytajArkusz.Enabled)
    End Sub

    <Fact>
    Public Sub Ustawienia_bazy_arkusz_z_konfiguracji_i_kolumny_ze_srednikiem()
        JK_Rejestry.Rejestr_Zapisz("Wybrane bazy", "DEMO", False)
        Dim f = Okno(2)
        Assert.Equal("DEMO;CDN_DEMO", f.ComboBox_Bazy_Wielofirmowosc.Text)
        For Each p In MyApp_Par_Dodatkowe.Par_Dodatkowe
            ' Writes one row per extra parameter for company DEMO, with the current setting as
            ' both its sale and its purchase value; the updates below then change single rows.
            Sql("insert into JK_ImportVAT3_KNF values ('DEMO', @p0, @p1, @p1, 0)", p.Opis, JK_Rejestry.Rejestr_Odczytaj(p.Opis))
        Next
        Sql("update JK_ImportVAT3_KNF set JK_ImportVAT3_KNF_Sprzedaz = 'Przychody', JK_ImportVAT3_KNF_Zakup = 'Koszty' where JK_ImportVAT3_KNF_Opis = 'Arkusz przychodowy'")
        Sql("update JK_ImportVAT3_KNF set JK_ImportVAT3_KNF_Sprzedaz = 'Przychody', JK_ImportVAT3_KNF_Zakup = 'Koszty' where JK_ImportVAT3_KNF_Opis = 'Arkusz kosztowy'")
        ' The sale number comes from two columns joined by ';': Seria "FV/" and Nr "001" give
        ' "FV/001", as checked below.
        Sql("update JK_ImportVAT3_KNF set JK_ImportVAT3_KNF_Sprzedaz = 'Seria;Nr' where JK_ImportVAT3_KNF_Opis = 'Numer dok przychody'")
        Sql("update JK_ImportVAT3_KNF set JK_ImportVAT3_KNF_Zakup = 'Numer obcy' where JK_ImportVAT3_KNF_Opis = 'Numer dok koszty'")
        Sql("update JK_ImportVAT3_KNF set JK_ImportVAT3_KNF_Zakup = 'Dostawca' where JK_ImportVAT3_KNF_Opis = 'Podmiot'")

        Wczytaj(f, Xlsx("Przychody", {"Kontrahent", "Seria", "Nr", "Data sprzedaży"}, {"A", "FV/", "001", #1/15/2024#}))
        Assert.Equal("FV/001", JK_ImportVAT3_Module._DataTable.Rows(0)(JK_ImportVAT3_Module.__Numer_Przy))
        Assert.True(f.Button_Zapisz.Enabled)

        Wczytaj(f, Xlsx("Koszty", {"Dostawca", "Numer obcy", "Data sprzedaży"}, {"X", "F/9", #1/15/2024#}, {"X", "F/8", #1/16/2024#}), rodzaj:="Zakup")
        ' The rows written as F/9, F/8 come back as F/8, F/9.
        Assert.Equal({"F/8", "F/9"}, JK_ImportVAT3_Module._DataTable.AsEnumerable.Select(Function(r) r("Numer obcy").ToString))
        Assert.True(f.Button_Zapisz.Enabled)
    End Sub

    <Theory>
    <InlineData("1", "FV/0 FV/1 FV/3 FV/2")>
    <InlineData("2", "FV/0 FV/1 FV/2 FV/3")>
    <InlineData("3", "FV/1 FV/2 FV/3 FV/0")>
    <InlineData("4", "FV/1 FV/3 FV/2 FV/0")>
    Public Sub Sortowanie_dokumentow(sortowanie As String, kolejnosc As String)
        ' Trace for the rows B FV/2 2 Jan, A FV/3 2 Jan, A FV/1 1 Jan and A FV/0 3 Jan. Mode 1
        ' sorts by contractor, then number, so A's FV/0 FV/1 FV/3 come before B's FV/2. Mode 3
        ' sorts by date first, so the 2 Jan tie puts FV/2 before FV/3. Mode 4 breaks that tie by
        ' contractor, so A's FV/3 comes first.
        JK_Rejestry.Rejestr_Zapisz("Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK", sortowanie, False)
        Dim f = Okno()
        Wczytaj(f, Xlsx("Arkusz1", Naglowek, Wiersz("B", "FV/2", #1/2/2024#), Wiersz("A", "FV/3", #1/2/2024#), Wiersz("A", "FV/1", #1/1/2024#), Wiersz("A", "FV/0", #1/3/2024#)), "Arkusz1$")
        Assert.Equal(kolejnosc, String.Join(" ", JK_ImportVAT3_Module._DataTable.AsEnumerable.Select(Function(r) r("Numer").ToString)))
    End Sub

    <Theory>
    <InlineData("1", "A B C")>
    <InlineData("2", "A B C")>
    <InlineData("3", "C B A")>
    <InlineData("4", "C B A")>
    Public Sub Sortowanie_bez_kolumny_numeru(sortowanie As String, kolejnosc As String)
        JK_Rejestry.Rejestr_Zapisz("Sortowanie dokumentów <1 - KNT+DOK, 2 - DOK+KNT, 3 - D.OPER+DOK+KNT, 4 - D.OPER+KNT+DOK", sortowanie, False)
        ' With no number column all three rows still load. Modes 1 and 2 then order by contractor
        ' (A B C), and modes 3 and 4 order by date: C (1 Jan), B, A (3 Jan).
        JK_Rejestry.Rejestr_Zapisz("Numer dok przychody", "BRAK", False)
        Dim f = Okno()
        Wczytaj(f, Xlsx("Arkusz1", Naglowek, Wiersz("B", "", #1/2/2024#), Wiersz("A", "", #1/3/2024#), Wiersz("C", "", #1/1/2024#)), "Arkusz1$")
        Assert.Equal("Wczytano rekordów: 3", Odpowiedzi.Teksty.Last)
        Assert.Equal(kolejnosc, String.Join(" ", JK_ImportVAT3_Module._DataTable.AsEnumerable.Select(Function(r) r("Kontrahent").ToString)))
    End Sub

    <Fact>
    Public Sub Kolumna_ktorej_nie_ma_w_arkuszu()
        ' The contractor column is set to a name the sheet lacks, so exactly one message about
        ' wrong settings is expected and saving stays off.
        JK_Rejestry.Rejestr_Zapisz("Podmiot", "Odbiorca", False)
        Dim f = Okno()
        Wczytaj(f, Xlsx("Arkusz1", Naglowek, Wiersz("A", "FV/1")), "Arkusz1$")
        Assert.Contains("Prawdopodobnie błędnie określono parametry w konfiguracji!", Odpowiedzi.Teksty.Single)
        Assert.False(f.Button_Zapisz.Enabled)
    End Sub

End Class
