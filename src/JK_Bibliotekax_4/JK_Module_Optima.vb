' Logs in to Optima through a CDNBase.Application, then finds, creates or stands in Optima
' contractor records, copies party data onto a VAT record, fills the company combo box and logs
' out. Module fields hold the shared state: the Application, the login object returned by Login,
' and a cached '!NIEOKREŚLONY!' contractor. JK_CDN_LogowanieAutomatyczne must succeed first,
' because the contractor functions open their sessions through JK_OPT_Login.CreateSession. When
' more than one company is licensed, JK_OPT_Wielofirmowosc fills the combo whose text the login
' reads. Wylogowanie clears the login and the cached contractor, so a new login is needed before
' contractors can be used again.
Imports CDNBase, JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_TreeView
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne

Namespace Global.JK_Bibliotekax_4

Public Module JK_Module_Optima

    ''' <summary>
    ''' Login fills HASPErrorDesc on this object, and the login path reads it right after Login, so
    ''' the login and that check must use the same instance.
    ''' </summary>
    Public JK_OPT_Application As New CDNBase.Application
    ''' <summary>
    ''' Set only by Application.Login. JK_OPT_Uzyj_KNT_Nieokreslony and JK_OPT_Dodaj_KNT call
    ''' CreateSession on it, so neither works until a login has stored a value here.
    ''' </summary>
    Public JK_OPT_Login
    ''' <summary>
    ''' Wylogowanie clears this together with the login and the cached fallback contractor.
    ''' </summary>
    Public JK_OPT_Sesja
    ''' <summary>
    ''' This stays Nothing until the first fallback use, and is then reused by every later call
    ''' until the next login or logout.
    ''' </summary>
    Public JK_OPT_Nieokreslony = Nothing

    '*******************************************************************************
    Public Function JK_CDN_LogowanieAutomatyczne(ByVal _Moduly As String, ByVal _ComboBox_Bazy_Wielofirmowosc As ComboBox) As Boolean
        '*******************************************************************************
        Dim _Wyjscie As Boolean = False
        ' Returns True only when Login raises no exception and HASPErrorDesc is blank. Every
        ' failure path writes to both status outputs and returns False.
        Form_Status_Dodaj_Opis("Rozpoczynam logowanie do Optimy...")
        Form_StatusTree_Opis_AddNew(_TN_Status.Informacja,
        "Rozpoczynam logowanie do Optimy...",
        _TN_Poziom.Numer_P0,
        -1,
        _TN_Image.Informacja_Rozpoczynam,
        False, _Tlo.Jasny_Zielony, _TN_Poziom.Numer_P0)

        ' An exception from the registry reads, the Split, the directory change or the retry login
        ' at the end of the inner Catch lands in the outer Catch, and the function returns False.
        Try
            Dim _Login, _Haslo, _Baza As String
            ' One flag per known module code. They are passed to Login in an order that differs
            ' from their numbering.
            Dim p1, p2, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13, p14, p15, p16, p17, p18 As Boolean

            Dim _Wymagane_Moduly_Optimy() As String
            Dim LVItem As String

            _Login = CStr(JK_Rejestry.Rejestr_Odczytaj("Nakladka_Operator"))
            _Haslo = JK_Kr(JK_Rejestry.Rejestr_Odczytaj("Nakladka_Haslo"), False)
            _Baza = ""

            ' With a licence version above 1, the company comes from the combo text before the
            ' first ';'. For example, the item "Firma A;CDN_FirmaA" gives "Firma A". Otherwise
            ' every "CDN_" is removed from the registry acronym, so "CDN_Demo" becomes "Demo".
            If Module_JK_Licencja._Licencja_WersjaNr > 1 Then
                If IsNothing(_ComboBox_Bazy_Wielofirmowosc) Then
                    _Baza = Replace(CStr(JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim")), "CDN_", "")
                Else
                    ' An empty combo text splits into one empty element, so _Baza becomes ""
                    ' rather than raising an error.
                    Dim _tabl() As String = _ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
                    _Baza = _tabl(0)
                End If
            Else
                _Baza = Replace(CStr(JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim")), "CDN_", "")
            End If


            '---------------------------
            JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            ' This changes the current directory for the whole process and does not restore it, so
            ' later relative paths anywhere in the program resolve against the Optima folder.
            Environment.CurrentDirectory = JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima
            My.Computer.FileSystem.CurrentDirectory = JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima

            ' This replaces the instance created at module start, so each login uses a fresh
            ' Application. The fallback partner of an earlier login is dropped with it.
            JK_OPT_Application = New CDNBase.Application
            JK_OPT_Nieokreslony = Nothing


            ' The HASP server is set only when the registry value exists and is not blank after
            ' Trim. Otherwise the new Application keeps its own default.
            If JK_Rejestry.Rejestr_Czy_jest("Serwer_HASP", False) Then
                Dim _Serwer_HASP As String
                _Serwer_HASP = JK_Rejestry.Rejestr_Odczytaj("Serwer_HASP").ToString.Trim

                If Not _Serwer_HASP = "" Then
                    JK_OPT_Application.HASPServerCommandLine = _Serwer_HASP
                End If
            End If


            ' The module list is written to the registry only when the key does not exist yet.
            ' After that first run, the _Moduly argument is ignored and only the stored value
            ' counts.
            If Not JK_Rejestry.Rejestr_Czy_jest("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>") Then
                If Not _Moduly.Trim = "" Then
                    JK_Rejestry.Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", _Moduly)
                Else
                    JK_Rejestry.Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "")
                End If
            End If

            ' A login that requests modules and fails is retried once, without the module list.
            Try
                ' A blank stored list skips module selection and uses the three-argument Login
                ' directly.
                If Not JK_Rejestry.Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>").ToString.Trim = "" Then
                    ' Upper-casing makes "kp;ha" match "KP" and "HA". The items are not trimmed
                    ' one by one, so "KP; HA" yields " HA", which matches no case. Unknown codes
                    ' set no flag.
                    _Wymagane_Moduly_Optimy = JK_Rejestry.Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>").ToString.Trim.ToUpper.Split(";")

                    p1 = False
                    p2 = False
                    p3 = False
                    p4 = False
                    p5 = False
                    p6 = False
                    p7 = False
                    p8 = False
                    p9 = False
                    p10 = False
                    p11 = False
                    p12 = False
                    p13 = False
                    p14 = False
                    p15 = False
                    p16 = False
                    p17 = False
                    p18 = False

                    ' A repeated code just sets the same flag again. "MAG" and "HA" both set p5.
                    For Each LVItem In _Wymagane_Moduly_Optimy
                        Select Case LVItem
                            Case "KP"
                                p1 = True
                            Case "KH"
                                p2 = True
                            Case "ST"
                                p3 = True
                            Case "FA"
                                p4 = True
                            Case "MAG", "HA"
                                p5 = True
                            Case "PK"
                                p6 = True
                            Case "PK+"
                                p7 = True
                            Case "ANL"
                                p8 = True
                            Case "CRM"
                                p9 = True
                            Case "CRM+"
                                p10 = True
                            Case "KH+"
                                p11 = True
                            Case "DET"
                                p12 = True
                            Case "BIU"
                                p13 = True
                            Case "SRW"
                                p14 = True
                            Case "OBD"
                                p15 = True
                            Case "KB"
                                p16 = True
                            Case "KB+"
                                p17 = True
                            Case "HA+"
                                p18 = True
                        End Select
                    Next

                    ' The arguments are not in flag order: p11 (KH+) comes third, p9 (CRM) comes
                    ' before p8 (ANL), and p10 (CRM+) comes last. A new code must go at the
                    ' position Login expects, not be appended by its number.
                    JK_OPT_Login = JK_OPT_Application.Login(_Login, _Haslo, _Baza, p1, p2, p11, p3, p4, p5, p6, p7, p9, p8, p12, p13, p14, p15, p16, p17, p18, p10)
                Else
                    JK_OPT_Login = JK_OPT_Application.Login(_Login, _Haslo, _Baza)
                End If

            Catch ex As Exception
                ' The inner exception's message is added to the text when there is one.
                If Not IsNothing(ex.InnerException) Then
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message)
                    Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_blad,
                    "Błąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message,
                    _TN_Poziom.Numer_P4,
                    -1,
                    _TN_Image.Info_Blad,
                    False, _Tlo.Blad, _TN_Poziom.Numer_P2)
                Else
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message)
                    Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_blad,
                    "Błąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message,
                    _TN_Poziom.Numer_P4,
                    -1,
                    _TN_Image.Info_Blad,
                    False, _Tlo.Blad, _TN_Poziom.Numer_P2)
                End If
                ' This retry uses the operator's own module settings. If it throws as well, the
                ' outer Catch reports the error and the function returns False.
                JK_OPT_Login = JK_OPT_Application.Login(_Login, _Haslo, _Baza)
            End Try

            ' A non-blank HASP description counts as a failure even though Login returned.
            ' JK_OPT_Login still keeps the value Login returned.
            If Not JK_OPT_Application.HASPErrorDesc.Trim = "" Then
                Form_Status_Dodaj_Opis("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & CStr(JK_OPT_Application.HASPErrorDesc.Trim))
                Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_blad,
                "HASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & CStr(JK_OPT_Application.HASPErrorDesc.Trim),
                _TN_Poziom.Numer_P4,
                -1,
                _TN_Image.Info_Blad, False, _Tlo.Blad, _TN_Poziom.Numer_P2)
                ' Exit Function returns the function's implicit value, which is False here, and
                ' skips the success messages.
                Exit Function
            End If

            ' Reached only after Login has not thrown and no HASP error was reported.
            _Wyjscie = True

            Form_Status_Dodaj_Opis("Logowanie do Optimy poprawne.")
            Form_StatusTree_Opis_AddNew(_TN_Status.Informacja,
            "Logowanie do Optimy poprawne.",
            _TN_Poziom.Numer_P4,
            -1,
            _TN_Image.Informacja_Ok,
            False, _Tlo.Zielony, _TN_Poziom.Numer_P2)

        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy! " & vbNewLine & ex.Message)
            Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_blad,
            "Błąd logowania do Optimy! " & vbNewLine & ex.Message,
            _TN_Poziom.Numer_P4,
            -1,
            _TN_Image.Info_Blad,
            False, _Tlo.Blad, _TN_Poziom.Numer_P2)
        End Try

        Return _Wyjscie
    End Function

    '*******************************************************************************
    Public Function JK_OPT_Uzyj_KNT_Nieokreslony(ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, _
                   ByVal _NIP As String, _
                   ByVal _Nazwa As String, _
                   ByVal _KodPocztowy As String, _
                   ByVal _Miasto As String, _
                   ByVal _Ulica As String) As Object
        '*******************************************************************************
        If IsNothing(JK_OPT_Nieokreslony) Then
            ' The session and the lookup by code '!NIEOKREŚLONY!' run only on the first use after
            ' a login. The object stays in the module field until the next login or logout.
            Dim _JK_OPT_Sesja As Object = JK_OPT_Login.CreateSession
            JK_OPT_Nieokreslony = _JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        End If

        ' Every call returns the same cached object. Its data is overwritten on each call, so a
        ' caller must finish using it before the next call.
        Dim kontrahent As Object = JK_OPT_Nieokreslony

        ' Spaces and dashes are removed, so "123-456 78 90" becomes "1234567890".
        kontrahent.NipE = _NIP.Replace(" ", "").Replace("-", "").Trim
        ' The trimmed name is split into 50-character parts. A 120-character name gives 50, 50 and
        ' 20 characters, and anything past 150 characters is dropped. Mid returns "" when it
        ' starts past the end of the string.
        kontrahent.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
        kontrahent.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
        kontrahent.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)

        ' Only one address form is written. The fields of the other form are cleared, so nothing
        ' of an earlier call stays on the cached object.
        If _czy_Dodatkowe Then
            kontrahent.Adres.Dodatkowe = _Dodatkowe.Trim
            kontrahent.Adres.Ulica = ""
            kontrahent.Adres.KodPocztowyZKreska = ""
            kontrahent.Adres.Miasto = ""
        Else
            kontrahent.Adres.Ulica = _Ulica.Trim
            kontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
            kontrahent.Adres.Miasto = _Miasto.Trim
            kontrahent.Adres.Dodatkowe = ""
        End If


        Return kontrahent
    End Function

    '*******************************************************************************
    Public Function JK_OPT_Dodaj_KNT(ByVal _czy_Nieokreslony As Boolean, ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, _
                   ByVal _NIP As String, _
                   ByVal _Nazwa As String, _
                   ByVal _KodPocztowy As String, _
                   ByVal _Miasto As String, _
                   ByVal _Ulica As String) As Object
        '*******************************************************************************
        Dim kontrahent As Object
        Dim tmp_KNT_NIP As String

        ' The cached '!NIEOKREŚLONY!' contractor is used in four cases: when the caller asks for
        ' it, when the NIP is blank, when SprawdzNIP returns 0, and when any exception is raised
        ' while adding.
        If _czy_Nieokreslony Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!")
            Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_Prosba_wybierz, _
            "Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.Numer_P4, -1, _TN_Image.Info_Blad, False, _Tlo.Ostrzezenie, _TN_Poziom.Numer_P0)

            kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _
                                                      _NIP, _
                                                      _Nazwa, _
                                                      _KodPocztowy, _
                                                      _Miasto, _
                                                      _Ulica)
        Else


            ' The NIP is normalised the same way as in JK_OPT_Uzyj_KNT_Nieokreslony, so "12-34 56"
            ' becomes "123456".
            tmp_KNT_NIP = _NIP.Replace(" ", "").Replace("-", "").Trim

            If Not tmp_KNT_NIP = "" Then
                Try


                    ' Each call opens its own new session from JK_OPT_Login. The new record is
                    ' saved and read back through that session.
                    Dim _JK_OPT_Sesja As Object = JK_OPT_Login.CreateSession
                    Dim _tmp_cdn_kontrahent As Object = _JK_OPT_Sesja.CreateObject("CDN.Kontrahenci")
                    kontrahent = _tmp_cdn_kontrahent.addNew

                    ' A result of 0 from SprawdzNIP sends the call to the fallback contractor. Any
                    ' other value lets the new record be filled and saved.
                    If Not kontrahent.NumerNIP.SprawdzNIP("", tmp_KNT_NIP) = 0 Then
                        ' The NIP also becomes the acronym. The read-back at the end of this
                        ' branch relies on this, because it looks the record up by Knt_Kod equal
                        ' to the NIP.
                        kontrahent.Akronim = tmp_KNT_NIP
                        kontrahent.NipE = tmp_KNT_NIP
                        kontrahent.Finalny = 0

                        kontrahent.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
                        kontrahent.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
                        kontrahent.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)

                        ' Unlike the cached fallback, a new record has no old address to clear, so
                        ' only the chosen address form is written.
                        If _czy_Dodatkowe Then
                            kontrahent.Adres.Dodatkowe = _Dodatkowe.Trim
                        Else
                            kontrahent.Adres.Ulica = _Ulica.Trim
                            kontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                            kontrahent.Adres.Miasto = _Miasto.Trim
                        End If

                        ' If Save throws, the Catch below sends the call to the fallback
                        ' contractor.
                        _JK_OPT_Sesja.Save()
                        Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & tmp_KNT_NIP)
                        Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_Prosba_wybierz, _
                        "Dodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & tmp_KNT_NIP, _TN_Poziom.Numer_P4, -1, _TN_Image.Info_Blad, False, _Tlo.Ostrzezenie, _TN_Poziom.Numer_P0)

                        ' Akronim is read from the new object before the variable is reassigned.
                        ' The caller receives the record as read back from the session, not the
                        ' object built with addNew.
                        kontrahent = _JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & kontrahent.Akronim & "'")
                    Else
                        Form_Status_Dodaj_Opis("#PBłędny NIP: " & tmp_KNT_NIP & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!")

                        Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_Prosba_wybierz, _
                        "Błędny NIP: " & tmp_KNT_NIP & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!", _TN_Poziom.Numer_P4, -1, _TN_Image.Info_Blad, False, _Tlo.Ostrzezenie, _TN_Poziom.Numer_P0)
                        ' Clearing the value means that if the fallback call below throws, the
                        ' Catch message shows an empty NIP.
                        tmp_KNT_NIP = ""

                        kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _
                                                                  _NIP, _
                                                                  _Nazwa, _
                                                                  _KodPocztowy, _
                                                                  _Miasto, _
                                                                  _Ulica)
                    End If


                Catch ex As Exception
                    ' This Catch also catches exceptions from the fallback call in the invalid-NIP
                    ' branch, and then calls the fallback again.
                    Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & tmp_KNT_NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                    Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_Prosba_wybierz, _
                    "Błąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & tmp_KNT_NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.Numer_P4, -1, _TN_Image.Info_Blad, False, _Tlo.Ostrzezenie, _TN_Poziom.Numer_P0)

                    kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _
                                                              _NIP, _
                                                              _Nazwa, _
                                                              _KodPocztowy, _
                                                              _Miasto, _
                                                              _Ulica)
                End Try


            Else
                ' A NIP that is empty after removing spaces and dashes never reaches the session.
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                Form_StatusTree_Opis_AddNew(_TN_Status.Polecenie_Prosba_wybierz, _
                "Błąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom.Numer_P4, -1, _TN_Image.Info_Blad, False, _Tlo.Ostrzezenie, _TN_Poziom.Numer_P0)

                kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _
                                                          _NIP, _
                                                          _Nazwa, _
                                                          _KodPocztowy, _
                                                          _Miasto, _
                                                          _Ulica)
            End If

        End If

        Return kontrahent

    End Function


    '*******************************************************************************
    Public Class JK_OPT_Struktury_Ogolne
        '*******************************************************************************
        Public Enum JK_OPT_Oddaj_Kontrahenta_Szukaj_po_Enum
            Szukaj_po_Nip = 0               'Tylko po NIP-ie
            Szukaj_po_Nazwie_866 = 1        'Po NIP-ie, jak nie znaleziono to po akronimie
            Szukaj_po_Akronimie = 2         'Po akronimie, jak nie znaleziono to po NIP-ie
        End Enum

        ''' <summary>
        ''' The first value makes JK_OPT_Odszukaj_Kontrahenta create the contractor through
        ''' JK_OPT_Dodaj_KNT. The second makes it use the cached fallback contractor.
        ''' </summary>
        Public Enum JK_OPT_Oddaj_Kontrahenta_akcja_jak_nie_ma_Enum
            Zakladac_kontrahenta_jak_nie_znajdzie = 0
            Nie_zakladac_kontrahenta_jak_nie_znajdzie = 1
        End Enum
    End Class

    '*******************************************************************************
    Public Function JK_OPT_Odszukaj_Kontrahenta(ByVal _Login As Object, ByVal _Sesja As Object, ByVal _ISO_NIP As String, _
                   ByVal _Szukaj_po As JK_OPT_Struktury_Ogolne.JK_OPT_Oddaj_Kontrahenta_Szukaj_po_Enum, _
                   ByVal _Akcja As JK_OPT_Struktury_Ogolne.JK_OPT_Oddaj_Kontrahenta_akcja_jak_nie_ma_Enum, _
                   ByVal _Dane_Podmiotu As JK_Struktury.Podmiot, ByVal _czy_Dodatkowe As Boolean) As Object
        '*******************************************************************************
        Dim _NIP As New JK_Struktury.Podmiot(True)
        ' Only the number part that ends up in _NIP.Nip is used in the NIP lookup and passed on to
        ' creation.
        _NIP.NIP_rozbij_na_NIP_i_kraj(_ISO_NIP)

        'Warunki wyszukiwania w kolejności trybu (puste pomijam)
        Dim _Po_Nip As String = IIf(_NIP.Nip = "", "", "Knt_NipE='" & _NIP.Nip.Replace("'", "''") & "'")
        Dim _Po_Kodzie As String = IIf(_Dane_Podmiotu.Kod.Trim = "", "", "Knt_Kod='" & _Dane_Podmiotu.Kod.Trim.Replace("'", "''") & "'")
        ' Szukaj_po_Nip, and any value other than the two checked below, tries only the NIP
        ' condition.
        Dim _Warunki() As String = {_Po_Nip}
        If _Szukaj_po = JK_OPT_Struktury_Ogolne.JK_OPT_Oddaj_Kontrahenta_Szukaj_po_Enum.Szukaj_po_Nazwie_866 Then _Warunki = {_Po_Nip, _Po_Kodzie}
        If _Szukaj_po = JK_OPT_Struktury_Ogolne.JK_OPT_Oddaj_Kontrahenta_Szukaj_po_Enum.Szukaj_po_Akronimie Then _Warunki = {_Po_Kodzie, _Po_Nip}

        ' Conditions are tried in order and the first match is returned. An empty condition is
        ' skipped, so with Szukaj_po_Akronimie and a blank Kod only the NIP is tried. If nothing
        ' matches, the code below runs.
        For Each _Warunek As String In _Warunki
            If Not _Warunek = "" Then
                Try
                    ' The lookup uses the caller's _Sesja. The creation and fallback paths below
                    ' instead use sessions opened from JK_OPT_Login.
                    Return _Sesja.CreateObject("CDN.Kontrahenci").Item(_Warunek)
                Catch ex As Exception
                    'Brak kontrahenta - szukam dalej
                End Try
            End If
        Next

        '---------------------------
        'Nie znaleziono: nowy kontrahent albo !NIEOKREŚLONY!
        Dim _Nazwa As String = _Dane_Podmiotu.Nazwa1 & _Dane_Podmiotu.Nazwa2 & _Dane_Podmiotu.Nazwa3
        ' Only the ends are trimmed. An empty middle part leaves a double space: Ulica "ul. A",
        ' KodPocztowy "" and Miasto "Łódź" give "ul. A  Łódź".
        Dim _Dodatkowe As String = (_Dane_Podmiotu.Adres.Ulica & " " & _Dane_Podmiotu.Adres.KodPocztowy & " " & _Dane_Podmiotu.Adres.Miasto).Trim
        If _Akcja = JK_OPT_Struktury_Ogolne.JK_OPT_Oddaj_Kontrahenta_akcja_jak_nie_ma_Enum.Zakladac_kontrahenta_jak_nie_znajdzie Then
            ' The NIP passed here has no country part. JK_OPT_Dodaj_KNT removes spaces and dashes
            ' from it again.
            Return JK_OPT_Dodaj_KNT(False, _czy_Dodatkowe, _Dodatkowe, _NIP.Nip, _Nazwa, _Dane_Podmiotu.Adres.KodPocztowy, _Dane_Podmiotu.Adres.Miasto, _Dane_Podmiotu.Adres.Ulica)
        End If
        Return JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP.Nip, _Nazwa, _Dane_Podmiotu.Adres.KodPocztowy, _Dane_Podmiotu.Adres.Miasto, _Dane_Podmiotu.Adres.Ulica)
    End Function

    '*******************************************************************************
    Public Sub JK_OPT_Podstaw_dane_Podmiotu_dla_VAT(ByVal _VAT As Object, ByVal _Dane_Podmiotu As JK_Struktury.Podmiot, ByVal _czy_Dodatkowe As Boolean)
        '*******************************************************************************
        'Dane kontrahenta z wiersza na zapis VAT (dla kontrahenta !NIEOKREŚLONY!)
        _VAT.Nazwa1 = _Dane_Podmiotu.Nazwa1
        _VAT.Nazwa2 = _Dane_Podmiotu.Nazwa2
        _VAT.Nazwa3 = _Dane_Podmiotu.Nazwa3
        _VAT.NipKraj = _Dane_Podmiotu.Nip_Kraj
        ' The country goes to NipKraj separately. The number is cleaned the same way as for
        ' contractors.
        _VAT.NipE = _Dane_Podmiotu.Nip.Replace(" ", "").Replace("-", "").Trim
        ' Unlike JK_OPT_Uzyj_KNT_Nieokreslony, this does not clear the fields of the other address
        ' form.
        If _czy_Dodatkowe Then
            _VAT.Adres.Dodatkowe = (_Dane_Podmiotu.Adres.Ulica & " " & _Dane_Podmiotu.Adres.KodPocztowy & " " & _Dane_Podmiotu.Adres.Miasto).Trim
        Else
            _VAT.Adres.Ulica = _Dane_Podmiotu.Adres.Ulica.Trim
            _VAT.Adres.KodPocztowyZKreska = _Dane_Podmiotu.Adres.KodPocztowy.Trim
            _VAT.Adres.Miasto = _Dane_Podmiotu.Adres.Miasto.Trim
        End If
        ' The country is written for both address forms.
        _VAT.Adres.Kraj = _Dane_Podmiotu.Adres.Kraj.Trim
    End Sub

    '*******************************************************************************
    Public Sub JK_OPT_Wielofirmowosc(ByVal _Form As Object, ByVal _Czy_Wszystkie As Boolean)
        '*******************************************************************************
        'Jedna firma (licencja do wersji 1) - lista baz bez zmian
        If Module_JK_Licencja._Licencja_WersjaNr <= 1 Then Exit Sub

        'Bazy wybrane w konfiguracji (Form2), jako "Baz_Nazwa;Baz_NazwaBazy"
        Dim _Wybrane() As String = {}
        ' Stored names are separated by '#'. Each one is compared exactly, case-sensitive, with
        ' the trimmed Baz_Nazwa, and the items themselves are not trimmed.
        If JK_Rejestry.Rejestr_Czy_jest("Wybrane bazy", False) Then _Wybrane = JK_Rejestry.Rejestr_Odczytaj("Wybrane bazy", False).ToString.Trim.Split("#"c)
        _Form.ComboBox_Bazy_Wielofirmowosc.Items.Clear()
        ' Only databases that pass the Baz_Nieaktywna = 0 filter are listed, ordered by Baz_Nazwa.
        For Each _row As DataRow In Module_JK_Tabele.Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa", True, 0).Rows
            If _Czy_Wszystkie Or Array.IndexOf(_Wybrane, _row("Baz_Nazwa").ToString.Trim) > -1 Then
                ' The login reads the text before the first ';', so a Baz_Nazwa that contains ';'
                ' would reach Login cut short.
                _Form.ComboBox_Bazy_Wielofirmowosc.Items.Add(_row("Baz_Nazwa").ToString.Trim & ";" & _row("Baz_NazwaBazy").ToString.Trim)
            End If
        Next
        ' Selecting the first item gives the combo a non-empty Text for the login. An empty list
        ' leaves the selection unchanged, and the login may then get an empty company name.
        If _Form.ComboBox_Bazy_Wielofirmowosc.Items.Count > 0 Then _Form.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
    End Sub

    '*******************************************************************************
    Public Sub Wylogowanie(ByVal _Login As Object, ByVal _Czy_Komunikat As Boolean)
        '*******************************************************************************
        'Koniec pracy z Optimą: zwalniam sesję i logowanie (Nothing = bieżące logowanie)
        JK_OPT_Sesja = Nothing
        ' After this, any contractor function that opens a session fails until
        ' JK_CDN_LogowanieAutomatyczne runs again.
        JK_OPT_Login = Nothing
        ' The next fallback use looks '!NIEOKREŚLONY!' up again through the new login.
        JK_OPT_Nieokreslony = Nothing
        Form_Status_Dodaj_Opis("Wylogowano z Optimy.")
    End Sub

End Module

End Namespace
