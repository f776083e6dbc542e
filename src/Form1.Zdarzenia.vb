' Event handlers for a form that reads rows from an Excel workbook over OLE DB and passes them to
' an import step. Button_Wczytaj_Click opens the file, lists its sheets and resets _DataTable.
' Button_WczytajArkusz_Click then builds a SELECT from the column configuration, fills and sorts
' _DataTable, and closes the connection. Button_Zapisz_Click logs in and calls Dodaj_Vat. The
' handlers share excelConnection and _DataTable, and they keep this order by switching buttons on
' and off; the remaining handlers enable dependent controls only while their option applies.
Imports IOP_KASBOLib
Imports ICDNTwrb1
Imports ICDNBase
Imports JK_Bibliotekax_4

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private Sub Button_WczytajArkusz_Click(sender As Object, e As EventArgs) Handles Button_WczytajArkusz.Click

        ' Import stays off until this read succeeds, because only the success path turns
        ' Button_Zapisz back on.
        Button_Zapisz.Enabled = False

        ' The argument is True for sale and False for purchase, and the query is built only when
        ' the call returns True; otherwise just the configuration error is shown.
        If Odczytaj_Parametry_Kolumn(ComboBox1.Text = "Sprzedaż") Then

            Dim numer_pr_kor As String = ""

            If ComboBox1.Text = "Sprzedaż" Then
                ' A configured name of BRAK, in any letter case and with surrounding spaces, means
                ' there is no document-number column, so numer_pr_kor stays empty and drops out of
                ' the sort.
                If __Numer_Przy.Trim.ToUpper <> "BRAK" Then
                    numer_pr_kor = "[" & __Numer_Przy & "]"
                End If
            Else
                If __Numer_Kosz.Trim.ToUpper <> "BRAK" Then
                    numer_pr_kor = "[" & __Numer_Kosz & "]"
                End If
            End If

            Dim Podmiot As String = ""

            Try
                For Each element As String In __Podmiot_pom
                    ' Builds a comma list of bracketed names, so elements "NIP" and " Nazwa " give
                    ' [NIP],[Nazwa]; if this throws, the error is shown and loading goes on with
                    ' whatever was joined so far.
                    Podmiot += IIf(Podmiot.Trim <> "", ",", "") & "[" & element.ToString.Trim & "]"
                Next
            Catch ex As Exception
                Call JK_Komunikat(_Tlo.Blada_Seria_Szary, _Ikona.Warning_Big, "Błąd", "#CBłąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try

            Dim zapytanie_SQL As String = ""

            Try

                ' This order stays in effect when __Sortowanie is not one of 1 to 4. A comma joins
                ' only keys that are there, so an unmapped number column leaves none dangling.
                Dim order_by As String = Podmiot.Trim & IIf(Podmiot.Trim <> "" And numer_pr_kor.Trim <> "", ",", "") & numer_pr_kor.Trim

                Dim data As String = ""

                If ComboBox1.Text = "Sprzedaż" Then
                    ' The date column name enters the sort as configured, without added brackets.
                    data = __Data_sprzedazy
                Else
                    data = __Data_zakupu
                End If

                'Sortowanie wg. kursora
                Select Case __Sortowanie
                    Case "1"
                        order_by = Podmiot.Trim & IIf(Podmiot.Trim <> "" And numer_pr_kor.Trim <> "", ",", "") & numer_pr_kor.Trim

                    Case "2"
                        order_by = numer_pr_kor.Trim & IIf(Podmiot.Trim <> "" And numer_pr_kor.Trim <> "", ",", "") & Podmiot.Trim

                    Case "3"
                        ' Date first, then each present key with a leading comma, so date "Data",
                        ' number "[Nr]" and an empty Podmiot give "Data,[Nr]".
                        order_by = data & IIf(numer_pr_kor.Trim <> "", "," & numer_pr_kor.Trim, "") & IIf(Podmiot.Trim <> "", "," & Podmiot.Trim, "")

                    Case "4"
                        order_by = data & IIf(Podmiot.Trim <> "", "," & Podmiot.Trim, "") & IIf(numer_pr_kor.Trim <> "", "," & numer_pr_kor.Trim, "")
                End Select

                'pozostałe kolumny

                Dim select_pozostałych As String = ""

                ' Each entry pairs an alias in item(0) with semicolon-separated terms in item(1),
                ' so ("Brutto", "[Netto];[VAT]") yields " ( [Netto] + [VAT] ) as [Brutto] ", which
                ' is added after * as an extra computed column.
                For Each item In ___tablica_kolumn_ze_srednikami
                    Dim formula As String = ""

                    For Each skladnik As String In item(1).ToString.Split(";"c)
                        If formula.Trim <> "" Then
                            formula += " + "
                        End If

                        formula += skladnik

                    Next

                    If select_pozostałych.Trim <> "" Then
                        select_pozostałych += " , "
                    End If

                    select_pozostałych += " ( " & formula & " ) as [" & item(0).ToString.Trim & "] "

                Next

                ' Demo mode reads only five rows. A sheet picked in the combo is used as listed,
                ' since driver table names already end in $, while a configured sheet name gets $
                ' appended.
                zapytanie_SQL = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  5 ", "") & " * " & IIf(select_pozostałych.Trim <> "", " , " & select_pozostałych, "") & " FROM [" & IIf(CheckBox_Excel.Checked, ComboBox_Arkusz.Text.Trim, IIf(ComboBox1.Text = "Sprzedaż", __Arkusz_przychodowy, __Arkusz_kosztowy) & "$") & "] "

                Dim myOleDbCommand As New OleDb.OleDbCommand(zapytanie_SQL, excelConnection)

                Dim adapter As New OleDb.OleDbDataAdapter(myOleDbCommand)

                ' Fill adds rows to the existing _DataTable, which Button_Wczytaj_Click replaces
                ' with an empty table for each opened file.
                adapter.Fill(_DataTable)

                ' The sort applies only when Podmiot or the number key is non-empty, so with both
                ' empty even sort choice 3 or 4 keeps sheet order. A sheet with no rows makes
                ' CopyToDataTable throw, and the catch below handles it.
                _DataTable = _DataTable.Select(" 1=1 ", IIf((Podmiot.Trim & IIf(Podmiot.Trim <> "", ",", "") & numer_pr_kor.Trim) <> "", order_by, "")).CopyToDataTable

                Call JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(_Tlo.Zielony, _Ikona.Wykrzyknik, "Informacja", "Wczytano rekordów: " & _DataTable.Rows.Count, "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, False, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)

                adapter.Dispose()
                myOleDbCommand.Dispose()

                ' The connection serves a single read, and the button is switched off at the end,
                ' so reading again means reopening the file.
                excelConnection.Close()
                excelConnection.Dispose()

                Button_Zapisz.Enabled = True

            Catch ex As Exception
                ' Disposing here as well means every attempt, successful or not, ends with the
                ' connection gone.
                excelConnection.Dispose()
                Call JK_Komunikat(_Tlo.Blada_Seria_Szary, _Ikona.Warning_Big, "Błąd", "Zapytanie SQL:|" & zapytanie_SQL & "||" & ex.Message & "|||Prawdopodobnie błędnie określono parametry w konfiguracji!", "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try

        Else

            Call JK_Komunikat(_Tlo.Blada_Seria_Szary, _Ikona.Warning_Big, "Błąd", "|||Prawdopodobnie błędnie określono parametry w konfiguracji!", "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
        End If

        ' Runs on every path, including configuration failure, so each read needs a fresh file
        ' open.
        Button_WczytajArkusz.Enabled = False
    End Sub

    Private Sub RadioButton_Po_NIPie_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton_Po_NIPie.CheckedChanged

        If RadioButton_Po_NIPie.Checked = True Then
            CheckBox_Tylko_Po_Nipie.Enabled = True
        Else
            ' Unchecking as well keeps the NIP-only option from staying set while it cannot be
            ' changed.
            CheckBox_Tylko_Po_Nipie.Enabled = False
            CheckBox_Tylko_Po_Nipie.Checked = False
        End If

    End Sub

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click

        If OpenFileDialog1.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

        Try
            ' Pierwszy wiersz arkusza zawiera nazwy kolumn (HDR=YES).
            connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName & ";Extended Properties=""Excel 12.0;HDR=YES;IMEX=1"""
            ' The connection stays open for Button_WczytajArkusz_Click, which closes it. IMEX=1
            ' has the driver read mixed-type columns as text.
            excelConnection = New OleDb.OleDbConnection(connectionString)
            excelConnection.Open()

            ' Arkusze pliku, nazwane jak przez sterownik Excela (np. "Arkusz1$").
            ComboBox_Arkusz.Items.Clear()
            For Each _row As DataRow In excelConnection.GetSchema("Tables").Rows
                ComboBox_Arkusz.Items.Add(_row("TABLE_NAME").ToString)
            Next
            ' The first sheet is preselected, so the combo is not blank whenever the file has
            ' sheets.
            If ComboBox_Arkusz.Items.Count > 0 Then ComboBox_Arkusz.SelectedIndex = 0

            ' Nowy plik - dane poprzedniego nie są dopisywane.
            _DataTable = New DataTable

            CheckBox_Excel.Enabled = True
            Button_WczytajArkusz.Enabled = True
            ' A newly opened file has no rows yet, so import waits for a sheet read.
            Button_Zapisz.Enabled = False
        Catch ex As Exception
            ' The enabling steps above are skipped here, so the controls keep their earlier state.
            Call JK_Komunikat(_Tlo.Blada_Seria_Szary, _Ikona.Warning_Big, "Błąd", "Nie można otworzyć pliku:|" & OpenFileDialog1.FileName & "||" & ex.Message, "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
        End Try

    End Sub

    Private Sub CheckBox_Excel_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Excel.CheckedChanged
        ' While checked, the query reads the sheet chosen here instead of the configured sheet.
        ComboBox_Arkusz.Enabled = CheckBox_Excel.Checked
    End Sub

    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        DateTimePicker1.Enabled = CheckBox2.Checked
    End Sub

    Private Sub CheckBox_Kurs_Reczny_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Kurs_Reczny.CheckedChanged
        ' Kurs ręczny: typ kursu "<-->" i kurs z arkusza, więc wybór typu kursu jest zbędny.
        ComboBox_Waluta.Enabled = Not CheckBox_Kurs_Reczny.Checked
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Stała data wpływu dotyczy tylko zakupu.
        CheckBox2.Enabled = (ComboBox1.Text = "Zakup")
        If Not CheckBox2.Enabled Then CheckBox2.Checked = False

        ' Wiersze wczytane dla innego rodzaju mają jego kolumny - import dopiero po ponownym wczytaniu.
        Button_Zapisz.Enabled = False
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        ' Dodaj_Vat runs only when the automatic login with "KH" and the selected database returns
        ' True.
        If JK_CDN_LogowanieAutomatyczne("KH", ComboBox_Bazy_Wielofirmowosc) Then
            Dodaj_Vat()
        End If
    End Sub

    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged

    End Sub

    Private Sub ComboBox_Arkusz_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Arkusz.SelectedIndexChanged

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Finally makes the base Dispose run even if disposing components throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
