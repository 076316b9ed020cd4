''' <summary>
''' Form with a top strip holding an Opcje item, a hidden bottom status strip, a hidden marquee
''' progress bar and a hidden options panel. Opcje fills the panel's two-column grid from the keys
''' of MyApp_Par_Dodatkowe and their per-program registry values, then shows the panel. Zapisz
''' writes every row back to the registry and hides the panel.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Status As New ToolStripStatusLabel
    Public _Form_Opcje As New Panel With {.Size = New Size(320, 250), .Visible = False}
    Public JK_Progres As New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Visible = False}
    Private DGV_Opcje As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

    Public Sub New()
        SS_Gorny.Items.Add("Opcje", Nothing, AddressOf Pokaz_Opcje)
        SS_Dolny.Items.Add(TSL_Status)
        DGV_Opcje.Columns.Add("Nazwa", "Nazwa")
        DGV_Opcje.Columns.Add("Wartosc", "Wartość")
        DGV_Opcje.Columns(0).ReadOnly = True
        Dim zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom}
        AddHandler zapisz.Click, AddressOf Zapisz_Opcje
        _Form_Opcje.Controls.AddRange({DGV_Opcje, zapisz})
        Controls.AddRange({_Form_Opcje, JK_Progres, SS_Gorny, SS_Dolny})
    End Sub

    Private Sub Pokaz_Opcje(sender As Object, e As EventArgs)
        DGV_Opcje.Rows.Clear()
        For Each nazwa As String In MyApp_Par_Dodatkowe.Keys
            DGV_Opcje.Rows.Add(nazwa, Rejestr_Odczytaj(nazwa, False))
        Next
        _Form_Opcje.Show()
        _Form_Opcje.BringToFront()
    End Sub

    Private Sub Zapisz_Opcje(sender As Object, e As EventArgs)
        ' Commits a cell that is still being edited; without it the value just typed would be
        ' missing from Value.
        DGV_Opcje.EndEdit()
        For Each w As DataGridViewRow In DGV_Opcje.Rows
            ' & "" turns an empty cell (Nothing) into an empty string before it is written.
            Rejestr_Zapisz(w.Cells(0).Value, w.Cells(1).Value & "", False)
        Next
        _Form_Opcje.Hide()
    End Sub
End Class
