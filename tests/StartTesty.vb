Imports Microsoft.Win32

'-----------------------------------------------------------------------
' Start: okno główne "Import VAT" (Form1_Load) i kontrola ustawień
'-----------------------------------------------------------------------
Public Class StartTesty
    Inherits Test_Bazowy

    <Fact>
    Public Sub Start_okno_glowne_z_kursami_z_hosta()
        Dim f = Okno()
        Assert.Equal("Import VAT", f.Text)
        ' The rate list is the combo's DataTable source, loaded from the host database. Names are
        ' compared in row order.
        Dim kursy = CType(f.ComboBox_Waluta.DataSource, DataTable).AsEnumerable.Select(Function(r) r("WKu_Nazwa").ToString)
        Assert.Equal({"[NBP] Średni kurs NBP", "[SPRZ] Kurs sprzedaży"}, kursy)
        Assert.Equal("NBP", f.ComboBox_Waluta.SelectedValue)
        Assert.Equal("Sprzedaż", f.ComboBox1.Text)
        Assert.True(f.Button_Wczytaj.Enabled)
        Assert.Null(f.SS_Dolny.Items("Konfig2"))            'licencja 0: bez konfiguracji baz
    End Sub

    <Fact>
    Public Sub Przycisk_konfiguracji_powyzej_wersji_1()
        ' Version 2 is enough for the Konfig2 item to appear.
        Assert.NotNull(Okno(2).SS_Dolny.Items("Konfig2"))
    End Sub

    <Fact>
    Public Sub Brak_ustawienia_blad_w_logu_i_bez_otwierania_pliku()
        ' Deletes one value after the base constructor has written values.xml, so Form1_Load finds
        ' a setting missing. The test expects the Wczytaj button disabled and the error in today's
        ' log.
        Registry.CurrentUser.OpenSubKey("Software\JK\JK_ImportVAT3", True).DeleteValue("Waluta")
        Dim f = Okno()
        Assert.False(f.Button_Wczytaj.Enabled)
        Assert.Contains("Błąd w zapisie konfiguracji pola: Wczytaj_Zmienne_Publiczne", Log())
    End Sub

End Class
