'-----------------------------------------------------------------------------------------------
' Stand-in for the Excel OLE DB provider (Microsoft.ACE.OLEDB.12.0, System.Data.OleDb):
' Mono's System.Data.OleDb throws NotImplementedException and the ACE provider is a Windows DLL.
' Reads .xlsx/.xls with ExcelDataReader and answers the SELECT that Form1 builds:
'   SELECT [TOP n] * [, ( a + b ) as [nazwa] , ...] FROM [arkusz$]
' First row = column names ('.' reported as '#'), as the provider does with HDR=YES.
'-----------------------------------------------------------------------------------------------
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelDataReader

Namespace OleDb

    Public Class OleDbConnection

        Private _Plik As String
        ' Sheets in workbook order: name -> rows of cell values (header row first)
        Private _Arkusze As New List(Of KeyValuePair(Of String, List(Of Object())))

        Public Sub New(connectionString As String)
            Dim parametry As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            _Plik = parametry("Data Source").ToString
        End Sub

        Public Sub Open()
            _Arkusze.Clear()
            Try
                Using strumien = File.OpenRead(_Plik), czytnik = ExcelReaderFactory.CreateReader(strumien)
                    Do
                        Dim wiersze As New List(Of Object())
                        While czytnik.Read
                            Dim wiersz(czytnik.FieldCount - 1) As Object
                            For i = 0 To czytnik.FieldCount - 1
                                wiersz(i) = czytnik.GetValue(i)
                            Next
                            wiersze.Add(wiersz)
                        End While
                        ' Wholly empty trailing rows are not rows
                        While wiersze.Count > 0 AndAlso wiersze.Last.All(AddressOf Pusta)
                            wiersze.RemoveAt(wiersze.Count - 1)
                        End While
                        _Arkusze.Add(New KeyValuePair(Of String, List(Of Object()))(czytnik.Name, wiersze))
                    Loop While czytnik.NextResult
                End Using
            Catch ex As Exception
                Throw New Exception("Nie można otworzyć pliku Excel: " & _Plik & " (" & ex.Message & ")", ex)
            End Try
        End Sub

        Public Sub Close()
            _Arkusze.Clear()
        End Sub

        Public Sub Dispose()
            Close()
        End Sub

        ' "Tables": one row per sheet, TABLE_NAME = sheet name & "$"
        Public Function GetSchema(name As String) As DataTable
            ' The name argument is ignored, so any collection name gives the sheet list with a
            ' lone TABLE_NAME column. System.Data.OleDb instead returns the requested schema
            ' collection, whose Tables rows carry further columns such as TABLE_TYPE.
            Dim tabela As New DataTable(name)
            tabela.Columns.Add("TABLE_NAME")
            For Each arkusz In _Arkusze
                tabela.Rows.Add(arkusz.Key & "$")
            Next
            Return tabela
        End Function

        ' The sheet (named with or without its "$") as a table of its first ile data rows
        Friend Function Tabela_Arkusza(nazwa As String, ile As Integer) As DataTable
            Dim znaleziony = _Arkusze.FirstOrDefault(Function(a) String.Equals(a.Key, nazwa, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(a.Key & "$", nazwa, StringComparison.OrdinalIgnoreCase))
            If znaleziony.Key Is Nothing Then Throw New Exception("Nie ma arkusza [" & nazwa & "] w pliku " & _Plik)

            Dim naglowek As Object() = If(znaleziony.Value.Count > 0, znaleziony.Value(0), New Object() {})
            Dim dane = znaleziony.Value.Skip(1).Take(ile).ToList
            Dim tabela As New DataTable(nazwa)
            For Each w In dane
                tabela.Rows.Add()
            Next
            For i = 0 To naglowek.Length - 1
                Dim nr = i
                Dim nazwa_kol As String = Convert.ToString(naglowek(i)).Replace(".", "#")
                If nazwa_kol = "" Then nazwa_kol = "F" & (i + 1)
                Dodaj_Kolumne(tabela, nazwa_kol, dane.Select(Function(w) w(nr)).ToList)
            Next
            Return tabela
        End Function

        Friend Shared Function Pusta(wartosc As Object) As Boolean
            Return wartosc Is Nothing OrElse TypeOf wartosc Is DBNull OrElse (TypeOf wartosc Is String AndAlso CStr(wartosc) = "")
        End Function

        ' Column type: Double if every non-empty value is a number, DateTime if every one is a date,
        ' else String (other values as text); empty values are DBNull.
        Friend Shared Sub Dodaj_Kolumne(tabela As DataTable, nazwa As String, wartosci As List(Of Object))
            Dim pelne = wartosci.Where(Function(w) Not Pusta(w)).ToList
            Dim typ As Type = GetType(String)
            If pelne.All(Function(w) TypeOf w Is Double) Then
                typ = GetType(Double)
            ElseIf pelne.All(Function(w) TypeOf w Is DateTime) Then
                typ = GetType(DateTime)
            End If
            Dim kolumna = tabela.Columns.Add(nazwa, typ)
            For i = 0 To wartosci.Count - 1
                If Pusta(wartosci(i)) Then
                    tabela.Rows(i)(kolumna) = DBNull.Value
                ElseIf typ Is GetType(String) Then
                    tabela.Rows(i)(kolumna) = Convert.ToString(wartosci(i))
                Else
                    tabela.Rows(i)(kolumna) = wartosci(i)
                End If
            Next
        End Sub

    End Class

    Public Class OleDbCommand

        Friend Sql As String
        Friend Connection As OleDbConnection

        Public Sub New(sql As String, connection As OleDbConnection)
            Me.Sql = sql
            Me.Connection = connection
        End Sub

        ''' <summary>
        ''' The body is empty, unlike the library's Dispose, which releases the command.
        ''' </summary>
        Public Sub Dispose()
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Private _Komenda As OleDbCommand

        Public Sub New(command As OleDbCommand)
            _Komenda = command
        End Sub

        ' Runs the SELECT, adds missing columns to table and appends the rows; returns their count
        Public Function Fill(table As DataTable) As Integer
            ' Only SELECT [TOP n] * [, (a + b) as [x]] FROM [sheet] is accepted and any other
            ' statement throws, whereas the ACE provider runs general SQL. DbDataAdapter.Fill
            ' opens a closed connection itself, but nothing here does: without an earlier Open the
            ' sheet list is empty and the lookup below throws.
            Dim zapytanie = Regex.Match(_Komenda.Sql, "^\s*SELECT\s+(?:TOP\s+(\d+)\s+)?\*(.*)FROM\s*\[([^\]]*)\]\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not zapytanie.Success Then Throw New Exception("Nieobsługiwane zapytanie: " & _Komenda.Sql)

            Dim wynik = _Komenda.Connection.Tabela_Arkusza(zapytanie.Groups(3).Value, If(zapytanie.Groups(1).Success, CInt(zapytanie.Groups(1).Value), Integer.MaxValue))

            ' ( a + b ) as [nazwa]: numbers add, text joins, an empty part gives DBNull
            For Each wyrazenie As Match In Regex.Matches(zapytanie.Groups(2).Value, "\(\s*(.*?)\s*\)\s*as\s*\[([^\]]*)\]", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim kolumny As New List(Of DataColumn)
                For Each skladnik In wyrazenie.Groups(1).Value.Split("+"c)
                    Dim nazwa = skladnik.Trim.TrimStart("["c).TrimEnd("]"c).Trim
                    If Not wynik.Columns.Contains(nazwa) Then Throw New Exception("Nie ma kolumny [" & nazwa & "] w arkuszu [" & wynik.TableName & "]")
                    kolumny.Add(wynik.Columns(nazwa))
                Next
                Dim wartosci As New List(Of Object)
                For Each w As DataRow In wynik.Rows
                    Dim czesci = kolumny.Select(Function(k) w(k)).ToList
                    If czesci.Any(Function(c) TypeOf c Is DBNull) Then
                        wartosci.Add(DBNull.Value)
                    ElseIf czesci.All(Function(c) TypeOf c Is Double) Then
                        wartosci.Add(czesci.Sum(Function(c) CDbl(c)))
                    Else
                        wartosci.Add(String.Concat(czesci.Select(Function(c) Convert.ToString(c))))
                    End If
                Next
                OleDbConnection.Dodaj_Kolumne(wynik, wyrazenie.Groups(2).Value, wartosci)
            Next

            For Each k As DataColumn In wynik.Columns
                If Not table.Columns.Contains(k.ColumnName) Then table.Columns.Add(k.ColumnName, k.DataType)
            Next
            For Each w As DataRow In wynik.Rows
                Dim nowy = table.NewRow
                For Each k As DataColumn In wynik.Columns
                    nowy(k.ColumnName) = w(k)
                Next
                table.Rows.Add(nowy)
            Next
            Return wynik.Rows.Count
        End Function

        Public Sub Dispose()
        End Sub

    End Class

End Namespace
