' Adds one VAT-register line to an Optima VAT document (CDNRVAT.VATClass) and fills it from one
' row of imported data. Each form field with a double-underscore name names a source column; the
' value "BRAK" (compared trimmed, any case) means the property is not set, and a value starting
' with "@" supplies the text after it as a fixed value instead of a column. The stVAT code picks
' which group of amount columns is read: 0, 5, 8 and 23 for those rates, -3 and -4 for non-taxable
' and exempt net, -2 for gross, -1 for the generic net/VAT columns, and -99 for a transport line
' that has its own column set. After the amounts, the status, deduction and purchase-kind columns
' can still overwrite the flag and codes set earlier, except on the transport path, which returns
' before them.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class Form1

    Inherits JK_Bibliotekax_4.Form_Pusta

#Region "PROCEDURY glowne"

    ''' <summary>
    ''' Fills a new element of rVat from wiersz. stVAT is both the branch selector and, when the
    ''' rate field is "BRAK", the rate itself. Categories are looked up through the shared Optima
    ''' session JK_OPT_Sesja, so that session must be open before this is called.
    ''' </summary>
    Private Sub Dodaj_Element(ByVal stVAT As Integer, ByRef rVat As CDNRVAT.VATClass, ByVal wiersz As DataRow)
        Try
            ' The element is added to rVat.Elementy before any value is read, so if a later step
            ' throws, the element stays in the collection with only the properties set up to that
            ' point.
            Dim RElementy As CDNRVAT.VATElement = rVat.Elementy.AddNew
            Dim KATEG_obj As CDNHeal.Kategoria
            Dim KATEG2_obj As CDNHeal.Kategoria

            ' Transport lines (-99) skip the general category and description fields because the
            ' -99 branch below sets them from the transport fields instead.
            If stVAT <> -99 Then
                ' KATEGORIA 
                If (__Kategoria_Poz.Trim.ToUpper <> "BRAK") Then
                    ' "@KOD" looks up a fixed category code. Any other value names the column
                    ' whose cell holds the code.
                    If Mid(__Kategoria_Poz.Trim.ToUpper, 1, 1) = "@" Then
                        ' The fixed code is upper-cased and placed in the Kat_KodSzczegol filter
                        ' as it stands, so it must not contain a single quote.
                        KATEG_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & Mid(__Kategoria_Poz.Trim.ToUpper, 2) & "'")
                    Else
                        ' The cell text keeps its case, and its single quotes are doubled so that
                        ' a code such as O'K stays inside the quoted filter literal. A null cell
                        ' becomes an empty string through & "".
                        KATEG_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & (wiersz(__Kategoria_Poz) & "").Replace("'", "''") & "'")
                    End If
                    ' Kategoria is only assigned when the field is not "BRAK". Otherwise the
                    ' element keeps whatever category AddNew gave it.
                    RElementy.Kategoria = KATEG_obj
                End If

                'OPIS KATEGORII
                If __Kategoria_Poz_Opis.Trim.ToUpper <> "BRAK" Then
                    ' Unlike the category code, the fixed description after "@" is only trimmed,
                    ' not upper-cased, so its original case is kept.
                    If Mid(__Kategoria_Poz_Opis.Trim, 1, 1) = "@" Then
                        RElementy.KatOpis = Mid(__Kategoria_Poz_Opis.Trim, 2)
                    Else
                        RElementy.KatOpis = wiersz(__Kategoria_Poz_Opis) & ""
                    End If
                End If

                ' The second category and its description follow the same "BRAK"/"@"/column rules
                ' as the first pair and fill Kategoria2 and Kat2Opis.
                If __Kategoria_Poz2.Trim.ToUpper <> "BRAK" Then
                    If Mid(__Kategoria_Poz2.Trim.ToUpper, 1, 1) = "@" Then
                        KATEG2_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & Mid(__Kategoria_Poz2.Trim.ToUpper, 2) & "'")
                    Else
                        KATEG2_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & (wiersz(__Kategoria_Poz2) & "").Replace("'", "''") & "'")
                    End If
                    RElementy.Kategoria2 = KATEG2_obj
                End If

                'OPIS KATEGORII
                If __Kategoria_Poz2_Opis.Trim.ToUpper <> "BRAK" Then
                    If Mid(__Kategoria_Poz2_Opis.Trim, 1, 1) = "@" Then
                        RElementy.Kat2Opis = Mid(__Kategoria_Poz2_Opis.Trim, 2)
                    Else
                        RElementy.Kat2Opis = wiersz(__Kategoria_Poz2_Opis) & ""
                    End If
                End If
            End If


            ' STAWKA VAT
            If __STAWKA_VAT.Trim.ToUpper <> "BRAK" Then
                ' A fixed rate is given as "@NP", "@ZW" or "@number". NP and ZW both store rate 0
                ' and differ only in Flaga: 4 for NP, 1 for ZW.
                If Mid(__STAWKA_VAT.Trim.ToUpper, 1, 1) = "@" Then
                    If Mid(__STAWKA_VAT, 2).Trim.ToUpper = "NP" Or Mid(__STAWKA_VAT, 2).Trim.ToUpper = "ZW" Then
                        If Mid(__STAWKA_VAT, 2).Trim.ToUpper = "NP" Then
                            RElementy.Stawka = 0
                            RElementy.Flaga = 4
                        Else
                            RElementy.Stawka = 0
                            RElementy.Flaga = 1
                        End If
                    Else
                        ' The percent sign is removed and dots become commas before CDbl, so
                        ' "@8.5%" gives "8,5" and then 8.5 under a culture that uses a comma as
                        ' its decimal separator.
                        RElementy.Stawka = CDbl(Mid(__STAWKA_VAT, 2).Replace("%", "").Trim.Replace(".", ","))
                    End If
                Else
                    ' The rate column is read the same way, with NP and ZW recognised after
                    ' trimming and upper-casing the cell.
                    If wiersz(__STAWKA_VAT).ToString.Trim.ToUpper = "NP" Or wiersz(__STAWKA_VAT).ToString.Trim.ToUpper = "ZW" Then
                        If wiersz(__STAWKA_VAT).ToString.Trim.ToUpper = "NP" Then
                            RElementy.Stawka = 0
                            RElementy.Flaga = 4
                        Else
                            RElementy.Stawka = 0
                            RElementy.Flaga = 1
                        End If
                    Else
                        Try
                            ' A value below 1 is taken as a fraction: "0.23" becomes "0,23", which
                            ' is below 1, so the rate is 0.23 * 100 = 23. A value of 1 or more,
                            ' such as "23", is stored as it is.
                            If (wiersz(__STAWKA_VAT) & "").Replace(".", ",") < 1 Then
                                RElementy.Stawka = (wiersz(__STAWKA_VAT) & "").Replace(".", ",") * 100
                            Else
                                RElementy.Stawka = (wiersz(__STAWKA_VAT) & "").Replace("%", "").Replace(".", ",")
                            End If

                        Catch ex As Exception
                            ' If the comparison cannot convert the text, for example "23%", the
                            ' fallback strips "%" and stores "23". A cell that still cannot be
                            ' converted throws again here and ends the method in the outer Catch.
                            RElementy.Stawka = (wiersz(__STAWKA_VAT) & "").Replace("%", "").Replace(".", ",")
                        End Try
                    End If
                End If
            Else
                ' With no rate field, the stVAT code itself becomes the rate (0, 5, 8, 23 and so
                ' on). -1 is skipped so that the element's rate is left as it was.
                If stVAT <> -1 Then
                    RElementy.Stawka = stVAT
                End If

            End If


            ' This runs after the rate has been set, so a gross-only import keeps the parsed rate
            ' but reads its amounts from the -2 (gross) branch, whatever code the caller passed.
            If __Tylko_Kwota_Brutto = True Then
                stVAT = -2
            End If

            ' Each branch reads only its own column fields. A code not listed falls to Case Else
            ' and leaves the element with just its categories and rate.
            Select Case stVAT
                Case 0 ' VAT 0 !!!
                    ' The Do loop runs exactly once, because both paths end with Exit Do. It only
                    ' groups the zero-rate variants.
                    Do
                        ' Flag 4 here comes from an NP rate parsed above. The rate (the fixed "@"
                        ' value or the rate column) is read again to pick the NP or ZW column set.
                        If RElementy.Flaga = 4 Then
                            If If(Mid(__STAWKA_VAT.Trim, 1, 1) = "@", Mid(__STAWKA_VAT, 2), wiersz(__STAWKA_VAT).ToString).Trim.ToUpper = "NP" Then
                                ' NP net amount, plus system-currency amounts when the row's
                                ' currency is not PLN.
                                If __NETTOWal_NP.Trim.ToUpper <> "BRAK" Then
                                    RElementy.Netto = (wiersz(__NETTOWal_NP) & "").Replace(".", ",")
                                End If
                                If __Waluta.Trim.ToUpper <> "BRAK" Then
                                    ' The currency cell is compared exactly with "PLN" here,
                                    ' without trimming or upper-casing. A cell such as "pln" is
                                    ' therefore treated as a foreign currency and the
                                    ' system-currency columns are read.
                                    If (wiersz(__Waluta) & "") <> "PLN" Then
                                        If __NettoSys_NP.Trim.ToUpper <> "BRAK" Then
                                            RElementy.NettoSys = (wiersz(__NettoSys_NP) & "").Replace(".", ",")
                                        End If
                                        If __NettoSysDoVAT_NP.Trim.ToUpper <> "BRAK" Then
                                            RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_NP) & "").Replace(".", ",")
                                        End If
                                    End If
                                End If
                            Else
                                ' The ZW net value is assigned without turning dots into commas,
                                ' unlike the other amount columns.
                                If __NETTOWal_ZW.Trim.ToUpper <> "BRAK" Then
                                    RElementy.Netto = wiersz(__NETTOWal_ZW) & ""
                                End If
                                If __Waluta.Trim.ToUpper <> "BRAK" Then
                                    If (wiersz(__Waluta) & "") <> "PLN" Then
                                        If __NettoSys_ZW.Trim.ToUpper <> "BRAK" Then
                                            RElementy.NettoSys = (wiersz(__NettoSys_ZW) & "").Replace(".", ",")
                                        End If
                                        If __NettoSysDoVAT_ZW.Trim.ToUpper <> "BRAK" Then
                                            RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_ZW) & "").Replace(".", ",")
                                        End If
                                    End If
                                End If

                            End If
                            Exit Do
                        Else
                            ' Any flag other than 4 (exempt, or no NP/ZW rate given) reads the
                            ' plain zero-rate column set.
                            If __NETTOWal_0.Trim.ToUpper <> "BRAK" Then
                                RElementy.Netto = (wiersz(__NETTOWal_0) & "").Replace(".", ",")
                            End If
                            If __Waluta.Trim.ToUpper <> "BRAK" Then
                                If (wiersz(__Waluta) & "") <> "PLN" Then
                                    If __NettoSys_0.Trim.ToUpper <> "BRAK" Then
                                        RElementy.NettoSys = (wiersz(__NettoSys_0) & "").Replace(".", ",")
                                    End If
                                    If __NettoSysDoVAT_0.Trim.ToUpper <> "BRAK" Then
                                        RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_0) & "").Replace(".", ",")
                                    End If
                                End If
                            End If
                            Exit Do
                        End If
                    Loop
                ' Transport lines read categories, descriptions, rate and amounts from their own
                ' *_Transport fields, using the same "BRAK"/"@"/column rules as the general fields
                ' above.
                Case -99
                    ' TRANSPORT

                    ' KATEGORIA 
                    If (__Kategoria_Poz_Transport.Trim.ToUpper <> "BRAK") Then
                        If Mid(__Kategoria_Poz_Transport.Trim.ToUpper, 1, 1) = "@" Then
                            KATEG_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & Mid(__Kategoria_Poz_Transport.Trim.ToUpper, 2) & "'")
                        Else
                            KATEG_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & (wiersz(__Kategoria_Poz_Transport) & "").Replace("'", "''") & "'")
                        End If
                        RElementy.Kategoria = KATEG_obj
                    End If

                    'OPIS KATEGORII
                    If __Kategoria_Poz_Opis_Transport.Trim.ToUpper <> "BRAK" Then
                        If Mid(__Kategoria_Poz_Opis_Transport.Trim, 1, 1) = "@" Then
                            RElementy.KatOpis = Mid(__Kategoria_Poz_Opis_Transport.Trim, 2)
                        Else
                            RElementy.KatOpis = wiersz(__Kategoria_Poz_Opis_Transport) & ""
                        End If
                    End If

                    If __Kategoria_Poz2_Transport.Trim.ToUpper <> "BRAK" Then
                        If Mid(__Kategoria_Poz2_Transport.Trim.ToUpper, 1, 1) = "@" Then
                            KATEG2_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & Mid(__Kategoria_Poz2_Transport.Trim.ToUpper, 2) & "'")
                        Else
                            KATEG2_obj = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Sesja.createObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & (wiersz(__Kategoria_Poz2_Transport) & "").Replace("'", "''") & "'")
                        End If
                        RElementy.Kategoria2 = KATEG2_obj
                    End If

                    'OPIS KATEGORII
                    If __Kategoria_Poz2_Opis_Transport.Trim.ToUpper <> "BRAK" Then
                        If Mid(__Kategoria_Poz2_Opis_Transport.Trim, 1, 1) = "@" Then
                            RElementy.Kat2Opis = Mid(__Kategoria_Poz2_Opis_Transport.Trim, 2)
                        Else
                            RElementy.Kat2Opis = wiersz(__Kategoria_Poz2_Opis_Transport) & ""
                        End If
                    End If

                    ' STAWKA VAT
                    If __STAWKA_VAT_Transport.Trim.ToUpper <> "BRAK" Then
                        ' The transport rate is parsed exactly like the general rate. When its
                        ' field is "BRAK", the rate set from the general fields (or from stVAT)
                        ' stays in place.
                        If Mid(__STAWKA_VAT_Transport.Trim.ToUpper, 1, 1) = "@" Then
                            If Mid(__STAWKA_VAT_Transport, 2).Trim.ToUpper = "NP" Or Mid(__STAWKA_VAT_Transport, 2).Trim.ToUpper = "ZW" Then
                                If Mid(__STAWKA_VAT_Transport, 2).Trim.ToUpper = "NP" Then
                                    RElementy.Stawka = 0
                                    RElementy.Flaga = 4
                                Else
                                    RElementy.Stawka = 0
                                    RElementy.Flaga = 1
                                End If
                            Else
                                RElementy.Stawka = CDbl(Mid(__STAWKA_VAT_Transport, 2).Replace("%", "").Trim.Replace(".", ","))
                            End If
                        Else
                            If wiersz(__STAWKA_VAT_Transport).ToString.Trim.ToUpper = "NP" Or wiersz(__STAWKA_VAT_Transport).ToString.Trim.ToUpper = "ZW" Then
                                If wiersz(__STAWKA_VAT_Transport).ToString.Trim.ToUpper = "NP" Then
                                    RElementy.Stawka = 0
                                    RElementy.Flaga = 4
                                Else
                                    RElementy.Stawka = 0
                                    RElementy.Flaga = 1
                                End If
                            Else
                                Try
                                    If (wiersz(__STAWKA_VAT_Transport) & "").Replace(".", ",") < 1 Then
                                        RElementy.Stawka = (wiersz(__STAWKA_VAT_Transport) & "").Replace(".", ",") * 100
                                    Else
                                        RElementy.Stawka = (wiersz(__STAWKA_VAT_Transport) & "").Replace("%", "").Replace(".", ",")
                                    End If
                                Catch ex As Exception
                                    RElementy.Stawka = (wiersz(__STAWKA_VAT_Transport) & "").Replace("%", "").Replace(".", ",")
                                End Try
                            End If
                        End If
                    End If
                    ' The purchase kind is fixed at 4, the same code the purchase-kind mapping
                    ' below gives to "USŁUGI". Transport lines read no system-currency amounts.
                    RElementy.RodzajZakupu = 4
                    If __NETTOWal_Transport.Trim.ToUpper <> "BRAK" Then
                        RElementy.Netto = (wiersz(__NETTOWal_Transport) & "").Replace(".", ",")
                    End If
                    If __VATWal_Transport.Trim.ToUpper <> "BRAK" Then
                        RElementy.VAT = (wiersz(__VATWal_Transport) & "").Replace(".", ",")
                    End If
                    ' Returning here skips the status, deduction and purchase-kind steps, so a
                    ' transport line's flag and purchase kind come only from this branch and the
                    ' rate parsing.
                    Exit Sub
                ' The 5, 8 and 23 branches share one pattern. They read net and VAT in the
                ' document currency, then four system-currency amounts only when the row's
                ' currency is not exactly "PLN".
                Case 5 ' VAT 5 !!!
                    If __NETTOWal_5.Trim.ToUpper <> "BRAK" Then
                        RElementy.Netto = (wiersz(__NETTOWal_5) & "").Replace(".", ",")
                    End If
                    If __VATWal_5.Trim.ToUpper <> "BRAK" Then
                        RElementy.VAT = (wiersz(__VATWal_5) & "").Replace(".", ",")
                    End If
                    If __Waluta.Trim.ToUpper <> "BRAK" Then
                        If (wiersz(__Waluta) & "") <> "PLN" Then
                            If __NettoSys_5.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSys = (wiersz(__NettoSys_5) & "").Replace(".", ",")
                            End If
                            If __NettoSysDoVAT_5.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_5) & "").Replace(".", ",")
                            End If
                            If __VATSys_5.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSys = (wiersz(__VATSys_5) & "").Replace(".", ",")
                            End If
                            If __VATSysDoVAT_5.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSysDoVAT = (wiersz(__VATSysDoVAT_5) & "").Replace(".", ",")
                            End If
                        End If
                    End If
                ' Same steps as the 5% branch, using the *_8 column fields.
                Case 8 ' VAT 8 !!!
                    If __NETTOWal_8.Trim.ToUpper <> "BRAK" Then
                        RElementy.Netto = (wiersz(__NETTOWal_8) & "").Replace(".", ",")
                    End If
                    If __VATWal_8.Trim.ToUpper <> "BRAK" Then
                        RElementy.VAT = (wiersz(__VATWal_8) & "").Replace(".", ",")
                    End If
                    If __Waluta.Trim.ToUpper <> "BRAK" Then
                        If (wiersz(__Waluta) & "") <> "PLN" Then
                            If __NettoSys_8.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSys = (wiersz(__NettoSys_8) & "").Replace(".", ",")
                            End If
                            If __NettoSysDoVAT_8.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_8) & "").Replace(".", ",")
                            End If
                            If __VATSys_8.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSys = (wiersz(__VATSys_8) & "").Replace(".", ",")
                            End If
                            If __VATSysDoVAT_8.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSysDoVAT = (wiersz(__VATSysDoVAT_8) & "").Replace(".", ",")
                            End If
                        End If
                    End If
                ' Same steps as the 5% branch, using the *_23 column fields.
                Case 23 ' VAT 23 !!!
                    If __NETTOWal_23.Trim.ToUpper <> "BRAK" Then
                        RElementy.Netto = (wiersz(__NETTOWal_23) & "").Replace(".", ",")
                    End If
                    If __VATWal_23.Trim.ToUpper <> "BRAK" Then
                        RElementy.VAT = (wiersz(__VATWal_23) & "").Replace(".", ",")
                    End If
                    If __Waluta.Trim.ToUpper <> "BRAK" Then
                        If (wiersz(__Waluta) & "") <> "PLN" Then
                            If __NettoSys_23.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSys = (wiersz(__NettoSys_23) & "").Replace(".", ",")
                            End If
                            If __NettoSysDoVAT_23.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_23) & "").Replace(".", ",")
                            End If
                            If __VATSys_23.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSys = (wiersz(__VATSys_23) & "").Replace(".", ",")
                            End If
                            If __VATSysDoVAT_23.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSysDoVAT = (wiersz(__VATSysDoVAT_23) & "").Replace(".", ",")
                            End If
                        End If
                    End If
                ' Non-taxable net: the flag and the zero rate are forced here whatever the rate
                ' field gave, and no VAT amount is read.
                Case -3 ' Netto NP
                    RElementy.Flaga = 4
                    RElementy.Stawka = 0
                    If __NETTOWal_NP.Trim.ToUpper <> "BRAK" Then
                        RElementy.Netto = (wiersz(__NETTOWal_NP) & "").Replace(".", ",")
                    End If
                    If __Waluta.Trim.ToUpper <> "BRAK" Then
                        If (wiersz(__Waluta) & "") <> "PLN" Then
                            If __NettoSys_NP.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSys = (wiersz(__NettoSys_NP) & "").Replace(".", ",")
                            End If
                            If __NettoSysDoVAT_NP.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_NP) & "").Replace(".", ",")
                            End If
                        End If
                    End If
                ' Exempt net: Flaga 1 with a zero rate, read from the ZW column set. No VAT amount
                ' is read.
                Case -4 ' Netto ZW
                    RElementy.Flaga = 1
                    RElementy.Stawka = 0
                    If __NETTOWal_ZW.Trim.ToUpper <> "BRAK" Then
                        RElementy.Netto = (wiersz(__NETTOWal_ZW) & "").Replace(".", ",")
                    End If
                    If __Waluta.Trim.ToUpper <> "BRAK" Then
                        If (wiersz(__Waluta) & "") <> "PLN" Then
                            If __NettoSys_ZW.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSys = (wiersz(__NettoSys_ZW) & "").Replace(".", ",")
                            End If
                            If __NettoSysDoVAT_ZW.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT_ZW) & "").Replace(".", ",")
                            End If
                        End If
                    End If
                ' Gross-only branch: only Brutto and its two system-currency counterparts are set.
                Case -2 ' BRUTTO
                    If __BRUTTOWal.Trim.ToUpper <> "BRAK" Then
                        RElementy.Brutto = (wiersz(__BRUTTOWal) & "").Replace(".", ",")
                    End If
                    If __Waluta.Trim.ToUpper <> "BRAK" Then
                        ' A fixed "@" currency field means the system-currency gross columns are
                        ' read for every row, without checking the currency value. Only a
                        ' column-based currency is checked against PLN.
                        If Mid(__Waluta, 1, 1).Trim = "@" Then
                            If __BRUTTOSys.Trim.ToUpper <> "BRAK" Then
                                RElementy.BruttoSys = (wiersz(__BRUTTOSys) & "").Replace(".", ",")
                            End If
                            If __BRUTTOSysDoVAT.Trim.ToUpper <> "BRAK" Then
                                RElementy.BruttoSysDoVAT = (wiersz(__BRUTTOSysDoVAT) & "").Replace(".", ",")
                            End If
                        Else
                            If (wiersz(__Waluta) & "") <> "PLN" Then
                                If __BRUTTOSys.Trim.ToUpper <> "BRAK" Then
                                    RElementy.BruttoSys = (wiersz(__BRUTTOSys) & "").Replace(".", ",")
                                End If
                                If __BRUTTOSysDoVAT.Trim.ToUpper <> "BRAK" Then
                                    RElementy.BruttoSysDoVAT = (wiersz(__BRUTTOSysDoVAT) & "").Replace(".", ",")
                                End If
                            End If
                        End If
                    End If
                ' Generic net/VAT columns. Here the currency cell is trimmed and upper-cased
                ' before the check, so " pln" counts as PLN in this branch but not in the others.
                Case -1
                    If __NETTOWal.Trim.ToUpper <> "BRAK" Then
                        RElementy.Netto = (wiersz(__NETTOWal) & "").Replace(".", ",")
                    End If
                    If __VATWal.Trim.ToUpper <> "BRAK" Then
                        RElementy.VAT = (wiersz(__VATWal) & "").Replace(".", ",")
                    End If
                    If __Waluta.Trim.ToUpper <> "BRAK" Then
                        If (wiersz(__Waluta) & "").Trim.ToUpper <> "PLN" Then
                            If __NettoSys.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSys = (wiersz(__NettoSys) & "").Replace(".", ",")
                            End If
                            If __NettoSysDoVAT.Trim.ToUpper <> "BRAK" Then
                                RElementy.NettoSysDoVAT = (wiersz(__NettoSysDoVAT) & "").Replace(".", ",")
                            End If
                            If __VATSys.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSys = (wiersz(__VATSys) & "").Replace(".", ",")
                            End If
                            If __VATSysDoVAT.Trim.ToUpper <> "BRAK" Then
                                RElementy.VATSysDoVAT = (wiersz(__VATSysDoVAT) & "").Replace(".", ",")
                            End If
                        End If
                    End If
                ' Unknown codes add no amounts. The element still gets the status and deduction
                ' settings below.
                Case Else
                    ' Do nothing
            End Select

            ' STATUS
            If __Status_VAT.Trim.ToUpper <> "BRAK" Then
                ' The status column overrides the flag set by the rate: ZWOLNIONA gives 1,
                ' OPODATKOWANA gives 2 and NIE PODLEGA gives 4, matching the ZW and NP flags used
                ' above. The cell is upper-cased but not trimmed, and any other text leaves the
                ' flag unchanged.
                Select Case wiersz(__Status_VAT).ToString.ToUpper
                    Case "ZWOLNIONA"
                        RElementy.Flaga = 1
                    Case "OPODATKOWANA"
                        RElementy.Flaga = 2
                    Case "NIE PODLEGA"
                        RElementy.Flaga = 4
                End Select
            End If

            ' Odliczenia proporcja
            If ComboBox1.Text = "Sprzedaż" Then
                ' For sales documents (chosen by the combo box text), the proportion column
                ' decides Odliczenia: UWZGLĘDNIAJ gives 1, NIE UWZGLĘDNIAJ gives 0 and TYLKO W
                ' MIANOWNIKU gives 2. Unmatched text leaves the value untouched.
                If __UWZ_W_PROPORCJI.Trim.ToUpper <> "BRAK" Then
                    Select Case wiersz(__UWZ_W_PROPORCJI).ToString.ToUpper
                        Case "UWZGLĘDNIAJ"
                            RElementy.Odliczenia = 1
                        Case "NIE UWZGLĘDNIAJ"
                            RElementy.Odliczenia = 0
                        Case "TYLKO W MIANOWNIKU"
                            RElementy.Odliczenia = 2
                    End Select
                End If
            Else
                ' For every other document type, the deduction column maps TAK to 1, NIE to 0 and
                ' WARUNKOWO to 2, using the same codes as the sales branch.
                If __ODLICZENIA_VAT.Trim.ToUpper <> "BRAK" Then
                    Select Case wiersz(__ODLICZENIA_VAT).ToString.ToUpper
                        Case "TAK"
                            RElementy.Odliczenia = 1
                        Case "NIE"
                            RElementy.Odliczenia = 0
                        Case "WARUNKOWO"
                            RElementy.Odliczenia = 2
                    End Select
                End If

                ' zakup
                If __Rodzaj_zakupu.Trim.ToUpper <> "BRAK" Then
                    ' The purchase-kind cell is upper-cased before the user's mapping is applied,
                    ' so the mapping works on upper-case text.
                    Dim pom_zakup As String = wiersz(__Rodzaj_zakupu).ToString.ToUpper
                    ' Each mapping pair with both sides non-blank replaces every occurrence of its
                    ' upper-cased source text, in list order. For example, with the pair
                    ' (MATERIAŁY, TOWARY), the cell "materiały" becomes "MATERIAŁY" and then
                    ' "TOWARY", which gives code 1. Because this is substring replacement, a pair
                    ' also changes text inside longer values, and later pairs see the output of
                    ' earlier ones.
                    For Each x In __Rodzaj_zakupu_Mapowanie
                        If x(0).ToString.Trim.ToUpper <> "" And x(1).ToString.Trim.ToUpper <> "" Then
                            pom_zakup = pom_zakup.Replace(x(0).ToString.Trim.ToUpper, x(1).ToString.Trim.ToUpper)
                        End If
                    Next
                    ' Only an exact match after mapping sets a code from 1 to 7. Anything else
                    ' leaves RodzajZakupu as it was.
                    Select Case pom_zakup.ToUpper
                        Case "TOWARY"
                            RElementy.RodzajZakupu = 1
                        Case "INNE"
                            RElementy.RodzajZakupu = 2
                        Case "ŚRODKI TRWAŁE"
                            RElementy.RodzajZakupu = 3
                        Case "USŁUGI"
                            RElementy.RodzajZakupu = 4
                        Case "ŚRODKI TRANSPORTU"
                            RElementy.RodzajZakupu = 5
                        Case "NIERUCHOMOŚCI"
                            RElementy.RodzajZakupu = 6
                        Case "PALIWO"
                            RElementy.RodzajZakupu = 7
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Any exception stops filling at the step that failed and is handed to oo without
            ' being rethrown. The caller therefore gets no error, and the partly filled element
            ' remains in rVat.Elementy.
            JK_Bibliotekax_4.Module_JK_Funkcje.oo()
        End Try
    End Sub

#End Region

End Class
