Imports Microsoft.Win32

Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Ustawienia programu: jeden klucz rejestru Software\JK\JK_ImportVAT3
    ' (pod Mono: pliki w ~/.mono/registry)
    '-----------------------------------------------------------------------
    Public Module JK_Rejestry

        ' Globalny = HKEY_LOCAL_MACHINE zamiast HKEY_CURRENT_USER
        Private Function Klucz(globalny As Boolean) As String
            Return If(globalny, "HKEY_LOCAL_MACHINE", "HKEY_CURRENT_USER") & "\Software\JK\JK_ImportVAT3"
        End Function

        ' Wartość albo Nothing, gdy jej nie ma
        Public Function Rejestr_Odczytaj(name As String, Optional globalny As Boolean = False) As Object
            Return Registry.GetValue(Klucz(globalny), name, Nothing)
        End Function

        Public Sub Rejestr_Zapisz(name As String, value As Object, Optional globalny As Boolean = False)
            Registry.SetValue(Klucz(globalny), name, value)
        End Sub

        Public Function Rejestr_Czy_jest(name As String, Optional globalny As Boolean = False) As Boolean
            Return Rejestr_Odczytaj(name, globalny) IsNot Nothing
        End Function

        ' Folder programu Optima (wołający ustawiają go jako bieżący)
        Public Function Rejestr_Odczytaj_Sciezka_Optima() As String
            Return CStr(Rejestr_Odczytaj("Sciezka_Optima"))
        End Function

    End Module

End Namespace
