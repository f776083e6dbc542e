' Stand-in for the ERP host's (Optima) COM object model, namespace CDNTwrb1: attributes of
' contractors and of VAT records. Plain own code written from the program's calls, backed by
' PostgreSQL (tables cdn.KntAtrybuty, cdn.DokAtrybuty).
Imports Npgsql

Namespace CDNTwrb1

    '-----------------------------------------------------------------------------------------------
    ' Attribute of a contractor (its parent).
    Public Class KntAtrybutClass
        Inherits CDNBase.Obiekt

        Public Property DeAID As Integer
        Public Property Wartosc As String = ""

        Friend Overrides Sub Wczytaj(ByVal r As DataRow)
            MyBase.Wczytaj(r)
            DeAID = r("KnA_DeAId") : Wartosc = r("KnA_WartoscTxt") & ""
        End Sub

        Friend Overrides Sub Zapisz(ByVal c As NpgsqlConnection)
            ID = Wstaw(c, "cdn.KntAtrybuty", "KnA_KnAId", "KnA_PodmiotId", Rodzic.ID, "KnA_DeAId", DeAID, "KnA_WartoscTxt", Wartosc)
        End Sub

    End Class

    '-----------------------------------------------------------------------------------------------
    ' Attribute of a VAT record (its parent).
    Public Class DokAtrybut
        Inherits CDNBase.Obiekt

        Public Property DeAID As Integer
        Public Property Wartosc As String = ""

        Friend Overrides Sub Zapisz(ByVal c As NpgsqlConnection)
            Wstaw(c, "cdn.DokAtrybuty", "", "DAt_VaNID", Rodzic.ID, "DAt_DeAId", DeAID, "DAt_WartoscTxt", Wartosc)
        End Sub

    End Class

End Namespace
