''' <summary>
''' Holds the extra-parameter table with its defaults, an empty-text helper and an encryption
''' routine. JK_Kr encrypts UTF-8 text with TripleDES under the MD5 hash of klucz, or of the library
''' name when klucz is empty, and returns Base64.
''' </summary>
Public Module Module_JK_Funkcje
    Public MyApp_Par_Dodatkowe As New JK_Parametry

    Public Class JK_Parametry
        Inherits Specialized.OrderedDictionary

        Public Sub AddNew(nazwa As String, wartosc As String)
            ' Adds a new name or replaces the value of an existing one in place, so a duplicate
            ' keeps its first position and its last value.
            Me(nazwa) = wartosc
        End Sub
    End Class

    Public Function JK_Czy_Puste(tekst As String, dodaj As String, gdy_niepuste As Boolean) As String
        ' ("a", "-", True) gives "a-" and ("", "-", True) gives ""; with False, ("", "x") gives
        ' "x" and ("a", "x") gives "a".
        If gdy_niepuste Then Return If(tekst = "", tekst, tekst & dodaj)
        Return If(tekst = "", dodaj, tekst)
    End Function

    Public Function JK_Kr(tekst As String, szyfruj As Boolean, klucz As String) As String
        Dim szyfr As New Security.Cryptography.TripleDESCryptoServiceProvider With {
            .Key = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(JK_Czy_Puste(klucz, "JK_Bibliotekax_4", False))),
            .IV = New Byte(7) {}}
        Dim b = Text.Encoding.UTF8.GetBytes(tekst)
        Return Convert.ToBase64String(szyfr.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
    End Function
End Module
