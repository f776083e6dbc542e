Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Okno komunikatu: tekst (| = nowa linia), jeden albo dwa przyciski
    '-----------------------------------------------------------------------
    Public Class JK_Form_Komunikat
        Inherits Form

        ''' <summary>
        ''' With the 12-pixel padding on each side, the text area is 436 pixels wide in a 460-pixel
        ''' form, the width used for measuring in the constructor.
        ''' </summary>
        Public Etykieta As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Padding = New Padding(12)}
        Public Przycisk1 As New Button With {.DialogResult = DialogResult.OK, .Size = New Size(110, 28)}
        Public Przycisk2 As New Button With {.DialogResult = DialogResult.Cancel, .Size = New Size(110, 28)}
        ''' <summary>
        ''' RightToLeft places the first added control at the right edge of the bar.
        ''' </summary>
        Private Dol As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}

        Public Sub New(tlo As _Tlo, tytul As String, tekst As String, button1_tekst As String, button2_tekst As String)
            Text = tytul
            BackColor = JK_Kolor_Tla(tlo)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterScreen
            ' Each "|" becomes a line break; "A||B" leaves an empty line between A and B.
            Etykieta.Text = tekst.Replace("|", vbNewLine)
            Przycisk1.Text = If(button1_tekst = "", "OK", button1_tekst)
            Przycisk2.Text = button2_tekst
            Przycisk2.Visible = button2_tekst <> ""
            ' The height is the measured height of the text wrapped at 436 pixels plus 70 for the
            ' 40-pixel button bar and margins. Text measuring 45 pixels gives a client area of 460
            ' by 115.
            ClientSize = New Size(460, TextRenderer.MeasureText(Etykieta.Text, Font, New Size(436, 0), TextFormatFlags.WordBreak).Height + 70)
            ' Przycisk2 is added first, so it sits rightmost and Przycisk1 to its left.
            Dol.Controls.AddRange({Przycisk2, Przycisk1})
            ' WinForms docks the last control in the collection first, so Dol takes the bottom
            ' before Etykieta fills the rest; reversing the order would let the label cover the
            ' bar.
            Controls.AddRange({Etykieta, Dol})
            AcceptButton = Przycisk1
            ' With only one button, Esc triggers Przycisk1, so the dialog returns OK and the
            ' caller gets Ok.
            CancelButton = If(Przycisk2.Visible, Przycisk2, Przycisk1)
        End Sub

    End Class

    Public Module Module_Komunikat

        Public Enum JK_Komunikat_DialogResult_Enum
            Ok = 1
            Anuluj = 2
        End Enum

        ' Ok - pierwszy przycisk, Anuluj - drugi (albo zamknięcie okna).
        ' do_logu: komunikat także do okna statusu i logu (#C); pozostałe parametry przyjmowane bez zmian
        Public Function JK_Komunikat(tlo As _Tlo, ikona As _Ikona, tytul As String, tekst As String, button1_tekst As String, button1_ikona As _Button_Ikona, button2_tekst As String, button2_ikona As _Button_Ikona, do_logu As Boolean, i1 As Integer, domyslny As DialogResult, i2 As Integer, s As String, ikona3 As _Button_Ikona, owner As IWin32Window) As JK_Komunikat_DialogResult_Enum
            ' For the log, "|" separators become single spaces and empty pieces are dropped:
            ' "A||B" is logged as "A B".
            If do_logu Then Form_Status_Dodaj_Opis("#C" & tytul & ": " & String.Join(" ", tekst.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)))
            ' A form shown with ShowDialog is not disposed when it closes, so Using releases it.
            Using f As New JK_Form_Komunikat(tlo, tytul, tekst, button1_tekst, button2_tekst)
                ' Every result other than OK, including closing through the title bar (Cancel),
                ' maps to Anuluj.
                Return If(f.ShowDialog(owner) = DialogResult.OK, JK_Komunikat_DialogResult_Enum.Ok, JK_Komunikat_DialogResult_Enum.Anuluj)
            End Using
        End Function

    End Module

End Namespace
