Imports System.IO

Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Okno statusu: lista opisów (kolorowe wg prefiksu) i drzewo opisów
    '-----------------------------------------------------------------------
    Public Class JK_Form_Status
        Inherits Form

        ''' <summary>
        ''' Lista is added before Drzewo, so the tree docks first and takes a 150-pixel strip at the
        ''' bottom while the list fills the rest of the window.
        ''' </summary>
        Public Lista As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None, .FullRowSelect = True}
        Public Drzewo As New TreeView With {.Dock = DockStyle.Bottom, .Height = 150}

        Public Sub New()
            Text = "Status"
            Size = New Size(700, 450)
            ' One 2000-pixel column with the header hidden shows each description as a single wide
            ' line.
            Lista.Columns.Add("Opis", 2000)
            Controls.AddRange({Lista, Drzewo})
        End Sub

    End Class

    Public Module Module_Form_Status

        ''' <summary>
        ''' Okno replaces this window when it is Nothing or disposed, so after the user closes it
        ''' the next description opens a new, empty window.
        ''' </summary>
        Public Form_Status_Okno As JK_Form_Status

        ' Okno statusu - tworzone i pokazywane przy pierwszym opisie (także po zamknięciu)
        Friend Function Okno() As JK_Form_Status
            If Form_Status_Okno Is Nothing OrElse Form_Status_Okno.IsDisposed Then
                Form_Status_Okno = New JK_Form_Status
                Form_Status_Okno.Show()
            End If
            Return Form_Status_Okno
        End Function

        ' Linia do okna statusu i do logu; #C, #Z, #N, #P na początku = czerwony, zielony, niebieski, pomarańczowy
        ' (pozostałe parametry przyjmowane bez zmian - wołający podają wartości domyślne)
        Public Sub Form_Status_Dodaj_Opis(tekst As String, Optional a As Boolean = False, Optional s As String = "", Optional b As Boolean = False, Optional c As Boolean = False)
            Dim kolor As Color = Color.Black
            ' Left gives the first two characters, so "#Zgotowe" yields index 1, green text and
            ' the shown line "gotowe"; text without a listed prefix stays black and unchanged.
            Dim i As Integer = Array.IndexOf({"#C", "#Z", "#N", "#P"}, Left(tekst, 2))
            If i >= 0 Then kolor = {Color.Red, Color.Green, Color.Blue, Color.DarkOrange}(i) : tekst = Mid(tekst, 3)
            With Okno().Lista.Items.Add(tekst)
                .ForeColor = kolor
                .EnsureVisible()
            End With
            ' The log gets the text with its colour prefix already removed.
            LOG_Dopisz(tekst)
            ' DoEvents lets the window repaint while the caller keeps the UI thread busy.
            Application.DoEvents()
        End Sub

    End Module

    Public Module Module_Form_StatusTree

        ' Węzeł w drzewie okna statusu (linię do logu dopisuje Form_Status_Dodaj_Opis)
        Public Sub Form_StatusTree_Opis_AddNew(status As JK_TreeView._TN_Status, tekst As String, poziom As JK_TreeView._TN_Poziom, index As Integer, image As JK_Funkcje_Graficzne._TN_Image, b As Boolean, tlo As JK_Funkcje_Graficzne._Tlo, poziom2 As JK_TreeView._TN_Poziom)
            ' Only the node's background colour is set, from tlo through JK_Kolor_Tla, and nothing
            ' is written to the log here.
            With Okno().Drzewo.Nodes.Add(tekst)
                .BackColor = JK_Kolor_Tla(tlo)
                .EnsureVisible()
            End With
            Application.DoEvents()
        End Sub

    End Module

    '-----------------------------------------------------------------------
    ' Plik logu w folderze z ustawienia (bez folderu - bez pliku)
    '-----------------------------------------------------------------------
    Public Module Module_LOG

        ''' <summary>
        ''' Nothing turns logging off, and LOG_Dopisz then writes nothing.
        ''' </summary>
        Private _LOG_Plik As String

        Public ReadOnly Property LOG_Plik As String
            Get
                Return _LOG_Plik
            End Get
        End Property

        Public Sub LOG_Ustaw_Sciezke_Do_Pliku(folder As String)
            ' The path is cleared first, so a blank folder or a failing CreateDirectory leaves
            ' logging off.
            _LOG_Plik = Nothing
            If String.IsNullOrWhiteSpace(folder) Then Exit Sub
            Directory.CreateDirectory(folder)
            ' The date is fixed when the path is set, so one run keeps writing to that day's file.
            _LOG_Plik = Path.Combine(folder, "JK_ImportVAT3_" & Now.ToString("yyyy-MM-dd") & ".log")
        End Sub

        Friend Sub LOG_Dopisz(tekst As String)
            If _LOG_Plik IsNot Nothing Then File.AppendAllText(_LOG_Plik, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & tekst & Environment.NewLine)
        End Sub

    End Module

End Namespace
