''' <summary>
''' Message helper whose _Ikona values equal MessageBoxIcon values, so JK_Komunikat can cast them
''' directly. It shows the text and title with an OK button and the given icon. It ignores every
''' other argument: background, captions, button icons, timeout, default result, width and owner.
''' </summary>
Public Module Module_Komunikat
    Public Enum _Tlo
        _Color_Blue
    End Enum

    Public Enum _Ikona
        _Krytyk = MessageBoxIcon.Error
    End Enum

    Public Enum _Button_Ikona
        _Brak
        _OK
    End Enum

    Public Function JK_Komunikat(tlo As _Tlo, ikona As _Ikona, tytul As String, tekst As String, przycisk1 As String, ikona1 As _Button_Ikona, przycisk2 As String, ikona2 As _Button_Ikona, na_wierzchu As Boolean, czas As Integer, domyslny As DialogResult, szerokosc As Integer, przycisk3 As String, ikona3 As _Button_Ikona, forma As Form) As DialogResult
        Return MessageBox.Show(tekst, tytul, MessageBoxButtons.OK, CType(ikona, MessageBoxIcon))
    End Function
End Module
