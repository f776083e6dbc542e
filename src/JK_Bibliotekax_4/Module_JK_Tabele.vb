Imports Npgsql

Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Zapytania do bazy (PostgreSQL przez Npgsql), połączenie z ustawienia
    ' "Serwer_Polaczenie"; SQL wykonywany bez zmian
    '-----------------------------------------------------------------------
    Public Module Module_JK_Tabele

        ' SELECT kolumny FROM tabela WHERE warunek [ORDER BY order]; przy błędzie pusta tabela.
        ' pokaz_blad: True - okno z błędem, False - błąd tylko do okna statusu/logu (np. w trakcie importu)
        ' timeout: sekundy (0 = domyślny)
        Public Function Tabela_Select(kolumny As String, tabela As String, warunek As String, Optional order As String = "", Optional pokaz_blad As Boolean = True, Optional timeout As Integer = 0) As DataTable
            ' Example: ("id", "t", "x > 1", "id") gives "SELECT id FROM t WHERE x > 1 ORDER BY
            ' id". An order of only spaces adds no ORDER BY, and an empty warunek leaves a bare
            ' WHERE that fails and ends in the Catch.
            Dim sql As String = "SELECT " & kolumny & " FROM " & tabela & " WHERE " & warunek & If(order.Trim <> "", " ORDER BY " & order, "")
            Dim dt As New DataTable
            Try
                ' The connection string is read again on every call. Fill opens the closed
                ' connection itself and closes it afterwards, so no Open is needed here.
                Using polaczenie As New NpgsqlConnection(CStr(Rejestr_Odczytaj("Serwer_Polaczenie"))), adapter As New NpgsqlDataAdapter(sql, polaczenie)
                    ' Zero or a negative timeout leaves the Npgsql default.
                    If timeout > 0 Then adapter.SelectCommand.CommandTimeout = timeout
                    adapter.Fill(dt)
                End Using
            Catch ex As Exception
                Blad(sql, ex, pokaz_blad)
                ' A fresh table replaces any partly filled one, so on failure callers always get
                ' zero rows and zero columns.
                dt = New DataTable
            End Try
            Return dt
        End Function

        Public Sub Tabela_WykonajPolecenie(sql As String, Optional pokaz_blad As Boolean = True, Optional timeout As Integer = 0)
            Try
                Using polaczenie As New NpgsqlConnection(CStr(Rejestr_Odczytaj("Serwer_Polaczenie"))), polecenie As New NpgsqlCommand(sql, polaczenie)
                    If timeout > 0 Then polecenie.CommandTimeout = timeout
                    ' Unlike DataAdapter.Fill, ExecuteNonQuery needs the connection opened
                    ' explicitly.
                    polaczenie.Open()
                    polecenie.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Errors are only reported, never rethrown, so the caller continues as if the
                ' command had run.
                Blad(sql, ex, pokaz_blad)
            End Try
        End Sub

        Private Sub Blad(sql As String, ex As Exception, pokaz_blad As Boolean)
            If pokaz_blad Then
                ' do_logu is True, so the error also reaches the status window through
                ' JK_Komunikat, just as in the silent branch.
                JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Blad, JK_Funkcje_Graficzne._Ikona.Warning_Big, "Błąd SQL", sql & "||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona.Ok, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
            Else
                ' The "#C" prefix matches the one JK_Komunikat uses for its log entries.
                Form_Status_Dodaj_Opis("#CBłąd SQL: " & sql & " => " & ex.Message)
            End If
        End Sub

    End Module

End Namespace
