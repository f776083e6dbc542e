' Sets up the main window on load: it points logging at a path stored in the registry, saves a
' computed registry value, builds the multi-company base list and, for license versions above 1,
' adds a configuration button. If the public settings load, the currency list is filled from
' active exchange rates; otherwise the load button stays disabled. The configuration button opens
' a second window modally, then rebuilds the base list and selects its first entry.
Imports JK_Bibliotekax_4

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


    Public GenerujDokumenty_BLAD As Boolean

    Public Form_Status As JK_Form_Status
    Public JK_Progres As JK_Progress

    Public _load As Boolean

    Private components As System.ComponentModel.IContainer

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The notes list is shown only when the machine name matches, with both sides compared in
        ' upper case.
        If My.Computer.Name.ToUpper = "DEVPC01".ToUpper Then
            Dim s As String = ""

            s &= vbCrLf & "konfiguracja ogólna i na KNT - do sprawdzenia"
            s &= vbCrLf & "zakładanie KNT obcokrajowców - do sprawdzenia"

            s &= vbCrLf & "możliwość wprowadzania w kolumnach zapytań SQL"

            s &= vbCrLf & "skalowanie ekranu - win10 125% - do sprawdzenia"

            MsgBox(s)
        End If


        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        Module_LOG.LOG_Ustaw_Sciezke_Do_Pliku(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Scieżka do plików LOG", False))

        TSL_Status.TextAlign = ContentAlignment.MiddleLeft
        TSL_Status.Font = New Font("Arial", 8)

        JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo

        ' The stored value is the current time with 12345 appended, passed through JK_Kr twice.
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        _load = False

        JK_OPT_Wielofirmowosc(Me, False)

        ' Konfiguracja_Call2 handles this button.
        If JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr > 1 Then
            With SS_Dolny.Items.Add("", My.Resources.KONFIGURACJA_16x16, AddressOf Konfiguracja_Call2)
                .ToolTipText = "Wybór baz oraz konfiguracja kolumn."
                .Name = "Konfig2"
            End With

        End If

        If Wczytaj_Zmienne_Publiczne() Then

            ' Only active rates are listed, leaving out the '<-->' and '<NIE>' symbols; the value
            ' is the bare symbol and the display text is '[symbol] name'.
            ComboBox_Waluta.DataSource = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("WKu_Symbol, '[' + WKu_Symbol + '] ' + WKu_Nazwa as WKu_Nazwa", "cdn.WalKursy", "WKu_NieAktywny=0 and WKu_Symbol<>'<-->' and WKu_Symbol <> '<NIE>'", "'[' + WKu_Symbol + '] ' + WKu_Nazwa", True, 0)
            ComboBox_Waluta.DisplayMember = "WKu_Nazwa"
            ComboBox_Waluta.ValueMember = "WKu_Symbol"
            ' The default is chosen by display text, so it must match the '[symbol] name' form
            ' built by the query.
            ComboBox_Waluta.Text = "[NBP] Średni kurs NBP"

            TSL_Status.Visible = True
            TSL_Status.Text = ""

            ComboBox1.Text = "Sprzedaż"
        Else
            Button_Wczytaj.Enabled = False
        End If


    End Sub

    Public Sub Konfiguracja_Call2()

        Dim f As New Form2
        f.ShowDialog(Me)

        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        f.SS_Dolny.Visible = False
        f.Dispose()

        ' The base list follows the bases chosen in the configuration window.
        JK_OPT_Wielofirmowosc(Me, False)

        ' Setting SelectedIndex to 0 on an empty list would throw, hence the count check.
        If Me.ComboBox_Bazy_Wielofirmowosc.Items.Count > 0 Then
            Me.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
        End If

    End Sub

End Class
