''' <summary>
''' Reads and writes string settings under HKCU\Software\JK, either shared or in a subkey named
''' after the running program; the key is created if missing and closed after each call. A missing
''' value falls back to its default in MyApp_Par_Dodatkowe, else to an empty string.
''' </summary>
Public Module JK_Rejestry
    Private Function Klucz(wspolny As Boolean) As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK" & If(wspolny, "", "\" & Application.ProductName))
    End Function

    Public Sub Rejestr_Zapisz(nazwa As String, wartosc As String, wspolny As Boolean)
        Using k = Klucz(wspolny)
            k.SetValue(nazwa, wartosc)
        End Using
    End Sub

    Public Function Rejestr_Odczytaj(nazwa As String, wspolny As Boolean) As String
        Using k = Klucz(wspolny)
            Return k.GetValue(nazwa, If(MyApp_Par_Dodatkowe(nazwa), ""))
        End Using
    End Function
End Module
