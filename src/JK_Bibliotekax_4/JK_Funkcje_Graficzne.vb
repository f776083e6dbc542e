Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Tła, ikony (ikony bez grafiki) i kolory
    '-----------------------------------------------------------------------
    Public Module JK_Funkcje_Graficzne

        Public Enum _Tlo
            Blada_Seria_Szary = 1
            Blad = 2
            Zielony = 3
            Jasny_Zielony = 4
            Zolty = 5
            Ostrzezenie = 6
        End Enum

        Public Enum _Ikona
            Wykrzyknik = 17
            Wyciszenie = 18
            Warning_Big = 20
        End Enum

        ''' <summary>
        ''' Brak = 0 is the value a _Button_Ikona field or variable holds before it is set.
        ''' </summary>
        Public Enum _Button_Ikona
            Brak = 0
            Ok = 1
            Ptaszek = 2
            Przerwij = 3
        End Enum

        ''' <summary>
        ''' In the Optima login and partner code these images go with status tree entries:
        ''' Informacja_Rozpoczynam when login starts, Informacja_Ok on success and Info_Blad for
        ''' errors.
        ''' </summary>
        Public Enum _TN_Image
            Info_Blad = 1
            Informacja_Ok = 2
            Informacja_Rozpoczynam = 3
            Warning_Small = 20
        End Enum

        ' Kolor tła
        Public Function JK_Kolor_Tla(tlo As _Tlo) As Color
            ' Any value with no Case, such as 0 (no member has it) or 7, falls to Case Else and
            ' gives SystemColors.Control rather than one of the fixed pastel colors.
            Select Case tlo
                Case _Tlo.Blada_Seria_Szary : Return Color.Gainsboro
                Case _Tlo.Blad : Return Color.MistyRose
                Case _Tlo.Zielony : Return Color.PaleGreen
                Case _Tlo.Jasny_Zielony : Return Color.Honeydew
                Case _Tlo.Zolty : Return Color.LightYellow
                Case _Tlo.Ostrzezenie : Return Color.Moccasin
                Case Else : Return SystemColors.Control
            End Select
        End Function

    End Module

End Namespace
