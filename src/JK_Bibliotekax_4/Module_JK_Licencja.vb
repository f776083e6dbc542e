Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Licencja programu - wartości bez licencji (wersja demo, nr wersji 0)
    '-----------------------------------------------------------------------
    Public Module Module_JK_Licencja

        Public _Czy_Wersja_Demo As Boolean = True
        Public _Licencja_WersjaNr As Integer = 0

    End Module

End Namespace
