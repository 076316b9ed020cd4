''' <summary>
''' Holds the shared startup flags and the Optima ODBC connection, which Ustal_Connection sets up.
''' When licencja is set, an optional licence check sets demo mode. The connection is opened only
''' when Optima cooperation is on. The form's Tag records success (True) or any failure (False), and
''' a failure shows a message only when komunikat is set.
''' </summary>
Public Module JK_Module1
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
    Public _load As Boolean = True
    Public _Connection As OdbcConnection

    Public Sub Ustal_Connection(forma As Form, komunikat As Boolean, moduly As String, licencja As Boolean)
        Try
            If licencja Then _Czy_Wersja_Demo = Not JK_Sprawdz_Licencje(Application.ProductName, moduly)
            If _Wspolpraca_Z_Optima Then
                _Connection = New OdbcConnection(ConfigurationManager.ConnectionStrings("Optima").ConnectionString)
                _Connection.Open()
            End If
            forma.Tag = True
        Catch ex As Exception
            If komunikat Then JK_Komunikat(_Tlo._Color_Blue, _Ikona._Krytyk, "Błąd połączenia", ex.Message, "", _Button_Ikona._OK, "", _Button_Ikona._Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona._Brak, forma)
            forma.Tag = False
        End Try
    End Sub
End Module
