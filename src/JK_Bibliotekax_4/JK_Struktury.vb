Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Struktury danych
    '-----------------------------------------------------------------------
    Public Class JK_Struktury

        Public Structure Podmiot_Adres
            Public Ulica, KodPocztowy, Miasto, Kraj As String
        End Structure

        ''' <summary>
        ''' The strings are Nothing in a default instance. Use New(True) wherever fields get Trim or
        ''' Replace, as the Optima lookup code does.
        ''' </summary>
        Public Structure Podmiot
            Public Kod, Nip, Nip_Kraj, Nazwa1, Nazwa2, Nazwa3 As String
            Public Adres As Podmiot_Adres

            ' Wszystkie teksty = ""
            Public Sub New(puste As Boolean)
                Kod = "" : Nip = "" : Nip_Kraj = "" : Nazwa1 = "" : Nazwa2 = "" : Nazwa3 = ""
                Adres.Ulica = "" : Adres.KodPocztowy = "" : Adres.Miasto = "" : Adres.Kraj = ""
            End Sub

            ' Nazwa w częściach po 50 znaków
            Public Sub Nazwa_rozbij_na_123(nazwa As String)
                ' The trimmed name is cut into three 50-character parts, e.g. 120 characters give
                ' parts of 50, 50 and 20. Anything past 150 is dropped.
                Nazwa1 = Mid(nazwa.Trim, 1, 50)
                Nazwa2 = Mid(nazwa.Trim, 51, 50)
                Nazwa3 = Mid(nazwa.Trim, 101, 50)
            End Sub

            ' Dwuliterowy kod kraju na początku -> Nip_Kraj, reszta bez spacji i myślników -> Nip
            Public Sub NIP_rozbij_na_NIP_i_kraj(tekst As String)
                ' Spaces and dashes are removed first, e.g. "PL 123-456-32-18" becomes
                ' "PL1234563218".
                Dim t As String = tekst.Replace(" ", "").Replace("-", "").Trim
                ' Only two leading letters count as a country code, so "PL1234563218" gives "PL",
                ' while "1234563218" gives "".
                Nip_Kraj = If(t Like "[A-Za-z][A-Za-z]*", Left(t, 2).ToUpper, "")
                ' Nip starts after the code, at position 3 or 1, so "PL1234563218" leaves
                ' "1234563218".
                Nip = Mid(t, Nip_Kraj.Length + 1)
            End Sub

        End Structure

    End Class

End Namespace
