Imports System.Reflection

'-----------------------------------------------------------------------
' Konfiguracja baz (Form2) - za bramką licencji: wersja ustawiona przez test
'-----------------------------------------------------------------------
Public Class KonfiguracjaTesty
    Inherits Test_Bazowy

    ''' <summary>
    ''' Sets the licence version to 2 before creating Form2, because the base constructor has just
    ''' reset it to 0. It then shows the form and pumps pending window messages once, so the grids
    ''' are populated before the test reads them.
    ''' </summary>
    Private Function Konfiguracja() As Form2
        Module_JK_Licencja._Licencja_WersjaNr = 2
        Dim f As New Form2
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' The tests select a database by setting CurrentCell to the DGV_Baza cell of a row. The
    ''' assertions that follow rely on this selection filling DGV_Ustawienia for that database.
    ''' </summary>
    Private Shared Sub Wybierz_Baze(f As Form2, wiersz As Integer)
        f.DGV.CurrentCell = f.DGV.Rows(wiersz).Cells("DGV_Baza")
    End Sub

    ''' <summary>
    ''' Returns the sale and purchase columns of the JK_ImportVAT3_KNF row for KNT 'DEMO' and the
    ''' given description, joined by a bar (for example "NIP|NIP dostawcy"). Rows(0) throws when no
    ''' such row exists, so a missing setting fails the test.
    ''' </summary>
    Private Shared Function Ustawienie(opis As String) As String
        Return String.Join("|", Sql("select JK_ImportVAT3_KNF_Sprzedaz, JK_ImportVAT3_KNF_Zakup from JK_ImportVAT3_KNF where JK_ImportVAT3_KNF_KNT = 'DEMO' and JK_ImportVAT3_KNF_Opis = @p0", opis).Rows(0).ItemArray)
    End Function

    ''' <summary>
    ''' Finds the settings grid row whose DGV_Ustawienia_Opis cell equals the description. First
    ''' throws when no row matches, instead of returning Nothing.
    ''' </summary>
    Private Shared Function Wiersz(f As Form2, opis As String) As DataGridViewRow
        Return f.DGV_Ustawienia.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("DGV_Ustawienia_Opis").Value = opis)
    End Function

    <Fact>
    Public Sub Wybrane_bazy_zapisane_zaznaczone_i_na_liscie_okna_glownego()
        ' The main window is opened at licence version 2 so the Konfig2 status strip item exists.
        ' Its database combo starts empty and must be filled only after the configuration window
        ' closes.
        Dim glowne = Okno(2)
        Assert.Equal(0, glowne.ComboBox_Bazy_Wielofirmowosc.Items.Count)
        ' The handler is registered before the click because Form2 opens modally, so PerformClick
        ' does not return until it closes. The responder's timer calls the handler on every tick
        ' while the window is visible and removes it once it returns True.
        Odpowiedzi.Okna(GetType(Form2)) =
            Function(o)
                Dim f = CType(o, Form2)
                ' Returning False keeps the handler registered, so the same checks are retried on
                ' the next timer tick.
                If f.DGV.Columns("DGV_Check_Lic").Visible Then Return False     'okno jeszcze się ładuje
                Assert.Equal({"DEMO", "FIRMA"}, f.DGV.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("DGV_Baza").Value.ToString))
                f.Button_CheckAll.PerformClick()
                Assert.True(f.DGV.Rows.Cast(Of DataGridViewRow).All(Function(r) r.Cells(0).Value = True))
                f.Button_unCheckAll.PerformClick()
                ' OnCellClick is protected, so it is invoked through reflection on cell (0,0).
                ' After all rows were unticked, this clicks the first row, DEMO, which the
                ' assertions after closing expect to be the only choice.
                GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.DGV, {New DataGridViewCellEventArgs(0, 0)})
                f.Button_Zamknij.PerformClick()
                Return True
            End Function
        glowne.SS_Dolny.Items("Konfig2").PerformClick()

        ' After the modal window closes, the choice is read back from the registry and from the
        ' main window's combo. The combo holds one semicolon-joined entry for the chosen base.
        Assert.Equal("DEMO", JK_Rejestry.Rejestr_Odczytaj("Wybrane bazy"))
        Assert.Equal({"DEMO;CDN_DEMO"}, glowne.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
        ' A fresh Form2 must reload the saved choice from storage, so only the first row is ticked
        ' in DGV_Check.
        Dim f2 = Konfiguracja()
        Assert.Equal({True, False}, f2.DGV.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("DGV_Check").Value = True))
    End Sub

    <Fact>
    Public Sub Ustawienia_bazy_zalozone_przy_wyborze_edycja_i_zapis()
        Dim f = Konfiguracja()
        Wybierz_Baze(f, 0)
        ' Selecting a database must create one settings row per Par_Dodatkowe entry. Right after
        ' creation, each default has the same value for sale and purchase.
        Assert.Equal(MyApp_Par_Dodatkowe.Par_Dodatkowe.Length, f.DGV_Ustawienia.Rows.Count)
        Assert.Equal("NIP|NIP", Ustawienie("NIP"))
        Assert.Equal("Sprzedaż|Sprzedaż", Ustawienie("Arkusz przychodowy"))

        ' Only the purchase cell is edited. Zapisz must persist it and then shows one message,
        ' which the responder records and confirms with its default first button.
        Wiersz(f, "NIP").Cells("DGV_Ustawienia_Zakup").Value = "NIP dostawcy"
        f.Button_Zapisz.PerformClick()
        ' The expected message is three line breaks followed by the text, built by replacing each
        ' bar with vbNewLine. Single also proves that exactly one message appeared.
        Assert.Equal("|||Zapisano zmiany.".Replace("|", vbNewLine), Odpowiedzi.Teksty.Single)
        Assert.Equal("NIP|NIP dostawcy", Ustawienie("NIP"))
        ' Saving updates existing rows instead of inserting, so the table still has exactly
        ' Par_Dodatkowe.Length rows.
        Assert.Equal(MyApp_Par_Dodatkowe.Par_Dodatkowe.Length, Sql("select * from JK_ImportVAT3_KNF").Rows.Count)
    End Sub

    <Fact>
    Public Sub Przepisz_sprzedaz_do_zakupu()
        Dim f = Konfiguracja()
        Wybierz_Baze(f, 0)
        ' The sale value is changed only in the grid, without saving. The button must copy it to
        ' the purchase column both in the grid and in the table.
        Wiersz(f, "Numer dok przychody").Cells("DGV_Ustawienia_Sprzedaz").Value = "Nr faktury"
        f.Button_Przepisz_Sprzedaz_do_Zakupu.PerformClick()
        Assert.Equal("Nr faktury|Nr faktury", Ustawienie("Numer dok przychody"))
        Assert.Equal("Nr faktury", Wiersz(f, "Numer dok przychody").Cells("DGV_Ustawienia_Zakup").Value)
    End Sub

    <Fact>
    Public Sub Doczytaj_brakujace_i_kopiuj_z_konfiguracji()
        Dim f = Konfiguracja()
        Wybierz_Baze(f, 0)
        ' One setting is deleted and another altered directly in the database behind the open
        ' form. This checks that Doczytaj restores only what is missing.
        Sql("delete from JK_ImportVAT3_KNF where JK_ImportVAT3_KNF_Opis = 'KursL'")
        Sql("update JK_ImportVAT3_KNF set JK_ImportVAT3_KNF_Sprzedaz = 'Nr' where JK_ImportVAT3_KNF_Opis = 'NIP'")

        f.Button_Doczytaj_Brakujace.PerformClick()
        ' The deleted KursL row comes back with BRAK on both sides, while the altered NIP row
        ' keeps "Nr".
        Assert.Equal("BRAK|BRAK", Ustawienie("KursL"))
        Assert.Equal("Nr|NIP", Ustawienie("NIP"))
        Assert.Equal(MyApp_Par_Dodatkowe.Par_Dodatkowe.Length, f.DGV_Ustawienia.Rows.Count)

        ' The queued 2 makes the responder click Przycisk2 on the next message, so nothing is
        ' copied. The second click finds the queue empty and falls back to Przycisk1, which resets
        ' NIP to "NIP|NIP".
        Odpowiedzi.Przyciski.Enqueue(2)         'Anuluj
        f.Button_Kopiuj_Z_Konf.PerformClick()
        Assert.Equal("Nr|NIP", Ustawienie("NIP"))
        f.Button_Kopiuj_Z_Konf.PerformClick()   'Kontynuuj
        Assert.Equal("NIP|NIP", Ustawienie("NIP"))
    End Sub

End Class
