Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports Npgsql

'-----------------------------------------------------------------------
' Wspólne przygotowanie testów: ustawienia przykładowe, czysta baza, licencja bez zmian
' (wersja 0, demo), nowe okno główne (domyślna instancja, jak w programie).
'-----------------------------------------------------------------------
Public MustInherit Class Test_Bazowy
    Implements IDisposable

    ''' <summary>
    ''' The repository root is four directory levels above the test output directory. values.xml,
    ''' the stub script and the table script are all read relative to it.
    ''' </summary>
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' Each test writes this temp folder into the registry as the log location, so Log reads from a
    ''' known place.
    ''' </summary>
    Public Shared ReadOnly Folder_LOG As String = Path.Combine(Path.GetTempPath(), "JK_ImportVAT3_testy_LOG")
    ''' <summary>
    ''' Each test instance gets its own responder, whose timer starts on construction and is stopped
    ''' in Dispose.
    ''' </summary>
    Protected Odpowiedzi As New Odpowiadacz

    ''' <summary>
    ''' Resets shared state before every test, in order. The registry key is deleted first (False
    ''' means no error if it is absent), then refilled with one value per values.xml element, named
    ''' by its name attribute.
    ''' </summary>
    Protected Sub New()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\JK\JK_ImportVAT3", False)
        For Each v In XDocument.Load(Path.Combine(Repo, "src", "Ustawienia", "values.xml")).Root.Elements
            JK_Rejestry.Rejestr_Zapisz(v.@name, v.Value, False)
        Next
        JK_Rejestry.Rejestr_Zapisz("Scieżka do plików LOG", Folder_LOG, False)
        ' Today's log file is removed so Log returns only what the current test wrote.
        If File.Exists(Path.Combine(Folder_LOG, "JK_ImportVAT3_" & Format(Now, "yyyy-MM-dd") & ".log")) Then File.Delete(Path.Combine(Folder_LOG, "JK_ImportVAT3_" & Format(Now, "yyyy-MM-dd") & ".log"))
        ' One batch runs the stub script, drops JK_ImportVAT3_KNF and recreates it from the
        ' program's own script. Each test therefore starts from the same settings table.
        Sql(File.ReadAllText(Path.Combine(Repo, "stubs", "optima.sql")) & ";drop table if exists JK_ImportVAT3_KNF;" & File.ReadAllText(Path.Combine(Repo, "src", "JK_ImportVAT3_KNF.sql")))
        ' Demo mode and version 0 are the baseline. Tests that need more set a higher version
        ' through Okno or Konfiguracja before creating a form.
        Module_JK_Licencja._Czy_Wersja_Demo = True
        Module_JK_Licencja._Licencja_WersjaNr = 0
        ' These module fields live for the whole process and would carry values from one test to
        ' the next, so they are reset by hand.
        JK_ImportVAT3_Module.___tablica_kolumn_ze_srednikami = New ArrayList    'stan programu jak po starcie
        JK_Module_Optima.JK_OPT_Nieokreslony = Nothing
    End Sub

    ''' <summary>Nowe okno główne, pokazane (Form1_Load)</summary>
    Protected Function Okno(Optional wersja As Integer = 0) As Form1
        Module_JK_Licencja._Licencja_WersjaNr = wersja
        ' Clearing the default instance makes the next read of My.Forms.Form1 create a new form.
        ' Every call therefore gets a fresh window, whose Load runs on Show with the version
        ' already set.
        Global.JK_ImportVAT3.My.MyProject.Forms.Form1 = Nothing
        Dim f As Form1 = Global.JK_ImportVAT3.My.MyProject.Forms.Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>"Otwórz plik XLS" z odpowiedzią w oknie wyboru pliku, potem "Wczytaj dane z arkusza"</summary>
    Protected Sub Wczytaj(f As Form1, plik As String, Optional arkusz As String = Nothing, Optional rodzaj As String = "Sprzedaż")
        ' The path must be registered before the click because the file dialog is modal. The timer
        ' types the path in when the dialog becomes visible.
        Odpowiedzi.Plik(f.OpenFileDialog1) = plik
        f.Button_Wczytaj.PerformClick()
        f.ComboBox1.Text = rodzaj
        ' The Excel checkbox and sheet name are set only when a sheet is given; otherwise the
        ' form's defaults stay.
        If arkusz IsNot Nothing Then
            f.CheckBox_Excel.Checked = True
            f.ComboBox_Arkusz.Text = arkusz
        End If
        f.Button_WczytajArkusz.PerformClick()
    End Sub

    ''' <summary>Logowanie jak "Rozpocznij import" (serwer licencji hosta odmawia), potem Dodaj_Vat</summary>
    Protected Sub Importuj(f As Form1)
        ' The assertion stops the test before Dodaj_Vat if logging in ever succeeds.
        Assert.False(JK_Module_Optima.JK_CDN_LogowanieAutomatyczne("KH", f.ComboBox_Bazy_Wielofirmowosc))
        f.Dodaj_Vat()
    End Sub

    Public Shared Function Sql(polecenie As String, ParamArray parametry() As Object) As DataTable
        Using c As New NpgsqlConnection(Environment.GetEnvironmentVariable("CDN_POLACZENIE")), k As New NpgsqlCommand(polecenie, c)
            c.Open()
            For i = 0 To parametry.Length - 1
                k.Parameters.AddWithValue("p" & i, parametry(i))
            Next
            Dim t As New DataTable
            t.Load(k.ExecuteReader)
            Return t
        End Using
    End Function

    Public Shared Function Log() As String
        ' Returns an empty string while no log file exists yet.
        Return If(File.Exists(Module_LOG.LOG_Plik), File.ReadAllText(Module_LOG.LOG_Plik), "")
    End Function

    ''' <summary>Arkusz .xlsx: pierwszy wiersz - nazwy kolumn; liczby, daty (Date) i teksty</summary>
    Public Shared Function Xlsx(arkusz As String, ParamArray wiersze()() As Object) As String
        ' A unique temp path per call, so parallel or repeated workbooks never clash. The file is
        ' left in place for the caller.
        Dim plik = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".xlsx")
        ' Escapes XML special characters in cell text and in the sheet name.
        Dim xml = Function(s As String) Security.SecurityElement.Escape(s)
        Dim dane As New Text.StringBuilder
        For w = 0 To wiersze.Length - 1
            dane.Append("<row r=""" & (w + 1) & """>")
            For k = 0 To wiersze(w).Length - 1
                ' The column letter comes from ChrW(65 + k). For example, k = 2 in the second row
                ' (w = 1) gives address C2.
                Dim v = wiersze(w)(k), adres = ChrW(65 + k) & (w + 1)
                ' A Date is stored as its OLE automation serial number with style index 1. In
                ' styles.xml, index 1 is the second cellXfs entry, number format 14, a built-in
                ' date format.
                If TypeOf v Is Date Then
                    dane.Append("<c r=""" & adres & """ s=""1""><v>" & CDate(v).ToOADate & "</v></c>")
                ElseIf IsNumeric(v) AndAlso Not TypeOf v Is String Then
                    dane.Append("<c r=""" & adres & """><v>" & Convert.ToString(v, Globalization.CultureInfo.InvariantCulture) & "</v></c>")
                ElseIf v IsNot Nothing AndAlso v.ToString <> "" Then
                    dane.Append("<c r=""" & adres & """ t=""inlineStr""><is><t>" & xml(v.ToString) & "</t></is></c>")
                End If
            Next
            dane.Append("</row>")
        Next
        Dim czesci As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/><Override PartName=""/xl/styles.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.styles+xml""/></Types>"},
            {"_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""" & xml(arkusz) & """ sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/><Relationship Id=""rId2"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/styles"" Target=""styles.xml""/></Relationships>"},
            {"xl/styles.xml", "<styleSheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><fonts count=""1""><font/></fonts><fills count=""1""><fill/></fills><borders count=""1""><border/></borders><cellStyleXfs count=""1""><xf/></cellStyleXfs><cellXfs count=""2""><xf numFmtId=""0""/><xf numFmtId=""14"" applyNumberFormat=""1""/></cellXfs></styleSheet>"},
            {"xl/worksheets/sheet1.xml", "<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" & dane.ToString & "</sheetData></worksheet>"}}
        ' Each part becomes one zip entry. Its writer is disposed before the next entry is
        ' created, because a ZipArchive in Create mode allows only one open entry at a time.
        Using zip = ZipFile.Open(plik, ZipArchiveMode.Create)
            For Each c In czesci
                Using s As New StreamWriter(zip.CreateEntry(c.Key).Open())
                    s.Write(c.Value)
                End Using
            Next
        End Using
        Return plik
    End Function

    ''' <summary>
    ''' The responder timer is stopped first, then every open form is disposed. The list copy is
    ''' needed because disposing a form removes it from OpenForms during the loop.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Odpowiedzi.Dispose()
        For Each f In Application.OpenForms.Cast(Of Form).ToList
            f.Dispose()
        Next
    End Sub

End Class

'-----------------------------------------------------------------------
' Odpowiada na okna modalne jak użytkownik: komunikaty (zapamiętuje treść, klika przycisk
' z kolejki, domyślnie pierwszy) i okno wyboru pliku Mono (wpisuje ścieżkę, klika "Otwórz").
'-----------------------------------------------------------------------
Public Class Odpowiadacz
    Implements IDisposable

    ''' <summary>
    ''' The text of every message shown, in the order they appeared.
    ''' </summary>
    Public Teksty As New List(Of String)
    ''' <summary>
    ''' Button numbers for the coming messages; an empty queue means button 1.
    ''' </summary>
    Public Przyciski As New Queue(Of Integer)
    Public Okna As New Dictionary(Of Type, Func(Of Form, Boolean))  'co zrobić w oknie modalnym danego typu (True - zrobione)
    ''' <summary>
    ''' A pending path per dialog, removed once typed in.
    ''' </summary>
    Private Pliki As New Dictionary(Of FileDialog, String)
    ''' <summary>
    ''' A WinForms timer ticks inside any running message loop, including a modal dialog's, so it
    ''' can answer windows that block the test thread.
    ''' </summary>
    Private WithEvents Zegar As New Timer With {.Interval = 50, .Enabled = True}

    Public WriteOnly Property Plik(okno As FileDialog) As String
        Set(value As String)
            Pliki(okno) = value
        End Set
    End Property

    ''' <summary>
    ''' Reads a non-public instance field declared on FileDialog by name. If the field does not
    ''' exist, GetField returns Nothing and the call throws.
    ''' </summary>
    Private Shared Function Pole(o As Object, nazwa As String) As Object
        Return GetType(FileDialog).GetField(nazwa, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    Private Sub Zegar_Tick(sender As Object, e As EventArgs) Handles Zegar.Tick
        ' The visible message forms are copied to a list, because clicking a button closes the
        ' form and changes OpenForms.
        For Each k In Application.OpenForms.OfType(Of JK_Form_Komunikat).Where(Function(x) x.Visible).ToList
            Teksty.Add(k.Etykieta.Text)
            ' The queue is dequeued only when not empty. A value of 2 clicks Przycisk2, and any
            ' other value clicks Przycisk1.
            If If(Przyciski.Count > 0, Przyciski.Dequeue, 1) = 2 Then k.Przycisk2.PerformClick() Else k.Przycisk1.PerformClick()
        Next
        For Each o In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible And Okna.ContainsKey(x.GetType)).ToList
            ' A handler that returns False stays registered and runs again on the next tick.
            If Okna(o.GetType)(o) Then Okna.Remove(o.GetType)
        Next
        ' The loop runs over a copy, so removing entries inside is allowed, and p still holds its
        ' key afterwards.
        For Each p In Pliki.ToList
            If CType(Pole(p.Key, "form"), Form).Visible Then
                CType(Pole(p.Key, "fileNameComboBox"), ComboBox).Text = p.Value
                ' The entry is removed before the click closes the dialog, so the path is never
                ' typed twice on a later tick.
                Pliki.Remove(p.Key)
                CType(Pole(p.Key, "openSaveButton"), Button).PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Zegar.Dispose()
    End Sub

End Class
