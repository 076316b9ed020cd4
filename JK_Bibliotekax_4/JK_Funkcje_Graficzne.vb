''' <summary>
''' Buttons placed directly on the form turn flat while hovered and standard again on leave; buttons
''' inside containers are not reached.
''' </summary>
Public Module JK_Funkcje_Graficzne
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(forma As Form)
        For Each b In forma.Controls.OfType(Of Button)()
            AddHandler b.MouseEnter, Sub() b.FlatStyle = FlatStyle.Flat
            AddHandler b.MouseLeave, Sub() b.FlatStyle = FlatStyle.Standard
        Next
    End Sub
End Module
