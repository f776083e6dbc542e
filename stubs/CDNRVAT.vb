' Stand-in for the ERP host's (Optima) COM object model, namespace CDNRVAT: VAT register record
' and its amount lines. Plain own code written from the program's calls, backed by PostgreSQL
' (tables cdn.VatNag, cdn.VatTab, cdn.VatKodyJPK, cdn.DokAtrybuty).
Imports Npgsql

Namespace CDNRVAT

    '-----------------------------------------------------------------------------------------------
    Public Class VATClass
        Inherits CDNBase.Obiekt

        Public Property JPK_FA As Integer
        Public Property Dokument As String = ""
        Public Property Typ As Integer
        Public Property Rejestr As String = ""
        ' The record's own contractor data (set from Podmiot, may be overwritten afterwards).
        Public Property Nazwa1 As String = ""
        Public Property Nazwa2 As String = ""
        Public Property Nazwa3 As String = ""
        Public Property NipKraj As String = ""
        Public Property NipE As String = ""
        Public Property Adres As New CDNHeal.Adres
        Public Property FormaPlatnosci As CDNBase.Obiekt
        Public Property Termin As Date
        Public Property DataZap As Date
        Public Property DataOpe As Date
        Public Property DataWys As Date
        Public Property DataKur As Date
        Public Property Export As Integer
        Public Property Waluta As CDNHeal.Waluta
        Public Property WalutaDoVAT As CDNHeal.Waluta
        Public Property TypKursuWaluty As CDNBase.Obiekt
        Public Property TypKursuWalutyDoVAT As CDNBase.Obiekt
        Public Property KursDoKsiegowania As Integer
        Public Property KursL As Decimal
        Public Property KursLDoVAT As Decimal
        Public Property Kategoria As CDNHeal.Kategoria
        Public Property KategoriaOpis As String = ""
        Public Property Korekta As Integer
        Public Property KorektaDo As String = ""

        Private _Podmiot As CDNHeal.Kontrahent
        Private _Elementy As CDNBase.Kolekcja
        Private ReadOnly Kody_JPK As New List(Of String)

        ' Setting the contractor copies its names, NIP and address onto the record.
        Public Property Podmiot As CDNHeal.Kontrahent
            Get
                Return _Podmiot
            End Get
            Set(ByVal value As CDNHeal.Kontrahent)
                _Podmiot = value
                Nazwa1 = value.Nazwa1 : Nazwa2 = value.Nazwa2 : Nazwa3 = value.Nazwa3
                NipE = value.NipE
                Adres = value.Adres.Kopia
            End Set
        End Property

        Public ReadOnly Property Elementy As CDNBase.Kolekcja
            Get
                If _Elementy Is Nothing Then _Elementy = New CDNBase.Kolekcja(Sesja, "cdn.VatTab", GetType(VATElement), Me, "VaT_VaNID")
                Return _Elementy
            End Get
        End Property

        Public ReadOnly Property Atrybuty As CDNBase.Kolekcja
            Get
                Return New CDNBase.Kolekcja(Sesja, "cdn.DokAtrybuty", GetType(CDNTwrb1.DokAtrybut), Me, "DAt_VaNID")
            End Get
        End Property

        Public ReadOnly Property RazemNetto As Decimal
            Get
                Return Elementy.Nowe.Sum(Function(e) CType(e, VATElement).Netto)
            End Get
        End Property

        ' A code is kept once per record.
        Public Sub DodajKodJPKV7Bezwarunkowo(ByVal _Kod As String)
            If Not Kody_JPK.Contains(_Kod) Then Kody_JPK.Add(_Kod)
        End Sub

        ' IDs (comma-separated) of saved records with the same document number, contractor and type; "" when none.
        Public Function SprawdzDuplikatVATEx(ByVal _Tryb As Integer) As String
            Dim t As DataTable
            Using c = Polacz()
                t = Zapytanie(c, "SELECT VaN_VaNID FROM cdn.VatNag WHERE VaN_Dokument = @p0 AND VaN_PodID = @p1 AND VaN_Typ = @p2 AND VaN_VaNID <> @p3 ORDER BY 1",
                              Dokument, Podmiot?.ID, Typ, ID)
            End Using
            Return String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        End Function

        ' The host's recalculation after a currency change: nothing to recalculate here.
        Public Sub PrzeliczPoZmianieWaluty(ByVal _Pole As String)
        End Sub

        ' VaN_Lp is the next number within the same type and register.
        Friend Overrides Sub Zapisz(ByVal c As NpgsqlConnection)
            Dim _Lp = Zapytanie(c, "SELECT COALESCE(MAX(VaN_Lp), 0) + 1 FROM cdn.VatNag WHERE VaN_Typ = @p0 AND VaN_Rejestr = @p1", Typ, Rejestr).Rows(0)(0)
            ID = Wstaw(c, "cdn.VatNag", "VaN_VaNID", "VaN_Lp", _Lp, "VaN_Typ", Typ, "VaN_Rejestr", Rejestr, "VaN_Dokument", Dokument,
                       "VaN_PodID", Podmiot?.ID, "VaN_PodNazwa1", Nazwa1, "VaN_PodNazwa2", Nazwa2, "VaN_PodNazwa3", Nazwa3,
                       "VaN_PodNipE", NipE, "VaN_PodNipKraj", NipKraj, "VaN_PodUlica", Adres.Ulica,
                       "VaN_PodKodPocztowy", Adres.KodPocztowyZKreska, "VaN_PodMiasto", Adres.Miasto, "VaN_PodKraj", Adres.Kraj,
                       "VaN_DataZap", DataZap, "VaN_DataOpe", DataOpe, "VaN_DataWys", DataWys, "VaN_Termin", Termin, "VaN_DataKur", DataKur,
                       "VaN_FPlId", FormaPlatnosci?.ID, "VaN_Export", Export,
                       "VaN_Waluta", Waluta?.Symbol, "VaN_WalutaDoVAT", WalutaDoVAT?.Symbol,
                       "VaN_WKuID", TypKursuWaluty?.ID, "VaN_WKuIDDoVAT", TypKursuWalutyDoVAT?.ID,
                       "VaN_KursL", KursL, "VaN_KursLDoVAT", KursLDoVAT, "VaN_KursDoKsiegowania", KursDoKsiegowania,
                       "VaN_KatID", Kategoria?.ID, "VaN_KategoriaOpis", KategoriaOpis,
                       "VaN_Korekta", Korekta, "VaN_KorektaDo", KorektaDo, "VaN_JPK_FA", JPK_FA)
            For Each _Kod In Kody_JPK
                Wstaw(c, "cdn.VatKodyJPK", "", "VKJ_VaNID", ID, "VKJ_Kod", _Kod)
            Next
        End Sub

    End Class

    '-----------------------------------------------------------------------------------------------
    Public Class VATElement
        Inherits CDNBase.Obiekt

        Public Property Kategoria As CDNHeal.Kategoria
        Public Property KatOpis As String = ""
        Public Property Kategoria2 As CDNHeal.Kategoria
        Public Property Kat2Opis As String = ""
        Public Property Stawka As Double
        ' 2 = taxed (the program sets 1 for exempt, 4 for not subject)
        Public Property Flaga As Integer = 2
        Public Property Netto As Decimal
        Public Property VAT As Decimal
        Public Property NettoSys As Decimal
        Public Property NettoSysDoVAT As Decimal
        Public Property VATSys As Decimal
        Public Property VATSysDoVAT As Decimal
        Public Property Brutto As Decimal
        Public Property BruttoSys As Decimal
        Public Property BruttoSysDoVAT As Decimal
        Public Property RodzajZakupu As Integer
        Public Property Odliczenia As Integer

        Friend Overrides Sub Zapisz(ByVal c As NpgsqlConnection)
            ID = Wstaw(c, "cdn.VatTab", "VaT_VaTID", "VaT_VaNID", Rodzic.ID, "VaT_Stawka", Stawka, "VaT_Flaga", Flaga,
                       "VaT_Netto", Netto, "VaT_VAT", VAT, "VaT_NettoSys", NettoSys, "VaT_NettoSysDoVAT", NettoSysDoVAT,
                       "VaT_VATSys", VATSys, "VaT_VATSysDoVAT", VATSysDoVAT,
                       "VaT_Brutto", Brutto, "VaT_BruttoSys", BruttoSys, "VaT_BruttoSysDoVAT", BruttoSysDoVAT,
                       "VaT_KatID", Kategoria?.ID, "VaT_KatOpis", KatOpis, "VaT_Kat2ID", Kategoria2?.ID, "VaT_Kat2Opis", Kat2Opis,
                       "VaT_RodzajZakupu", RodzajZakupu, "VaT_Odliczenia", Odliczenia)
        End Sub

    End Class

End Namespace
