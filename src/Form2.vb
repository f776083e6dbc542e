' Lets the user pick databases from the active entries in CDN.Bazy and edit import parameters for
' each one, stored as rows in JK_ImportVAT3_KNF keyed by the database name. Ticked databases are
' saved to the registry key "Wybrane bazy" as one '#'-joined string and restored on load.
' Selecting a database loads its rows into DGV_Ustawienia, and if it has none, it first seeds them
' from MyApp_Par_Dodatkowe.Par_Dodatkowe using registry values. Saving deletes that database's
' rows and reinserts one row per settings-grid row. Every database operation goes through
' Tabela_Select and Tabela_WykonajPolecenie, with quotes doubled in each literal.
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Public Class Form2
    ''' <summary>
    ''' Stays True until the end of Form2_Load, so DGV_SelectionChanged ignores the selection
    ''' changes raised while the grid is being filled.
    ''' </summary>
    Private _load As Boolean = True                     'Okienko się ładuje - nie wykonuj zdarzeń
    ''' <summary>
    ''' Shown during loading only when the license version check in Form2_Load passes, and hidden
    ''' again before loading ends.
    ''' </summary>
    Private JK_Progres As JK_Bibliotekax_4.JK_Progress = New JK_Bibliotekax_4.JK_Progress   'Poziomy progress

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SS_Dolny.Visible = False
        SS_Gorny.Visible = True
        DGV.AutoGenerateColumns = False

        '---------------------------------
        'SOLLAZO progress - pokaż
        If Module_JK_Licencja._Licencja_WersjaNr > 1 And Module_JK_Licencja._Licencja_WersjaNr < 999 Then
            ' Shown only for license versions 2 to 998; DoEvents lets the progress bar paint
            ' before the blocking query.
            Module_JK_Progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            My.Application.DoEvents()
        End If
        '-----------------------
        DGV.DataSource = Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa", True, 0)
        ' With no active databases there is nothing to save against, so the save button stays
        ' disabled.
        Button_Zapisz.Enabled = DGV.Rows.Count > 0

        '---------------------------------------------
        'Pobieram ostatnio zaznaczoną bazę
        Dim Baza_wybrana() As String = Nothing
        ' The registry value is a '#'-joined list, so for example "A#C" becomes {"A","C"}; a
        ' missing key leaves the array Nothing and skips the restore.
        If Rejestr_Czy_jest("Wybrane bazy", False) Then Baza_wybrana = Rejestr_Odczytaj("Wybrane bazy", False).ToString.Trim.Split("#"c)
        If Not IsNothing(Baza_wybrana) Then
            If Baza_wybrana.Length > 0 Then
                For Each row As DataGridViewRow In DGV.Rows
                    My.Application.DoEvents()
                    Try
                        ' Matching is exact against the trimmed cell text; any failure on a single
                        ' row is swallowed so the remaining rows are still checked.
                        If Array.IndexOf(Baza_wybrana, JK_Nothing(row.Cells("DGV_Baza").Value, "").ToString.Trim) > -1 Then
                            row.Cells("DGV_Check").Value = True
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End If
        ' Hidden unconditionally here, after the rows exist.
        DGV.Columns.Item("DGV_Check_Lic").Visible = False                   'Ukrywam kolumnę licencji

        '--------------------------------------------------------
        'SOLLAZO progress - ukryj
        Module_JK_Progres.JK_Progres_Ukryj(JK_Progres)

        '--------------------------
        'Odznaczenie na gridzie i zakończenie ładowania
        DGV.ClearSelection()                'Odzanaczam wszystko na gridzie vat!
        ' Cleared only after ClearSelection, so the settings grid stays empty until the user
        ' selects a database.
        _load = False

    End Sub

    ''' <summary>
    ''' Replaces all stored settings of the selected database with the current contents of
    ''' DGV_Ustawienia: one delete, then one insert per grid row.
    ''' </summary>
    Private Sub Zapisz_Zmiany()
        Dim Polecenie_txt As String = ""    'Treść polecenia do wykonania
        ' The guard tests SelectedCells, but the key is read from SelectedRows(0), so the grid
        ' must have a whole row selected.
        If DGV.SelectedCells.Count > 0 Then
            '------------------------------------------------------------------
            'Usuwam poprzednie ustawienia dla bazy
            Polecenie_txt = "delete from JK_ImportVAT3_KNF where JK_ImportVAT3_KNF_KNT = N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "'" & vbCrLf & vbCrLf
            ' Delete runs first so the inserts below cannot create duplicates for the same
            ' database and description.
            Tabela_WykonajPolecenie(Polecenie_txt, True, 0)

            '--------------------------------------------------------------
            'Wpisuję nowe parametry dla bazy
            Dim Polecenie_Bez_wartosci As String = "insert into JK_ImportVAT3_KNF (JK_ImportVAT3_KNF_KNT, JK_ImportVAT3_KNF_Opis, JK_ImportVAT3_KNF_Sprzedaz, JK_ImportVAT3_KNF_Zakup, JK_ImportVAT3_KNF_String) values (N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "',N'"
            ' Closing text shared by every insert; the flag value is added just before it.
            Dim Polecenie_Z_wartoscia As String = ")" & vbCrLf & vbCrLf
            For Each row As DataGridViewRow In DGV_Ustawienia.Rows
                ' The String column is written as 1 or 0, so a ticked cell yields
                ' "...,N'zakup',1)".
                Polecenie_txt = Polecenie_Bez_wartosci & row.Cells("DGV_Ustawienia_Opis").Value.ToString.Replace("'", "''") & "',N'" & row.Cells("DGV_Ustawienia_Sprzedaz").Value.ToString.Replace("'", "''") & "',N'" & row.Cells("DGV_Ustawienia_Zakup").Value.ToString.Replace("'", "''") & "'," & IIf(CBool(row.Cells("DGV_Ustawienia_String").Value), 1, 0) & Polecenie_Z_wartoscia
                Tabela_WykonajPolecenie(Polecenie_txt, True, 0)

            Next
        End If
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        If DGV.SelectedCells.Count > 0 Then
            Zapisz_Zmiany()
            JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Zielony, JK_Funkcje_Graficzne._Ikona.Wykrzyknik, "Informacja", "|||Zapisano zmiany.", "", JK_Funkcje_Graficzne._Button_Ikona.Ptaszek, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, False, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
        End If
    End Sub

    Private Sub Button_Zamknij_Click(sender As Object, e As EventArgs) Handles Button_Zamknij.Click
        Me.Close()
    End Sub

    Private Sub DGV_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV.CellClick
        ' Only clicks on data rows in the check column count; header clicks have RowIndex -1.
        If e.RowIndex >= 0 And e.ColumnIndex = DGV_Check.Index Then
            ' DGV is EditProgrammatically, so the check column changes only here.
            DGV.Rows(e.RowIndex).Cells("DGV_Check").Value = Not DGV.Rows(e.RowIndex).Cells("DGV_Check").Value
            '-------------------------------------------------------
            'Zaznaczenie w DGV baz do importu
            Dim _Baza_wybrana As String = ""
            For Each row As DataGridViewRow In DGV.Rows
                ' True in VB compares equal to -1, so this picks the ticked rows; ticks A,
                ' unticked B, ticked C give "A#C".
                If row.Cells("DGV_Check").Value = -1 Then
                    _Baza_wybrana &= IIf(_Baza_wybrana.Trim <> "", "#", "") & row.Cells("DGV_Baza").Value
                End If
            Next
            ' Rewritten after every toggle, so Form2_Load restores the latest ticks; the CheckAll
            ' and unCheckAll buttons do not write this key.
            Rejestr_Zapisz("Wybrane bazy", _Baza_wybrana, False)
        End If
    End Sub

    Private Sub Button_CheckAll_Click(sender As Object, e As EventArgs) Handles Button_CheckAll.Click
        For Each row As DataGridViewRow In DGV.Rows
            row.Cells("DGV_Check").Value = True
        Next
    End Sub

    Private Sub Button_unCheckAll_Click(sender As Object, e As EventArgs) Handles Button_unCheckAll.Click
        For Each row As DataGridViewRow In DGV.Rows
            row.Cells("DGV_Check").Value = False
        Next
    End Sub

    Private Sub Button_Kopiuj_Z_Konf_Click(sender As Object, e As EventArgs) Handles Button_Kopiuj_Z_Konf.Click
        ' Nothing is deleted unless the user confirms with Ok.
        If JK_Komunikat(_Tlo.Zolty, _Ikona.Wyciszenie, "Uwaga", "||Kopiowanie ustawień z konfiguracji skasuje Twoje ustawienia dla tego klienta!", "Kontynułuj", JK_Funkcje_Graficzne._Button_Ikona.Ptaszek, "Anuluj", JK_Funkcje_Graficzne._Button_Ikona.Przerwij, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing) = Module_Komunikat.JK_Komunikat_DialogResult_Enum.Ok Then
            '---------------------------------

            Call Kopiuj_Z_Konfiguracji()    'Procedura kopiki tabela ustawień
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the selected database's settings from the configured parameter list, discarding any
    ''' existing rows for it, then reloads the settings grid.
    ''' </summary>
    Private Sub Kopiuj_Z_Konfiguracji()
        If DGV.SelectedCells.Count > 0 Then
            '------------------------------------------------------------------
            'Usuwam poprzednie ustawienia dla bazy
            Dim Polecenie_txt As String = "delete from JK_ImportVAT3_KNF where JK_ImportVAT3_KNF_KNT = N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "'" & vbCrLf & vbCrLf
            Tabela_WykonajPolecenie(Polecenie_txt, True, 0)

            '--------------------------------------------------------------
            'Wpisuję nowe parametry dla bazy
            Dim Polecenie_Bez_wartosci As String = "insert into JK_ImportVAT3_KNF (JK_ImportVAT3_KNF_KNT, JK_ImportVAT3_KNF_Opis, JK_ImportVAT3_KNF_Sprzedaz, JK_ImportVAT3_KNF_Zakup, JK_ImportVAT3_KNF_String) values (N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "',N'"
            ' Seeded rows always get 0 in the String column.
            Dim Polecenie_Z_wartoscia As String = ",0)" & vbCrLf & vbCrLf
            For Each Par_Dodatkowy In MyApp_Par_Dodatkowe.Par_Dodatkowe
                ' Sales and purchase both receive the same registry value, read under the
                ' parameter's description as the key.
                Polecenie_txt = Polecenie_Bez_wartosci & Par_Dodatkowy.Opis.Replace("'", "''") & "',N'" & Rejestr_Odczytaj(Par_Dodatkowy.Opis, False).ToString.Replace("'", "''") & "',N'" & Rejestr_Odczytaj(Par_Dodatkowy.Opis, False).ToString.Replace("'", "''") & "'" & Polecenie_Z_wartoscia
                Tabela_WykonajPolecenie(Polecenie_txt, True, 0)
            Next

            'Po imporcie ponownie ładuję tabelę z ustawieniami
            Wczytaj_Ustawienia()
        End If

    End Sub

    ''' <summary>
    ''' Clears and disables the settings controls first, then re-enables and reloads them only when
    ''' a selection exists.
    ''' </summary>
    Private Sub DGV_SelectionChanged(sender As Object, e As EventArgs) Handles DGV.SelectionChanged
        If _load Then Exit Sub

        Button_Kopiuj_Z_Konf.Enabled = False                            'Blokuję przycisk kopiowania ustawień z konfiguracji
        Button_Doczytaj_Brakujace.Enabled = False
        Button_Przepisz_Sprzedaz_do_Zakupu.Enabled = False

        DGV_Ustawienia.DataSource = Nothing                             'Czyszcze gride ustawień
        If DGV.RowCount > 0 Then
            ' An empty or fully deselected grid leaves the buttons disabled and the settings grid
            ' cleared.
            If DGV.SelectedCells.Count > 0 Then                 'Zabezpieczenie jesli grid jest pusty

                'Wczytuję ustawienia konfiguracji
                Button_Kopiuj_Z_Konf.Enabled = True
                Button_Doczytaj_Brakujace.Enabled = True
                Button_Przepisz_Sprzedaz_do_Zakupu.Enabled = True
                Wczytaj_Ustawienia()

                ' A database with no stored rows is seeded from the configuration automatically,
                ' without the confirmation that the copy button asks for.
                If DGV_Ustawienia.Rows.Count = 0 Then
                    Kopiuj_Z_Konfiguracji()

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills DGV_Ustawienia from the table for the database in SelectedRows(0); callers must make
    ''' sure a row is selected.
    ''' </summary>
    Private Sub Wczytaj_Ustawienia()
        '------------------------------
        'Ze względu na brak paramerów dla poszczególnych baz wczytuję z tabeli - Ustawienia
        Dim DT As DataTable = Tabela_Select("*", "JK_ImportVAT3_KNF", "JK_ImportVAT3_KNF_KNT = N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "'", "", True, 0)
        '------------------
        'Wstawiam wartości do gride od ustawień
        DGV_Ustawienia.AutoGenerateColumns = False                  'W pierwszym kroku wyłączam generowanie gride
        ' Rows are added by hand, so existing ones are removed first to avoid stacking repeated
        ' loads.
        DGV_Ustawienia.Rows.Clear()
        For Each row As DataRow In DT.Rows
            ' Value order must match the column order of DGV_Ustawienia: description, sales,
            ' purchase, string flag.
            DGV_Ustawienia.Rows.Add(row.Item("JK_ImportVAT3_KNF_Opis"), row.Item("JK_ImportVAT3_KNF_Sprzedaz"), row.Item("JK_ImportVAT3_KNF_Zakup"), row.Item("JK_ImportVAT3_KNF_String"))
        Next
    End Sub

    ''' <summary>
    ''' Empty handler; clicks in the settings grid run no code here.
    ''' </summary>
    Private Sub DGV_Ustawienia_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Ustawienia.CellClick

    End Sub

    ''' <summary>
    ''' Empty handler; check toggling is done in DGV_CellClick.
    ''' </summary>
    Private Sub DGV_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV.CellContentClick

    End Sub

    ''' <summary>
    ''' Unlike Kopiuj_Z_Konfiguracji, this keeps existing rows and adds only the parameters whose
    ''' description is not yet stored for the selected database.
    ''' </summary>
    Private Sub Doczytaj_Brakujace_Parametry()
        For Each Par_Dodatkowy In MyApp_Par_Dodatkowe.Par_Dodatkowe
            Dim DTx As DataTable = Tabela_Select("*", "JK_ImportVAT3_KNF", "JK_ImportVAT3_KNF_KNT = N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "' and JK_ImportVAT3_KNF_Opis = N'" & Par_Dodatkowy.Opis.Replace("'", "''") & "' ", "", True, 0)
            ' One query per parameter; a row that already exists is left with its edited values.
            If DTx.Rows.Count = 0 Then
                Dim Polecenie_Bez_wartosci As String = "insert into JK_ImportVAT3_KNF (JK_ImportVAT3_KNF_KNT, JK_ImportVAT3_KNF_Opis, JK_ImportVAT3_KNF_Sprzedaz, JK_ImportVAT3_KNF_Zakup, JK_ImportVAT3_KNF_String) values (N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "',N'"
                Dim Polecenie_Z_wartoscia As String = ",0)" & vbCrLf & vbCrLf
                Dim Polecenie_txt As String = Polecenie_Bez_wartosci & Par_Dodatkowy.Opis.Replace("'", "''") & "',N'" & Rejestr_Odczytaj(Par_Dodatkowy.Opis, False).ToString.Replace("'", "''") & "',N'" & Rejestr_Odczytaj(Par_Dodatkowy.Opis, False).ToString.Replace("'", "''") & "'" & Polecenie_Z_wartoscia
                Tabela_WykonajPolecenie(Polecenie_txt, True, 0)
            End If
        Next
        ' Reloaded once after the loop, so newly added rows appear together.
        Wczytaj_Ustawienia()

    End Sub

    Private Sub Button_Doczytaj_Brakujace_Click(sender As Object, e As EventArgs) Handles Button_Doczytaj_Brakujace.Click
        ' The message is informational only; the additions run whatever button closes it.
        JK_Komunikat(_Tlo.Zolty, _Ikona.Wykrzyknik, "Uwaga", "||Zostaną doczytane brakujące parametry!||Należy ustawić ich wartość i zapisać zmiany!", "", JK_Funkcje_Graficzne._Button_Ikona.Ptaszek, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
        Call Doczytaj_Brakujace_Parametry()                 'Procedura sprawdza parametry i dopisuje brakujące
    End Sub

    Private Sub Button_Przepisz_Sprzedaz_do_Zakupu_Click(sender As Object, e As EventArgs) Handles Button_Przepisz_Sprzedaz_do_Zakupu.Click
        JK_Stop("Button_Przepisz_Sprzedaz_do_Zakupu_Click")
        ' Sales-to-purchase copying happens only on Ok; any other answer leaves the table
        ' untouched.
        If JK_Komunikat(_Tlo.Zolty, _Ikona.Wykrzyknik, "Uwaga", "||Zostaną przepisane parametry Sprzedaży do parametrów Zakupu!||Ustawienia parametrów zakupu zostaną bezpowrotnie zastąpione nowymi wartościami!", "Wykonaj", JK_Funkcje_Graficzne._Button_Ikona.Ptaszek, "Nie wykonuj", JK_Funkcje_Graficzne._Button_Ikona.Przerwij, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing) = Module_Komunikat.JK_Komunikat_DialogResult_Enum.Ok Then
            If DGV.SelectedCells.Count > 0 Then
                ' Saving first stores the grid's current edits, so the updates below act on the
                ' values the user sees.
                Zapisz_Zmiany()                                 'Zapis zmian dla faktury
                '------------------------------------------------------------------------
                Dim index_KNT As Integer = DGV.SelectedRows(0).Index
                'Update baza do gride importu na podstawie widoku z programu
                Dim _Polecenie As String = "update JK_ImportVAT3_KNF set "
                ' One update per settings row, matched by database and description, that sets
                ' purchase to the grid's sales value.
                For Each row As DataGridViewRow In DGV_Ustawienia.Rows
                    Dim Pole_Uaktualnij As String = ""
                    Pole_Uaktualnij &= " JK_ImportVAT3_KNF_Zakup = N'" & row.Cells("DGV_Ustawienia_Sprzedaz").Value.ToString.Replace("'", "''") & "' "
                    Pole_Uaktualnij &= " where JK_ImportVAT3_KNF_KNT = N'" & DGV.SelectedRows(0).Cells("DGV_Baza").Value.ToString.Trim.Replace("'", "''") & "' "
                    Pole_Uaktualnij &= " and JK_ImportVAT3_KNF_Opis = N'" & row.Cells("DGV_Ustawienia_Opis").Value.ToString.Replace("'", "''") & "' "
                    '---------------------------------------------------
                    'Aktualizuję tabelę
                    Tabela_WykonajPolecenie(_Polecenie & " " & Pole_Uaktualnij, True, 0)

                Next

                '------------------------------
                'Przywracam poprzedni zaznaczony dokument
                DGV.ClearSelection()
                ' The index saved before the updates is restored after ClearSelection and scrolled
                ' into view.
                DGV.FirstDisplayedScrollingRowIndex = index_KNT
                ' Reselecting raises DGV_SelectionChanged, which reloads the settings so the grid
                ' shows the copied purchase values.
                DGV.Rows(index_KNT).Selected = True

                JK_Komunikat(_Tlo.Zielony, _Ikona.Wykrzyknik, "Informacja", "|||Zapisano zmiany.", "", JK_Funkcje_Graficzne._Button_Ikona.Ptaszek, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, False, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)

            End If

        End If

    End Sub
End Class
