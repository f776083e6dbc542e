Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Statusy i poziomy opisów w drzewie okna statusu
    '-----------------------------------------------------------------------
    Public Class JK_TreeView

        ''' <summary>
        ''' Status values start at 1, so a field left at its default of 0 matches no named status.
        ''' </summary>
        Public Enum _TN_Status
            Bazowanie = 1
            Informacja = 2
            Polecenie_blad = 3
            Polecenie_Prosba_wybierz = 4
        End Enum

        ''' <summary>
        ''' The levels are not consecutive: Brak is 0, Dol is 4, and the three numbered levels are
        ''' 10, 12 and 14, two apart.
        ''' </summary>
        Public Enum _TN_Poziom
            Brak = 0
            Dol = 4
            Numer_P0 = 10
            Numer_P2 = 12
            Numer_P4 = 14
        End Enum

    End Class

End Namespace
