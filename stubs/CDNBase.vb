' Stand-in for the ERP host's (Optima) COM object model, namespace CDNBase: application, login,
' session and collections. Plain own code written from the program's calls, backed by PostgreSQL
' (tables in stubs/optima.sql; Npgsql connection string from the environment variable CDN_POLACZENIE).
Imports Npgsql

Namespace CDNBase

    '-----------------------------------------------------------------------------------------------
    Public Class Application

        Public Property HASPServerCommandLine As String = ""

        ' The licence server stand-in always refuses.
        Public ReadOnly Property HASPErrorDesc As String
            Get
                Return "Brak licencji: serwer klucza HASP odmówił dostępu."
            End Get
        End Property

        ' Called with the operator, password and company, optionally followed by the module flags.
        ' One database holds the company's tables; login itself does not fail.
        Public Function Login(ByVal _Operator As String, ByVal _Haslo As String, ByVal _Firma As String, ByVal ParamArray _Moduly() As Object) As Login
            Return New Login
        End Function

    End Class

    '-----------------------------------------------------------------------------------------------
    Public Class Login

        Public Function CreateSession() As AdoSession
            Return New AdoSession
        End Function

    End Class

    '-----------------------------------------------------------------------------------------------
    Public Class AdoSession

        ' New objects (AddNew) waiting for Save, in the order they were made.
        Friend ReadOnly Do_Zapisu As New List(Of Obiekt)

        Public Function CreateObject(ByVal _ProgID As String) As Object
            Select Case _ProgID.ToUpper
                Case "CDN.REJESTRYVAT" : Return New Kolekcja(Me, "cdn.VatNag", GetType(CDNRVAT.VATClass))
                Case "CDN.KONTRAHENCI" : Return New Kolekcja(Me, "cdn.Kontrahenci", GetType(CDNHeal.Kontrahent))
                Case "CDN.FORMYPLATNOSCI" : Return New Kolekcja(Me, "cdn.FormyPlatnosci", GetType(Obiekt))
                Case "CDN.WALUTY" : Return New Kolekcja(Me, "cdn.WalNazwy", GetType(CDNHeal.Waluta))
                Case "CDN.TYPYKURSOWWALUT" : Return New Kolekcja(Me, "cdn.WalKursy", GetType(Obiekt))
                Case "CDN.KATEGORIE" : Return New Kolekcja(Me, "cdn.Kategorie", GetType(CDNHeal.Kategoria))
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & _ProgID)
        End Function

        ' Writes every new object of the session in one transaction; each one only once.
        Public Sub Save()
            Using c = Obiekt.Polacz(), t = c.BeginTransaction()
                For Each o In Do_Zapisu
                    o.Zapisz(c)
                Next
                t.Commit()
            End Using
            Do_Zapisu.Clear()
        End Sub

    End Class

    '-----------------------------------------------------------------------------------------------
    ' Rows of one table (for Atrybuty and Elementy: only those of the parent object).
    Public Class Kolekcja

        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Tabela As String
        Private ReadOnly Typ As Type
        Private ReadOnly Rodzic As Obiekt
        Private ReadOnly Kolumna_Rodzica As String
        Friend ReadOnly Nowe As New List(Of Obiekt)

        Friend Sub New(ByVal _Sesja As AdoSession, ByVal _Tabela As String, ByVal _Typ As Type, Optional ByVal _Rodzic As Obiekt = Nothing, Optional ByVal _Kolumna_Rodzica As String = "")
            Sesja = _Sesja : Tabela = _Tabela : Typ = _Typ : Rodzic = _Rodzic : Kolumna_Rodzica = _Kolumna_Rodzica
        End Sub

        ' The first row where the program's filter (SQL text, run as given) holds; throws when there is none.
        Public Function Item(ByVal _Filtr As String) As Object
            Dim _Warunek As String = "(" & _Filtr & ")"
            If Rodzic IsNot Nothing Then _Warunek = Kolumna_Rodzica & " = @p0 AND " & _Warunek
            Dim t As DataTable
            Using c = Obiekt.Polacz()
                t = Obiekt.Zapytanie(c, "SELECT * FROM " & Tabela & " WHERE " & _Warunek & " ORDER BY 1 LIMIT 1", Rodzic?.ID)
            End Using
            If t.Rows.Count = 0 Then Throw New InvalidOperationException("Nie znaleziono obiektu (" & Tabela & "): " & _Filtr)
            Dim o = Nowy()
            o.Wczytaj(t.Rows(0))
            Return o
        End Function

        Public Function AddNew() As Object
            Dim o = Nowy()
            Nowe.Add(o)
            Sesja.Do_Zapisu.Add(o)
            Return o
        End Function

        ' Takes a new object out of the session, with its lines and attributes: Save does not write it.
        Public Sub Delete(ByVal _Obiekt As Object)
            Nowe.Remove(_Obiekt)
            Sesja.Do_Zapisu.RemoveAll(Function(o) o Is _Obiekt OrElse o.Rodzic Is _Obiekt)
        End Sub

        Private Function Nowy() As Obiekt
            Dim o As Obiekt = Activator.CreateInstance(Typ)
            o.Sesja = Sesja
            o.Rodzic = Rodzic
            Return o
        End Function

    End Class

    '-----------------------------------------------------------------------------------------------
    ' Row object with ID (0 until saved); also the plain object for payment forms and rate types.
    Public Class Obiekt

        Public Property ID As Integer
        Friend Sesja As AdoSession
        Friend Rodzic As Obiekt

        ' The ID is each table's first column.
        Friend Overridable Sub Wczytaj(ByVal r As DataRow)
            ID = r(0)
        End Sub

        Friend Overridable Sub Zapisz(ByVal c As NpgsqlConnection)
        End Sub

        '----- database
        Friend Shared Function Polacz() As NpgsqlConnection
            Dim c As New NpgsqlConnection(Environment.GetEnvironmentVariable("CDN_POLACZENIE"))
            c.Open()
            Return c
        End Function

        ' Runs SQL with the values as parameters @p0, @p1, ... (Nothing and an unset date are NULL).
        Friend Shared Function Zapytanie(ByVal c As NpgsqlConnection, ByVal _SQL As String, ByVal ParamArray _Wartosci() As Object) As DataTable
            Using cmd As New NpgsqlCommand(_SQL, c)
                For i = 0 To _Wartosci.Length - 1
                    Dim w = _Wartosci(i)
                    If w Is Nothing OrElse (TypeOf w Is Date AndAlso w = Date.MinValue) Then w = DBNull.Value
                    cmd.Parameters.AddWithValue("p" & i, w)
                Next
                Dim t As New DataTable
                Using rd = cmd.ExecuteReader()
                    t.Load(rd)
                End Using
                Return t
            End Using
        End Function

        ' INSERT of pairs column, value; returns the new ID (0 for a table without one).
        Friend Shared Function Wstaw(ByVal c As NpgsqlConnection, ByVal _Tabela As String, ByVal _Kolumna_ID As String, ByVal ParamArray _Pary() As Object) As Integer
            Dim _Kolumny As New List(Of String), _Wartosci As New List(Of Object), _Parametry As New List(Of String)
            For i = 0 To _Pary.Length - 1 Step 2
                _Parametry.Add("@p" & _Kolumny.Count)
                _Kolumny.Add(_Pary(i))
                _Wartosci.Add(_Pary(i + 1))
            Next
            Dim _SQL = "INSERT INTO " & _Tabela & " (" & String.Join(", ", _Kolumny) & ") VALUES (" & String.Join(", ", _Parametry) & ")"
            If _Kolumna_ID = "" Then
                Zapytanie(c, _SQL, _Wartosci.ToArray)
                Return 0
            End If
            Return Zapytanie(c, _SQL & " RETURNING " & _Kolumna_ID, _Wartosci.ToArray).Rows(0)(0)
        End Function

    End Class

End Namespace
