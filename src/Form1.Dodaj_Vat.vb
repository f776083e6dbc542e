' Turns the rows of _DataTable into VAT register records through a session object, grouping
' consecutive rows that share the counterparty code and document number into one record. The first
' row of a group creates the record and fills its header: type, register, counterparty, payment,
' dates, settlement kind, currency, category and correction. Every row of the group then adds
' amount lines and JPK codes to that record. A record is finished only when the next group starts
' or the loop ends: it is checked for duplicates and deleted from the session if one is found, or
' else counted toward a batch that is saved and replaced by a fresh session once it reaches the
' configured size. Column mappings set to BRAK are skipped, and progress and errors are reported
' through Form_Status_Dodaj_Opis.
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Sesja_Optima
Imports JK_Bibliotekax_4.JK_Tools
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Struktury_Ogolne
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Ini
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Komponent
Imports JK_Bibliotekax_4.Module_JK_DataGridView
Imports JK_Bibliotekax_4.JK_Handel_GT
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

#Region "DODAJ DOKUMENT VAT - metoda"

    ''' <summary>
    ''' With an empty _DataTable the method only shows and clears the status label. It reads the
    ''' column-mapping fields, JK_OPT_Login and the ComboBox1 mode set elsewhere in Form1, and it
    ''' replaces JK_OPT_Sesja, so those fields must be filled before it is called.
    ''' </summary>
    Public Sub Dodaj_Vat()
        '----------------------------------------------------------------------
        If _DataTable.Rows.Count > 0 Then
            ' The row count is reported once, before the loop; IIf adds the demo note only when
            ' _Czy_Wersja_Demo is set.
            Form_Status_Dodaj_Opis("" & IIf(_Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & _DataTable.Rows.Count & IIf(_Czy_Wersja_Demo, " - wersja DEMO przenosi max 5 dokumentów.", ""), False, "", False, False)

            '----------------------------------------------------------------------
            Dim Podmiot_Kod_Wartosc_Poprzedni As String = "**********"
            Dim Dokument_Poprzedni As String = ""
            ' True while a record created for an earlier group is still open in the session and
            ' not yet checked, saved or deleted; both the group switch and the block after the
            ' loop act only when it is set.
            Dim Czy_Jest_Poprzednik As Boolean = False
            ' Holds the open record across loop iterations, so the later rows of a group add their
            ' lines to it; it stays Nothing until the first group starts.
            Dim VAT As CDNRVAT.VATClass
            '----------------------------------------------------------------------
            JK_OPT_Sesja = JK_OPT_Login.CreateSession
            ' Counts rows reached, for the progress messages only.
            Dim i_Il_Doc As Integer = 0
            ' Counts finished, non-duplicate records since the current session was opened; it is
            ' reset together with the new session.
            Dim i_Il_Doc_W_Partii As Integer = 0
            ' The batch size is read from the registry as text and converted to Integer on
            ' assignment. With a value of 1 or less, each finished non-duplicate record triggers a
            ' Save at once; a setting of 50 saves on every fiftieth.
            Dim Co_Ile_Zapisywac_Rekordy As Integer = Rejestr_Odczytaj("Co ile dokumentów zapisywać do bazy", False).ToString.Trim
            '----------------------------------------------------------------------
            Dim Kontrahent1 As CDNHeal.Kontrahent
            Dim Dokument_WSTAW As String = ""
            ' Reset before each check so that a result from the previous record cannot carry over.
            Dim DuplikatVATEx As String = ""

            '----------------------------------------------------------------------
            For Each r As DataRow In _DataTable.Rows
                '------------------------------------------------------------------
                Try
                    '--------------------------------------------------------------
                    '------------- PODMIOT [ Kod ] - dane --------------------------
                    '--------------------------------------------------------------
                    __Podmiot_Kod_Wartosc = ""
                    ' __Podmiot_pom lists the mapped column names. r(_kol) throws for an unknown
                    ' column; the Catch logs it, and the code keeps whatever parts were joined so
                    ' far.
                    For Each _kol As String In __Podmiot_pom
                        ' A DBNull cell becomes an empty string through ToString. An empty middle
                        ' column leaves two spaces between its neighbours, because only the ends
                        ' are trimmed later, e.g. "A", "" and "B" give "A  B".
                        __Podmiot_Kod_Wartosc &= " " & If(r(_kol), "").ToString.Trim
                    Next
                    ' The code is the mapped columns joined with spaces, trimmed, cut to 20
                    ' characters and trimmed again. For example, "ABC" and "12345678901234567890"
                    ' give "ABC 12345678901234567890", cut to "ABC 1234567890123456".
                    __Podmiot_Kod_Wartosc = Mid(__Podmiot_Kod_Wartosc.Trim, 1, 20).Trim
                Catch ex As Exception
                    Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot; " & ex.Message, False, "", False, False)
                End Try
                '------------------------------------------------------------------
                Try
                    '--------------------------------------------------------------
                    '------------- PODMIOT [ NAZWA ] - dane --------------------------
                    '--------------------------------------------------------------
                    __Podmiot_Nazwa_Wartosc = ""
                    ' The name is built the same way as the code but is not shortened, e.g.
                    ' "Alpha" and "Beta Ltd" give "Alpha Beta Ltd".
                    For Each _kol As String In __Podmiot_Nazwa_pom
                        __Podmiot_Nazwa_Wartosc &= " " & If(r(_kol), "").ToString.Trim
                    Next
                    __Podmiot_Nazwa_Wartosc = __Podmiot_Nazwa_Wartosc.Trim
                Catch ex As Exception
                    Form_Status_Dodaj_Opis("#CBłąd w zapisie konfiguracji pola: Podmiot_Nazwa; " & ex.Message, False, "", False, False)
                End Try
                '------------------------------------------------------------------
                Try
                    '--------------------------------------------------------------
                    'Odszukanie PODMIOTU: "CDN.Kontrahenci" - Rozbicie na: Dokument {Numer}
                    '--------------------------------------------------------------
                    Dokument_WSTAW = ""
                    ' Sale mode takes the number from __Numer_Przy and any other mode from
                    ' __Numer_Kosz; when the chosen mapping is BRAK the number stays empty, and
                    ' rows then group by counterparty code alone.
                    If ComboBox1.Text = "Sprzedaż" Then
                        If Not __Numer_Przy.Trim.ToUpper = "BRAK" Then Dokument_WSTAW = If(r(__Numer_Przy), "").ToString
                    Else
                        If Not __Numer_Kosz.Trim.ToUpper = "BRAK" Then Dokument_WSTAW = If(r(__Numer_Kosz), "").ToString
                    End If

                    '--------------------------------------------------------------
                    i_Il_Doc += 1
                    ' i_Il_Doc counts every row that reaches this point, including rows that join
                    ' an open record, so the progress shows rows rather than records.
                    Form_Status_Dodaj_Opis("Generuję zapisy vat (" & i_Il_Doc & " z " & _DataTable.Rows.Count & ") dla: " & __Podmiot_Kod_Wartosc & " Nr dokumentu: " & Dokument_WSTAW, False, "", False, False)
                    ' The status strip shows the same progress on two lines.
                    TSL_Status.Text = "Generuję zapisy vat (" & i_Il_Doc & " z " & _DataTable.Rows.Count & ") nr dok: " & Dokument_WSTAW & vbNewLine & "dla: " & __Podmiot_Kod_Wartosc
                    ' DoEvents lets the form repaint the status text and handle pending UI events,
                    ' so UI handlers can run in the middle of the loop.
                    My.Application.DoEvents()

                    ' GENEROWANIE VAT: "CDN.RejestryVat" ---------------------------
                    If Podmiot_Kod_Wartosc_Poprzedni <> __Podmiot_Kod_Wartosc Or _
                       Dokument_Poprzedni <> Dokument_WSTAW Then
                        '--------------------------------------------------------------
                        'Zapis poprzednio doklejonej sesji ... 
                        '--------------------------------------------------------------
                        If Czy_Jest_Poprzednik = True Then
                            ' Cleared before the record is finished; it is set again at the end of
                            ' this block once the next record is created.
                            Czy_Jest_Poprzednik = False
                            '--------------------------------------------------------------
                            DuplikatVATEx = ""
                            ' The duplicate check runs only when configured as "TAK". An empty
                            ' result means no duplicate. Otherwise the result is used as an ID
                            ' list inside an SQL IN clause below. A failed check is handled as for
                            ' the last record: the record counts as a duplicate.
                            If __SprawdzDuplikatVATEx.Trim.ToUpper = "TAK" Then
                                Try
                                    DuplikatVATEx = VAT.SprawdzDuplikatVATEx(0)
                                Catch ex As Exception
                                    DuplikatVATEx = VAT.ID
                                    Form_Status_Dodaj_Opis("#CBłąd kontroli duplikatów zapisu VAT! - (" & VAT.Dokument & ")", False, "", False, False)
                                End Try
                            End If
                            '--------------------------------------------------------------
                            If DuplikatVATEx = "" Then
                                ' Only records to be saved count toward the batch.
                                i_Il_Doc_W_Partii += 1
                                ' With a batch size of 3, the third, sixth and ninth counted
                                ' records each trigger a Save. No Save runs for the earlier
                                ' records of a batch, so they wait in the session for this call.
                                If i_Il_Doc_W_Partii >= Co_Ile_Zapisywac_Rekordy Then
                                    ' A failed Save is only logged. The counter still equals the
                                    ' batch size, so the check below still opens a new session and
                                    ' resets the counter, and the failed batch is left behind.
                                    Try
                                        '--------------------------------------------------------------
                                        Form_Status_Dodaj_Opis("Zapis danych do SQL-a (Sesja.Save) ...", False, "", False, False)
                                        '--------------------------------------------------------------
                                        JK_OPT_Sesja.Save()
                                        '--------------------------------------------------------------
                                        JK_Redukuj_Pamiec()
                                        '--------------------------------------------------------------
                                        Form_Status_Dodaj_Opis("#ZZapisano dokument - (" & VAT.Dokument & ")", False, "", False, False)
                                        '--------------------------------------------------------------
                                    Catch ex As Exception
                                        If IsNothing(ex.InnerException) = False Then
                                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (Sesja.Save) " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False, "", False, False)
                                        Else
                                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (Sesja.Save) " & vbNewLine & ex.Message, False, "", False, False)
                                        End If
                                    End Try
                                End If
                            Else
                                ' Reads the number and document of the existing records reported
                                ' as duplicates, so they can be listed in the log. The duplicate
                                ' record itself is taken out of the session, so no Save writes it.
                                JK_OPT_Sesja.CreateObject("CDN.RejestryVat").Delete(VAT)
                                ' Each row found for the duplicate IDs adds one entry to the log
                                ' text, e.g. two rows give "Lp VAT2: 3 dokument: A/1 , Lp VAT2: 8
                                ' dokument: A/2 , ".
                                Dim t_dok As DataTable = Tabela_Select("VaN_Lp, VaN_Dokument", "cdn.VatNag", "VaN_VaNID in (" & DuplikatVATEx & ")", "", False, 0)
                                Dim t_lp As String = ""
                                For Each _row_x As DataRow In t_dok.Rows
                                    t_lp &= "Lp VAT2: " & _row_x("VaN_Lp").ToString.Trim & " dokument: " & _row_x("VaN_Dokument").Trim & ""
                                    t_lp = t_lp & " , "
                                Next
                                ' Duplicates are logged but not counted, so they never move the
                                ' batch toward a Save.
                                Form_Status_Dodaj_Opis("#NBłąd generowania zapisu VAT! - (" & VAT.Dokument & ") duplikacja z dokumentem(ami): " & t_lp, False, "", False, False)
                            End If
                            '--------------------------------------------------------------
                            If i_Il_Doc_W_Partii >= Co_Ile_Zapisywac_Rekordy Then
                                ' The next record is created in this new session, so records of
                                ' separate batches never share a session.
                                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                                i_Il_Doc_W_Partii = 0
                            End If
                            '--------------------------------------------------------------
                            JK_Redukuj_Pamiec()
                        End If
                        '--- GENEROWANIE VAT: "CDN.RejestryVat" --------------=========
                        Podmiot_Kod_Wartosc_Poprzedni = __Podmiot_Kod_Wartosc
                        Dokument_Poprzedni = Dokument_WSTAW
                        ' Set before the record is filled, so a record whose header fails part way
                        ' is still finished, checked and saved with its group.
                        Czy_Jest_Poprzednik = True
                        ' AddNew creates the record in the current session; the later duplicate
                        ' check, Delete and Save all refer to this object.
                        VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                        '--------------------------------------------------------------
                        'JPK_FA - Ustawienie jako FA dla Księgowego
                        '--------------------------------------------------------------
                        VAT.JPK_FA = IIf(__JPK_FA.Trim.ToUpper = "TAK", 1, 0)
                        '--- Koniec: JPK_FA - Ustawienie jako FA dla Księgowego ----
                        '--------------------------------------------------------------
                        '------- Odszukanie PODMIOTU: "CDN.Kontrahenci" -------------=
                        '----- Rozbicie na: Dokument {Numer}, Typ {Zakup lub Sprzedaż} -
                        If ComboBox1.Text = "Sprzedaż" Then
                            ' Sale mode sets Typ to 2 and purchase mode sets it to 1, each only
                            ' together with the document number; when the number mapping is BRAK,
                            ' neither Dokument nor Typ is set.
                            If Not __Numer_Przy.Trim.ToUpper = "BRAK" Then
                                VAT.Dokument = If(r(__Numer_Przy), "").ToString
                                VAT.Typ = 2
                            End If
                        Else
                            If Not __Numer_Kosz.Trim.ToUpper = "BRAK" Then
                                VAT.Dokument = If(r(__Numer_Kosz), "").ToString
                                VAT.Typ = 1
                            End If
                        End If
                        '--- Rejestr - wypełnienie w zależności od trybu -----------
                        If Not __Rejestr.Trim.ToUpper = "BRAK" Then
                            ' A mapped register column takes precedence; otherwise the register is
                            ' named after the mode, Sprzedaż or Zakup.
                            VAT.Rejestr = If(r(__Rejestr), "").ToString
                        Else
                            If ComboBox1.Text = "Sprzedaż" Then
                                VAT.Rejestr = "Sprzedaż"
                            Else
                                VAT.Rejestr = "Zakup"
                            End If
                        End If
                        '--- Koniec: Rejestr - wypełnienie w zależności od trybu ---
                        Dim Dane_Podmiotu As New JK_Struktury.Podmiot(True)
                        If Not __Podmiot_Ulica.Trim.ToUpper = "BRAK" Then Dane_Podmiotu.Adres.Ulica = If(r(__Podmiot_Ulica), "").ToString
                        If Not __Podmiot_Kod_Pocztowy.Trim.ToUpper = "BRAK" Then Dane_Podmiotu.Adres.KodPocztowy = If(r(__Podmiot_Kod_Pocztowy), "").ToString
                        If Not __Podmiot_Miasto.Trim.ToUpper = "BRAK" Then Dane_Podmiotu.Adres.Miasto = If(r(__Podmiot_Miasto), "").ToString
                        If Not __Podmiot_Kraj.Trim.ToUpper = "BRAK" Then Dane_Podmiotu.Adres.Kraj = If(r(__Podmiot_Kraj), "").ToString
                        ' The full joined name goes to Nazwa_rozbij_na_123, while the code is the
                        ' shortened value of at most 20 characters built at the start of the row.
                        Dane_Podmiotu.Nazwa_rozbij_na_123(__Podmiot_Nazwa_Wartosc)
                        Dane_Podmiotu.Kod = __Podmiot_Kod_Wartosc
                        ' With both the ISO and the NIP columns mapped, the two are joined, e.g.
                        ' "DE" and "123456789" give "DE123456789", and NIP_rozbij_na_NIP_i_kraj
                        ' fills the fields from that; otherwise each mapped part is set on its
                        ' own.
                        If Not __Nip_ISO.Trim.ToUpper = "BRAK" And Not __Nip.Trim.ToUpper = "BRAK" Then
                            Dane_Podmiotu.NIP_rozbij_na_NIP_i_kraj((If(r(__Nip_ISO), "").ToString & If(r(__Nip), "").ToString))
                        Else
                            If Not __Nip_ISO.Trim.ToUpper = "BRAK" Then Dane_Podmiotu.Nip_Kraj = If(r(__Nip_ISO), "").ToString
                            If Not __Nip.Trim.ToUpper = "BRAK" Then Dane_Podmiotu.Nip = If(r(__Nip), "").ToString
                        End If
                        ' t0_ISO becomes the row's prefix, or empty when the ISO mapping is BRAK,
                        ' so the lookup key below is then the NIP alone.
                        Dim t0_ISO As String = __Nip_ISO
                        If t0_ISO.Trim.ToUpper = "BRAK" Then
                            t0_ISO = ""
                        Else
                            t0_ISO = If(r(__Nip_ISO), "").ToString
                        End If
                        ' The lookup key is the ISO prefix followed by the NIP, for example "PL"
                        ' and "1234567890" give "PL1234567890". The checkboxes and the radio buttons
                        ' decide the search order (NIP only, NIP first or acronym first) and whether a
                        ' missing counterparty is created.
                        Kontrahent1 = JK_OPT_Odszukaj_Kontrahenta(JK_OPT_Login, JK_OPT_Sesja, t0_ISO & IIf(Not __Nip.Trim.ToUpper = "BRAK", If(r(__Nip), "").ToString, ""), IIf(CheckBox_Tylko_Po_Nipie.Checked, JK_OPT_Oddaj_Kontrahenta_Szukaj_po_Enum.Szukaj_po_Nip, IIf(RadioButton_Po_Akronimie.Checked, JK_OPT_Oddaj_Kontrahenta_Szukaj_po_Enum.Szukaj_po_Akronimie, JK_OPT_Oddaj_Kontrahenta_Szukaj_po_Enum.Szukaj_po_Nazwie_866)), IIf(CheckBox_Zakladac_KNT.Checked, JK_OPT_Oddaj_Kontrahenta_akcja_jak_nie_ma_Enum.Zakladac_kontrahenta_jak_nie_znajdzie, JK_OPT_Oddaj_Kontrahenta_akcja_jak_nie_ma_Enum.Nie_zakladac_kontrahenta_jak_nie_znajdzie), Dane_Podmiotu, False)
                        ' When the lookup returns the counterparty with ID 1,
                        ' JK_OPT_Podstaw_dane_Podmiotu_dla_VAT also copies Dane_Podmiotu onto the
                        ' record; any other counterparty is only assigned.
                        If Kontrahent1.ID = 1 Then
                            VAT.Podmiot = Kontrahent1
                            JK_OPT_Podstaw_dane_Podmiotu_dla_VAT(VAT, Dane_Podmiotu, False)
                            oo()
                        Else
                            VAT.Podmiot = Kontrahent1
                        End If

                        '--------------------------------------------------------------
                        '--- Atrybut dla kontrahenta --------------------------------
                        '------------------------------------------------------------
                        If Not __Atrybut_KNT.ToString.Trim.ToUpper = "BRAK" And
                           Not __Atrybut_KNT_ID = "0" And
                           Kontrahent1.ID > 1 Then
                            '------------------------------------------------------------
                            Dim t_knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_KntID = " & Kontrahent1.ID & " ")
                            ' Only counterparties with an ID above 1 reach this point. Item throws
                            ' when the counterparty has no attribute with this definition ID, and
                            ' the Catch then adds one with the row's value; an attribute that
                            ' already exists keeps its value. t_knt is fetched from JK_OPT_Sesja,
                            ' so the change is pending in the same session as the record.
                            Try
                                Dim k_atrybuty = t_knt.Atrybuty
                                Dim kontrahent_atribut As CDNTwrb1.KntAtrybutClass = k_atrybuty.Item(" KnA_DeAId = " & __Atrybut_KNT_ID)
                            Catch ex As Exception
                                Dim kontrahent_atribut As CDNTwrb1.KntAtrybutClass = t_knt.Atrybuty.AddNew
                                kontrahent_atribut.DeAID = __Atrybut_KNT_ID
                                kontrahent_atribut.Wartosc = r(__Atrybut_KNT)
                            End Try
                        End If

                        '--- Odszukanie PODMIOTU: "CDN.Kontrahenci" ---------------===
                        '--- Forma Płatności [ Nazwa Formy Płatności ] - dane -------
                        '--------------------------------------------------------------
                        If Not __Forma_Platnosci.Trim.ToUpper = "BRAK" Then
                            ' An @ prefix names a fixed payment form, e.g. "@gotówka" looks up
                            ' "gotówka". The lookup runs once for each mapping row with both
                            ' columns filled, so with no such row no payment form is set.
                            If Mid(__Forma_Platnosci.Trim.ToUpper, 1, 1) = "@" Then
                                For Each rx In __Forma_Platnosci_Mapowanie
                                    If Not (rx(0).ToString.Trim.ToUpper = "") And
                                       Not (rx(1).ToString.Trim.ToUpper = "") Then
                                        VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Mid(__Forma_Platnosci, 2) & "'")
                                    End If
                                Next
                            Else
                                ' Jest records whether any mapping row matched; the first match
                                ' ends the loop.
                                Dim Jest As Boolean = False
                                For Each rx In __Forma_Platnosci_Mapowanie
                                    If Not (rx(0).ToString.Trim.ToUpper = "") And
                                        Not (rx(1).ToString.Trim.ToUpper = "") Then
                                        ' Column 0 of the mapping is compared case-insensitively
                                        ' with the row value. On a match, the payment form is
                                        ' looked up by the mapped name (column 1), with quotes doubled.
                                        If rx(0).ToString.Trim.Trim.ToUpper = (If(r(__Forma_Platnosci), "").ToString).Trim.ToUpper Then
                                            Try
                                                VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & rx(1).ToString.Trim.Replace("'", "''") & "'")
                                            Catch ex As Exception
                                                ' When the mapped name is not found, Item throws and
                                                ' the payment form falls back to przelew, with the
                                                ' raw row value in the log.
                                                Form_Status_Dodaj_Opis("#PBłędna forma płatności (nie ustawiono mapowania) użyję PRZELEW zamiast: " & r(__Forma_Platnosci), False, "", False, False)
                                                VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                                            End Try
                                            Jest = True
                                            Exit For
                                        Else
                                            oo()
                                        End If
                                    End If
                                Next
                                ' When no mapping row matches, the same przelew fallback and log
                                ' line apply as for a failed lookup.
                                If Not Jest Then
                                    Form_Status_Dodaj_Opis("#PBłędna forma płatności (nie ustawiono mapowania) użyję PRZELEW zamiast: " & r(__Forma_Platnosci), False, "", False, False)
                                    VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                                End If
                            End If
                            '--------------------------------------------------------------
                            '--- Termin Płatności [ Nazwa Formy Płatności ] - dane ------
                            '--------------------------------------------------------------
                            If Not __Termin_Data.Trim.ToUpper = "BRAK" Then
                                ' The due date is set only inside the payment-form block, so while
                                ' __Forma_Platnosci is BRAK a mapped due-date column is ignored.
                                VAT.Termin = Module_JK_Funkcje.JK_Data_Parse(r(__Termin_Data), "").Value
                            End If
                        End If

                        '--------------------------------------------------------------
                        '--- Atrybut ------------------------------------------------
                        '--------------------------------------------------------------
                        If Not __Atrybut_KNT.ToString.Trim.ToUpper = "BRAK" And
                           Not __Atrybut_VAT_KNT_ID = "0" Then
                            ' The counterparty attribute column is also written to the document,
                            ' under a second definition ID, __Atrybut_VAT_KNT_ID; a failure is
                            ' logged and the record carries on.
                            Try
                                Dim Dokument_Atrybut As CDNTwrb1.DokAtrybut = VAT.Atrybuty.AddNew
                                Dokument_Atrybut.DeAID = __Atrybut_VAT_KNT_ID
                                Dokument_Atrybut.Wartosc = r(__Atrybut_KNT)
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd (Atrybut_KNT id=" & __Atrybut_VAT_KNT_ID & ") => " & ex.Message, False, "", False, False)
                            End Try
                        End If
                        '--------------------------------------------------------------
                        '--- Atrybut ------------------------------------------------
                        '--------------------------------------------------------------
                        If Not __Atrybut_DOK.ToString.Trim.ToUpper = "BRAK" And
                           Not __Atrybut_DOK_ID = "0" Then
                            ' A separate document attribute column with its own definition ID.
                            ' Both attribute blocks use AddNew, so each adds a new attribute to
                            ' the freshly created record.
                            Try
                                Dim Dokument_Atrybut As CDNTwrb1.DokAtrybut = VAT.Atrybuty.AddNew
                                Dokument_Atrybut.DeAID = __Atrybut_DOK_ID
                                Dokument_Atrybut.Wartosc = r(__Atrybut_DOK)
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd (Atrybut_DOK id=" & __Atrybut_DOK_ID & ") => " & ex.Message, False, "", False, False)
                            End Try
                        End If
                        '--------------------------------------------------------------
                        '--- Data Zapisu, Data Wystawienia, Data Sprzedaży - dane ---
                        '--------------------------------------------------------------
                        If ComboBox1.Text = "Sprzedaż" Then
                            ' In sale mode the issue date feeds both DataZap and DataWys, and the
                            ' sale date feeds DataOpe; an empty cell leaves that field as the
                            ' record was created.
                            If Not __Data_wystawienia.Trim.ToUpper = "BRAK" Then If r(__Data_wystawienia) & "" <> "" _
                                Then VAT.DataZap = Module_JK_Funkcje.JK_Data_Parse(r(__Data_wystawienia) & "", "").Value
                            If Not __Data_sprzedazy.Trim.ToUpper = "BRAK" Then If r(__Data_sprzedazy) & "" <> "" _
                                Then VAT.DataOpe = Module_JK_Funkcje.JK_Data_Parse(r(__Data_sprzedazy) & "", "").Value
                            If Not __Data_wystawienia.Trim.ToUpper = "BRAK" Then If r(__Data_wystawienia) & "" <> "" _
                                Then VAT.DataWys = Module_JK_Funkcje.JK_Data_Parse(r(__Data_wystawienia) & "", "").Value
                        Else
                            ' In purchase mode CheckBox2 forces one entry date for all records,
                            ' taken from DateTimePicker1 as a yyyy-MM-dd string; otherwise the
                            ' receipt-date column is used when it is mapped and filled.
                            If CheckBox2.Checked = True Then
                                VAT.DataZap = Format(DateTimePicker1.Value, "yyyy-MM-dd")
                            Else
                                If Not __Data_wplywu.Trim.ToUpper = "BRAK" Then
                                    If r(__Data_wplywu) & "" <> "" Then
                                        VAT.DataZap = Module_JK_Funkcje.JK_Data_Parse(r(__Data_wplywu) & "", "").Value
                                    End If
                                End If
                            End If
                            '------------------------------------------------------------------
                            If Not __Data_zakupu.Trim.ToUpper = "BRAK" Then
                                If r(__Data_zakupu) & "" <> "" Then
                                    VAT.DataOpe = Module_JK_Funkcje.JK_Data_Parse(r(__Data_zakupu) & "", "").Value
                                End If
                            End If
                            '------------------------------------------------------------------
                            If Not __Data_wystawienia.Trim.ToUpper = "BRAK" Then
                                If r(__Data_wystawienia) & "" <> "" Then
                                    VAT.DataWys = Module_JK_Funkcje.JK_Data_Parse(r(__Data_wystawienia) & "", "").Value
                                End If
                            End If
                        End If
                        '-- Sposób rozliczenia [ sponker krajowa, eksport ]
                        If Not __Sposob_rozliczenia.Trim.ToUpper = "BRAK" Then
                            Dim t__Sposob_rozliczenia As String = ""
                            ' An "@" prefix means a fixed value, upper-cased. Otherwise the row
                            ' value is upper-cased and each mapping pair is applied with Replace.
                            ' That replaces substrings, so one pair can also change part of a
                            ' longer value.
                            If Mid(__Sposob_rozliczenia.Trim.ToUpper, 1, 1) = "@" Then
                                t__Sposob_rozliczenia = Mid(__Sposob_rozliczenia, 2).ToUpper
                            Else
                                ' The row value is upper-cased but not trimmed, so surrounding
                                ' spaces stop it from matching any Case below.
                                t__Sposob_rozliczenia = (r(__Sposob_rozliczenia).ToString.ToUpper & "")
                                For Each rx In __Sposob_rozliczenia_Mapowanie
                                    If Not (rx(0).ToString.Trim.ToUpper = "") And
                                   Not (rx(1).ToString.Trim.ToUpper = "") Then
                                        t__Sposob_rozliczenia = t__Sposob_rozliczenia.Replace(rx(0).ToString.Trim.ToUpper, rx(1).ToString.Trim.ToUpper)
                                    End If
                                Next
                            End If
                            ' Text that matches no Case leaves Export unchanged. For example, a
                            ' mapping pair "ue" to "z obszaru ue" turns the row value "ue" into "Z
                            ' OBSZARU UE", which sets Export to 3.
                            Select Case t__Sposob_rozliczenia
                                Case "krajowa".Trim.ToUpper : VAT.Export = 0
                                Case "eksport/import".Trim.ToUpper,
                                 "Spoza obszaru UE".Trim.ToUpper : VAT.Export = 1
                                Case "eksport - zwrot VAT".Trim.ToUpper : VAT.Export = 2
                                Case "dostawa/nabycie wewnątrzwspólnotowa".Trim.ToUpper,
                                 "Z obszaru UE".Trim.ToUpper : VAT.Export = 3
                                Case "dostawa/nabycie wewnątrzunijna trójstrona".Trim.ToUpper : VAT.Export = 4
                                Case "krajowa - podatnikiem jest nabywca".Trim.ToUpper : VAT.Export = 5
                                Case "dostawa poza terytorium kraju".Trim.ToUpper : VAT.Export = 6
                                Case "poza terytorium kraju (stawka NP)".Trim.ToUpper : VAT.Export = 7
                            End Select
                        End If
                        '-- Waluta [ Nazwa waluty]
                        If Not __Waluta.Trim.ToUpper = "BRAK" Then
                            ' An @ prefix gives a fixed currency symbol, e.g. "@EUR" gives EUR.
                            ' The exact value PLN skips every currency setting below, so the
                            ' record keeps the currency it was created with.
                            Dim t__Waluta As String = "PLN"
                            If Mid(__Waluta, 1, 1) = "@" Then
                                t__Waluta = Mid(__Waluta, 2)
                            Else
                                t__Waluta = r(__Waluta) & ""
                            End If
                            If Not t__Waluta = "PLN" Then
                                ' The same currency goes to both the record and its VAT currency;
                                ' the block below may later switch the VAT currency to PLN.
                                Dim _Waluta As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & t__Waluta.Replace("'", "''") & "'")
                                VAT.Waluta = _Waluta
                                VAT.WalutaDoVAT = _Waluta  'Dodane
                                '------------------------------------------------------------------
                                Dim t_KURS_Typ As Object = JK_OPT_Sesja.CreateObject("CDN.TypyKursowWalut").Item("WKu_Symbol='" & IIf(CheckBox_Kurs_Reczny.Checked, "<-->", ComboBox_Waluta.SelectedValue.ToString.Trim) & "'")
                                '-- Ustawianie Kursu (waluty)
                                If Not __Inny_kurs_do_księgowania.Trim.ToUpper = "BRAK" Then
                                    ' KursDoKsiegowania is set here and again after the category
                                    ' block, where the setting also applies to PLN records.
                                    If (r(__Inny_kurs_do_księgowania).ToString.ToUpper & "") = "TAK" Then
                                        VAT.KursDoKsiegowania = 1
                                    End If
                                End If
                                ' The rate type symbol comes from ComboBox_Waluta, or is the fixed
                                ' manual symbol when CheckBox_Kurs_Reczny is checked; both
                                ' rate-type fields get the same object.
                                VAT.TypKursuWaluty = t_KURS_Typ
                                VAT.TypKursuWalutyDoVAT = t_KURS_Typ  'Dodane
                                '-- PLATNOSC_VAT_W_PLN - Co ustawiać jak nie jest zaznaczone ??? "TAK" ???
                                If Not __PLATNOSC_VAT_W_PLN.Trim.ToUpper = "BRAK" And
                               Not __Waluta.Trim.ToUpper = "BRAK" Then
                                    ' With TAK in the row, the VAT currency becomes PLN while the
                                    ' record's own currency stays foreign.
                                    If (r(__PLATNOSC_VAT_W_PLN).ToString.ToUpper & "") = "TAK" And
                                   Not t__Waluta = "PLN" Then
                                        'W tym przypadku nie powinien być waluty w PLN ????
                                        VAT.WalutaDoVAT = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='PLN'")
                                    End If
                                End If
                                '-- przeliczanie po zmianie waluty - wg ustawień warunków KNT
                                If __Czy_Uzywac_PrzeliczPoZmianieWaluty Then
                                    ' PrzeliczPoZmianieWaluty runs after the currency is set and
                                    ' again after a rate date is set, each time only when
                                    ' __Czy_Uzywac_PrzeliczPoZmianieWaluty is true.
                                    Call VAT.PrzeliczPoZmianieWaluty("Waluta")
                                End If
                                '-- Data kursu
                                If Not CheckBox_Kurs_Reczny.Checked Then
                                    ' With the automatic rate, the rate date comes only from the
                                    ' mapped column, an empty cell is skipped, and no rate value
                                    ' is written.
                                    If Not __DataKur.Trim.ToUpper = "BRAK" Then
                                        If (JK_Null(r(__DataKur), "")).ToString.Trim <> "" Then
                                            VAT.DataKur = Module_JK_Funkcje.JK_Data_Parse(r(__DataKur) & "", "").Value
                                            If __Czy_Uzywac_PrzeliczPoZmianieWaluty Then
                                                Call VAT.PrzeliczPoZmianieWaluty("Waluta")
                                            End If
                                        End If
                                    End If
                                Else
                                    If Not __DataKur.Trim.ToUpper = "BRAK" Then
                                        If (JK_Null(r(__DataKur), "")).ToString.Trim <> "" Then
                                            VAT.DataKur = Module_JK_Funkcje.JK_Data_Parse(r(__DataKur) & "", "").Value
                                        End If
                                    Else
                                        ' With a manual rate and no rate-date column, three
                                        ' candidate dates start as Now. They are replaced by the
                                        ' issue date, the sale or purchase date, and the receipt
                                        ' date wherever these are mapped and filled, and JK_MIN
                                        ' combines them pairwise. For example, with only the issue
                                        ' date filled, the other two candidates stay Now.
                                        Dim _DataKur1 As Date = Now
                                        Dim _DataKur2 As Date = Now
                                        Dim _DataKur3 As Date = Now
                                        If Not __Data_wystawienia.Trim.ToUpper = "BRAK" Then If r(__Data_wystawienia) & "" <> "" _
                                        Then _DataKur1 = Module_JK_Funkcje.JK_Data_Parse(r(__Data_wystawienia) & "", "").Value
                                        '------------------------------------------------------------------
                                        If ComboBox1.Text = "Sprzedaż" Then
                                            If Not __Data_sprzedazy.Trim.ToUpper = "BRAK" Then If r(__Data_sprzedazy) & "" <> "" _
                                                Then _DataKur2 = Module_JK_Funkcje.JK_Data_Parse(r(__Data_sprzedazy) & "", "").Value
                                        Else
                                            If Not __Data_zakupu.Trim.ToUpper = "BRAK" Then If r(__Data_zakupu) & "" <> "" _
                                                Then _DataKur2 = Module_JK_Funkcje.JK_Data_Parse(r(__Data_zakupu) & "", "").Value
                                        End If
                                        '------------------------------------------------------------------
                                        If Not __Data_wplywu.Trim.ToUpper = "BRAK" Then If r(__Data_wplywu) & "" <> "" _
                                        Then _DataKur3 = Module_JK_Funkcje.JK_Data_Parse(r(__Data_wplywu) & "", "").Value
                                        '------------------------------------------------------------------
                                        VAT.DataKur = JK_MIN(_DataKur1, JK_MIN(_DataKur2, _DataKur3))
                                    End If
                                    '------------------------------------------------------------------
                                    If __Czy_Uzywac_PrzeliczPoZmianieWaluty Then
                                        Call VAT.PrzeliczPoZmianieWaluty("Waluta")
                                    End If
                                    '--- sprawdzenie kursu SPRZEDAŻ, ZAKUP
                                    If Not __KursL.Trim.ToUpper = "BRAK" Then
                                        ' Only in manual mode is the rate copied from __KursL into
                                        ' both rate fields, as text.
                                        VAT.KursL() = r(__KursL) & ""
                                        VAT.KursLDoVAT() = r(__KursL) & ""
                                    End If
                                End If
                            End If
                        End If
                        '.............................................................
                        'Jeżeli jest to SPRZEDAŻ to KOLUMNA  "Kategoria_P"
                        '(nie może być ani "Kategoria_K" ani "Kategoria_K_stala")
                        If ComboBox1.Text = "Sprzedaż" Then
                            ' A category column in the row takes precedence over the fixed
                            ' category. Sale mode uses the P mappings and purchase mode the K
                            ' mappings. The row's code has its quotes doubled, while the fixed
                            ' code is inserted as configured.
                            If Not __Kategoria_P.Trim.ToUpper = "BRAK" Then
                                VAT.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & r(__Kategoria_P).ToString.Replace("'", "''") & "'")
                            Else
                                If Not __Kategoria_P_stala.Trim.ToUpper = "BRAK" Then
                                    VAT.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & (__Kategoria_P_stala) & "'")
                                End If
                            End If
                        Else
                            If Not __Kategoria_K.Trim.ToUpper = "BRAK" Then
                                VAT.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & r(__Kategoria_K).ToString.Replace("'", "''") & "'")
                            Else
                                If Not __Kategoria_K_stala.Trim.ToUpper = "BRAK" Then
                                    VAT.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodSzczegol='" & (__Kategoria_K_stala) & "'")
                                End If
                            End If
                        End If

                        '--- PREDEFINIOWANE DLA KATEGORII:: Opis + pobranie 
                        If Not __Opis.Trim.ToUpper = "BRAK" Then
                            ' The description column is copied as is, so an empty cell gives an
                            ' empty description.
                            VAT.KategoriaOpis = r(__Opis) & ""
                        End If

                        'Nadpisuje domyślne ustawienie - powyżej ....
                        If Not __Inny_kurs_do_księgowania.Trim.ToUpper = "BRAK" Then
                            If (r(__Inny_kurs_do_księgowania).ToString.ToUpper & "") = "TAK" Then
                                VAT.KursDoKsiegowania = 1
                            End If
                        End If

                        'KOREKTA
                        If Not __Korekta.Trim.ToUpper = "BRAK" Then
                            ' "TAK" or "1" marks a correction, and any other value clears the
                            ' flag. Without a mapped column, a negative net total marks the record
                            ' as a correction, once the amount lines are added (below).
                            VAT.Korekta = IIf((r(__Korekta).ToString.ToUpper & "") = "TAK", 1, IIf((r(__Korekta).ToString.ToUpper & "") = "1", 1, 0))
                        End If

                        ' The correction number overrides the flag from __Korekta: a filled number
                        ' sets it to 1 and an empty one to 0, and KorektaDo gets the number
                        ' upper-cased.
                        If Not __Korekta_Numer.Trim.ToUpper = "BRAK" Then
                            VAT.Korekta = IIf((r(__Korekta_Numer).ToString.ToUpper & "") <> "", 1, 0)
                            VAT.KorektaDo = (r(__Korekta_Numer).ToString.ToUpper & "")
                        End If

                        '--------------------------------------------------------------
                    End If
                    '--------------------------------------------------------------
                    '--- Dodanie POZYCJI do dokumentu - VAT: "CDN.RejestryVat" 
                    '--- dla: Wartości NETTO 0, 5, 8, 23, NP, ZW - walutach 
                    ' Jeżeli wybrane "Tylko Kwota Brutto - bez Podatku Vat" to
                    ' NIE uzuepłnimy kolumn NETTO 0, 5, 8, 23, NP, ZW - walutach 
                    ' ------------------
                    If Not __NETTOWal_0.Trim.ToUpper = "BRAK" Or
                       Not __NETTOWal_5.Trim.ToUpper = "BRAK" Or
                       Not __NETTOWal_8.Trim.ToUpper = "BRAK" Or
                       Not __NETTOWal_23.Trim.ToUpper = "BRAK" Or
                       Not __NETTOWal_NP.Trim.ToUpper = "BRAK" Or
                       Not __NETTOWal_ZW.Trim.ToUpper = "BRAK" Then
                        ' Each mapped rate column with a non-zero amount adds one line through
                        ' Dodaj_Element with the code shown: 0, 5, 8, 23, -3 for NP and -4 for ZW.
                        ' Dots become commas before CDbl, so "123.45" is read as 123,45 under a
                        ' comma-decimal culture; an empty cell makes CDbl throw, which the row's
                        ' Catch logs.
                        If Not __NETTOWal_0.Trim.ToUpper = "BRAK" Then If CDbl((r(__NETTOWal_0)).ToString.Trim.Replace(".", ",")) <> 0 Then Dodaj_Element(0, VAT, r)
                        If Not __NETTOWal_5.Trim.ToUpper = "BRAK" Then If CDbl((r(__NETTOWal_5)).ToString.Trim.Replace(".", ",")) <> 0 Then Dodaj_Element(5, VAT, r)
                        If Not __NETTOWal_8.Trim.ToUpper = "BRAK" Then If CDbl((r(__NETTOWal_8)).ToString.Trim.Replace(".", ",")) <> 0 Then Dodaj_Element(8, VAT, r)
                        If Not __NETTOWal_23.Trim.ToUpper = "BRAK" Then If CDbl((r(__NETTOWal_23)).ToString.Trim.Replace(".", ",")) <> 0 Then Dodaj_Element(23, VAT, r)
                        If Not __NETTOWal_NP.Trim.ToUpper = "BRAK" Then If CDbl((r(__NETTOWal_NP)).ToString.Trim.Replace(".", ",")) <> 0 Then Dodaj_Element(-3, VAT, r)
                        If Not __NETTOWal_ZW.Trim.ToUpper = "BRAK" Then If CDbl((r(__NETTOWal_ZW)).ToString.Trim.Replace(".", ",")) <> 0 Then Dodaj_Element(-4, VAT, r)
                    Else
                        'Tylko Kwota Brutto - bez Podatku Vat
                        If __Tylko_Kwota_Brutto Then
                            ' When no per-rate column is mapped, at most one line is added: code
                            ' -2 from the gross amount when __Tylko_Kwota_Brutto is set, otherwise
                            ' code -1 from the net amount. A zero amount adds no line.
                            If CDbl((r(__BRUTTOWal)).ToString.Trim.Replace(".", ",")) <> 0 Then
                                Dodaj_Element(-2, VAT, r)
                            End If
                        Else
                            If CDbl((r(__NETTOWal)).ToString.Trim.Replace(".", ",")) <> 0 Then
                                Dodaj_Element(-1, VAT, r)
                            End If
                        End If
                    End If
                    ' Transport is checked for every row, apart from the branches above, and adds
                    ' a line with code -99.
                    If Not __NETTOWal_Transport.Trim.ToUpper = "BRAK" Then If CDbl((r(__NETTOWal_Transport)).ToString.Trim.Replace(".", ",")) <> 0 Then Dodaj_Element(-99, VAT, r)
                    'KOREKTA
                    ' Without a mapped correction column or number, a negative net total of the
                    ' lines added so far marks the record as a correction.
                    If __Korekta.Trim.ToUpper = "BRAK" And __Korekta_Numer.Trim.ToUpper = "BRAK" Then
                        VAT.Korekta = IIf(VAT.RazemNetto < 0, 1, 0)
                    End If

                    '--------------------------------------------------------------
                    If Not __JPK_V7_GTU.Trim.ToUpper = "BRAK" Then
                        ' GTU codes are normalised. "gtu_1;12" is upper-cased and split into
                        ' "GTU_1" and "12"; the prefix is removed, CInt parses the rest and Format
                        ' pads it, which gives GTU_01 and GTU_12. A cell of BRAK adds no codes,
                        ' empty parts are skipped, and a non-numeric part makes CInt throw.
                        If Not (r(__JPK_V7_GTU).ToString.ToUpper & "").Trim.ToUpper = "BRAK" Then
                            For Each x In (r(__JPK_V7_GTU).ToString.ToUpper & "").Trim.Split(";")
                                If Not x.Trim = "" Then
                                    VAT.DodajKodJPKV7Bezwarunkowo("GTU_" & Format(CInt(x.Trim.ToUpper.Replace("GTU_", "")), "00"))
                                End If
                            Next
                        End If
                    End If
                    '--------------------------------------------------------------
                    If Not __JPK_V7_PROCEDURA.Trim.ToUpper = "BRAK" Then
                        ' Procedure and document-type codes are added as upper-cased text, one per
                        ' part separated by semicolons. These blocks run for every row, so codes
                        ' repeated across a group are passed again.
                        If Not (r(__JPK_V7_PROCEDURA).ToString.ToUpper & "").Trim = "" Then
                            For Each x In (r(__JPK_V7_PROCEDURA).ToString.ToUpper & "").Trim.Split(";")
                                If Not x.Trim = "" Then
                                    VAT.DodajKodJPKV7Bezwarunkowo(x.Trim.ToUpper)
                                End If
                            Next
                        End If
                    End If
                    '--------------------------------------------------------------
                    If Not __JPK_V7_TYP_DOKUMENTU.Trim.ToUpper = "BRAK" Then
                        If Not (r(__JPK_V7_TYP_DOKUMENTU).ToString.ToUpper & "").Trim = "" Then
                            For Each x In (r(__JPK_V7_TYP_DOKUMENTU).ToString.ToUpper & "").Trim.Split(";")
                                If Not x.Trim = "" Then
                                    VAT.DodajKodJPKV7Bezwarunkowo(x.Trim.ToUpper)
                                End If
                            Next
                        End If
                    End If
                    '--------------------------------------------------------------
                Catch ex As Exception
                    ' A failure in any row is logged and the loop moves on. A record already
                    ' created stays open in the session and is finished with its group.
                    If IsNothing(ex.InnerException) = False Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (Dodaj dokument - Ogólny) " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False, "", False, False)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (Dodaj dokument - Ogólny) " & vbNewLine & ex.Message, False, "", False, False)
                    End If
                End Try
                '------------------------------------------------------------------
                JK_Redukuj_Pamiec()
            Next
            '----------------------------------------------------------------------
            If Czy_Jest_Poprzednik = True Then
                ' The last open record, if there is one, gets the same duplicate check as records
                ' finished inside the loop.
                DuplikatVATEx = ""
                If __SprawdzDuplikatVATEx.Trim.ToUpper = "TAK" Then
                    Try
                        DuplikatVATEx = VAT.SprawdzDuplikatVATEx(0)
                    Catch ex As Exception
                        DuplikatVATEx = VAT.ID
                        Form_Status_Dodaj_Opis("#CBłąd kontroli duplikatów zapisu VAT! - (" & VAT.Dokument & ")", False, "", False, False)
                    End Try
                End If
                '--------------------------------------------------------------
                If DuplikatVATEx = "" Then
                    ' The last record is saved regardless of the batch counter, which would
                    ' otherwise leave a partly filled batch unsaved. A failed Save is reported and
                    ' the logout below still runs.
                    Try
                        JK_OPT_Sesja.Save()
                        ' Memory is reduced here only after a successful Save.
                        JK_Redukuj_Pamiec()
                        '--------------------------------------------------------------
                        Form_Status_Dodaj_Opis("#ZZapisano dokument - (" & VAT.Dokument & ")", False, "", False, False)
                    Catch ex As Exception
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (Sesja.Save) " & vbNewLine & ex.Message, False, "", False, False)
                    End Try
                Else
                    ' The duplicates are listed in the log before the record is deleted from the
                    ' session.
                    Dim t_dok As DataTable = Tabela_Select("VaN_Lp, VaN_Dokument", "cdn.VatNag", "VaN_VaNID in (" & DuplikatVATEx & ")", "", False, 0)
                    Dim t_lp As String = ""
                    For Each _row_x As DataRow In t_dok.Rows
                        t_lp &= "Lp VAT2: " & _row_x("VaN_Lp").ToString.Trim & " dokument: " & _row_x("VaN_Dokument").Trim & ""
                        t_lp = t_lp & " , "
                    Next
                    Form_Status_Dodaj_Opis("#NBłąd generowania zapisu VAT! - (" & VAT.Dokument & ") duplikacja z dokumentem(ami): " & t_lp, False, "", False, False)
                    '--------------------------------------------------------------
                    ' The duplicate leaves the session; the rest of a partly filled batch is saved.
                    JK_OPT_Sesja.CreateObject("CDN.RejestryVat").Delete(VAT)
                    Try
                        JK_OPT_Sesja.Save()
                    Catch ex As Exception
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (Sesja.Save) " & vbNewLine & ex.Message, False, "", False, False)
                    End Try
                    JK_Redukuj_Pamiec()
                End If
            End If
            '----------------------------------------------------------------------
            Wylogowanie(Nothing, False)
            ' DoEvents lets the form process events queued during the final save and the call to
            ' Wylogowanie.
            My.Application.DoEvents()
        End If
        '----------------------------------------------------------------------
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

#End Region

End Class
