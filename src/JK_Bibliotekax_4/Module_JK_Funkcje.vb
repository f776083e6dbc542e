Imports System.Globalization
Imports System.Text

Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Funkcje ogólne
    '-----------------------------------------------------------------------
    Public Module Module_JK_Funkcje

        ''' <summary>
        ''' JK_Kr uses this key whenever it is given an empty key, so text encrypted that way must
        ''' be decrypted with an empty key or with this same string.
        ''' </summary>
        Private Const Klucz_Domyslny As String = "JK_Bibliotekax_4"

        ' Szyfr ustawień: XOR z bajtami klucza, potem Base64 (szyfruj = False odwraca)
        Public Function JK_Kr(tekst As String, szyfruj As Boolean, Optional klucz As String = "") As String
            Dim k() As Byte = Encoding.UTF8.GetBytes(If(klucz = "", Klucz_Domyslny, klucz))
            ' Appending "" turns Nothing into an empty string, so Nothing gives an empty result
            ' instead of an exception; decrypting text that is not valid Base64 throws
            ' FormatException.
            Dim b() As Byte = If(szyfruj, Encoding.UTF8.GetBytes(tekst & ""), Convert.FromBase64String(tekst & ""))
            For i As Integer = 0 To b.Length - 1
                ' The key repeats cyclically: with a 3-byte key, index 3 is XORed with key byte 0.
                ' XOR with the same key twice restores the bytes, so one loop serves both
                ' directions.
                b(i) = b(i) Xor k(i Mod k.Length)
            Next
            ' Decrypting with a different key than was used to encrypt does not fail here; the
            ' bytes are decoded as UTF-8 and come out garbled.
            Return If(szyfruj, Convert.ToBase64String(b), Encoding.UTF8.GetString(b))
        End Function

        ' Data z tekstu wg formatu; format "" = data kultury bieżącej albo ISO yyyy-MM-dd (także z czasem).
        ' Nothing, gdy to nie data
        Public Function JK_Data_Parse(tekst As String, format As String) As Date?
            Dim d As Date
            If format = "" Then
                ' The current culture is tried first and the ISO forms only after it; "s" is the
                ' sortable pattern yyyy-MM-ddTHH:mm:ss.
                If Date.TryParse(tekst, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, d) OrElse
                   Date.TryParseExact(tekst, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "s"}, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            ElseIf Date.TryParseExact(tekst, format, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, d) Then
                Return d
            End If
            ' The return type is Date?, so Nothing here is a null result, not Date.MinValue.
            Return Nothing
        End Function

        ' Wartość albo domyślna dla DBNull/Nothing
        Public Function JK_Null(wartosc As Object, domyslna As Object) As Object
            Return If(wartosc Is Nothing OrElse IsDBNull(wartosc), domyslna, wartosc)
        End Function

        Public Function JK_Nothing(wartosc As Object, domyslna As Object) As Object
            Return JK_Null(wartosc, domyslna)
        End Function

        ' Wcześniejsza z dat
        Public Function JK_MIN(d1 As Date, d2 As Date) As Date
            ' When the dates are equal, d2 is returned, which has the same value.
            Return If(d1 < d2, d1, d2)
        End Function

        ' Znaczniki do debugowania - w wersji release bez działania
        Public Sub oo()
        End Sub

        Public Sub JK_Stop(tekst As String)
            Debug.WriteLine("JK_Stop: " & tekst)
        End Sub

    End Module

    Public Module JK_Reduktor_Pamieci

        Public Sub JK_Redukuj_Pamiec()
            ' WaitForPendingFinalizers blocks until the queued finalizers have run; objects
            ' released by those finalizers are reclaimed only in a later collection.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Sub

    End Module

End Namespace
