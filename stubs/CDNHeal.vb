' Stand-in for the ERP host's (Optima) COM object model, namespace CDNHeal: contractor, address,
' NIP check, category, currency. Plain own code written from the program's calls, backed by
' PostgreSQL (tables cdn.Kontrahenci, cdn.KntAtrybuty, cdn.Kategorie, cdn.WalNazwy).
Imports Npgsql

Namespace CDNHeal

    '-----------------------------------------------------------------------------------------------
    Public Class Kontrahent
        Inherits CDNBase.Obiekt

        Public Property Akronim As String = ""
        Public Property NipE As String = ""
        Public Property Finalny As Integer
        Public Property Nazwa1 As String = ""
        Public Property Nazwa2 As String = ""
        Public Property Nazwa3 As String = ""
        Public Property Adres As New Adres
        Public ReadOnly Property NumerNIP As New NumerNIP

        ' Attributes of this contractor (cdn.KntAtrybuty); new ones are written by the session's Save.
        Public ReadOnly Property Atrybuty As CDNBase.Kolekcja
            Get
                Return New CDNBase.Kolekcja(Sesja, "cdn.KntAtrybuty", GetType(CDNTwrb1.KntAtrybutClass), Me, "KnA_PodmiotId")
            End Get
        End Property

        Friend Overrides Sub Wczytaj(ByVal r As DataRow)
            MyBase.Wczytaj(r)
            Akronim = r("Knt_Kod") & "" : NipE = r("Knt_NipE") & "" : Finalny = r("Knt_Finalny")
            Nazwa1 = r("Knt_Nazwa1") & "" : Nazwa2 = r("Knt_Nazwa2") & "" : Nazwa3 = r("Knt_Nazwa3") & ""
            Adres.Ulica = r("Knt_Ulica") & "" : Adres.KodPocztowyZKreska = r("Knt_KodPocztowy") & ""
            Adres.Miasto = r("Knt_Miasto") & "" : Adres.Kraj = r("Knt_Kraj") & "" : Adres.Dodatkowe = r("Knt_Dodatkowe") & ""
        End Sub

        Friend Overrides Sub Zapisz(ByVal c As NpgsqlConnection)
            ID = Wstaw(c, "cdn.Kontrahenci", "Knt_KntId", "Knt_Kod", Akronim, "Knt_NipE", NipE, "Knt_Finalny", Finalny,
                       "Knt_Nazwa1", Nazwa1, "Knt_Nazwa2", Nazwa2, "Knt_Nazwa3", Nazwa3,
                       "Knt_Ulica", Adres.Ulica, "Knt_KodPocztowy", Adres.KodPocztowyZKreska, "Knt_Miasto", Adres.Miasto,
                       "Knt_Kraj", Adres.Kraj, "Knt_Dodatkowe", Adres.Dodatkowe)
        End Sub

    End Class

    '-----------------------------------------------------------------------------------------------
    Public Class Adres

        Public Property Ulica As String = ""
        Public Property KodPocztowyZKreska As String = ""
        Public Property Miasto As String = ""
        Public Property Kraj As String = ""
        Public Property Dodatkowe As String = ""

        Friend Function Kopia() As Adres
            Return MemberwiseClone()
        End Function

    End Class

    '-----------------------------------------------------------------------------------------------
    Public Class NumerNIP

        ' Polish NIP checksum: 1 = valid, 0 = invalid (spaces and dashes are ignored).
        Public Function SprawdzNIP(ByVal _Kraj As String, ByVal _NIP As String) As Integer
            Dim n As String = _NIP.Replace(" ", "").Replace("-", "")
            If Not n Like "##########" Then Return 0
            Dim _Wagi() As Integer = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Dim _Suma As Integer = 0
            For i = 0 To 8
                _Suma += _Wagi(i) * Val(n(i))
            Next
            Return If(_Suma Mod 11 = Val(n(9)), 1, 0)
        End Function

    End Class

    '-----------------------------------------------------------------------------------------------
    Public Class Kategoria
        Inherits CDNBase.Obiekt
    End Class

    '-----------------------------------------------------------------------------------------------
    Public Class Waluta
        Inherits CDNBase.Obiekt

        Friend Symbol As String = ""

        Friend Overrides Sub Wczytaj(ByVal r As DataRow)
            MyBase.Wczytaj(r)
            Symbol = r("WNa_Symbol") & ""
        End Sub

    End Class

End Namespace
