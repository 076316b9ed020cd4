''' <summary>
''' Fills ComboBox_Bazy_Wielofirmowosc, which must exist on the form, with the companies in
''' CDN.Bazy. It selects the one saved as "Baza" (or the first) and points the already open shared
''' _Connection at that database. The same reconnection runs on every later selection change, so the
''' connection follows the combo box.
''' </summary>
Public Module JK_Wielofirmowosc_Module
    Public Sub JK_OPT_Wielofirmowosc(forma As Form, zablokuj As Boolean)
        Dim lista As ComboBox = forma.Controls.Find("ComboBox_Bazy_Wielofirmowosc", True)(0)
        Dim bazy As New DataTable
        Using a As New OdbcDataAdapter("SELECT Baz_Nazwa, Baz_NazwaBazy FROM CDN.Bazy ORDER BY Baz_BazID", _Connection)
            a.Fill(bazy)
        End Using
        lista.DisplayMember = "Baz_Nazwa"
        lista.ValueMember = "Baz_NazwaBazy"
        lista.DataSource = bazy
        lista.SelectedValue = Rejestr_Odczytaj("Baza", False)
        If lista.SelectedIndex < 0 Then lista.SelectedIndex = 0

        Dim ustaw = Sub()
                        Dim b As New OdbcConnectionStringBuilder(ConfigurationManager.ConnectionStrings("Optima").ConnectionString)
                        b("Database") = lista.SelectedValue
                        _Connection.Close()
                        _Connection.ConnectionString = b.ConnectionString
                        _Connection.Open()
                        ' Selections made while _load is still True, including the first call
                        ' below, are applied but not remembered.
                        If Not _load Then Rejestr_Zapisz("Baza", lista.SelectedValue, False)
                    End Sub
        ustaw()
        AddHandler lista.SelectedIndexChanged, Sub() ustaw()
        lista.Enabled = Not zablokuj
    End Sub
End Module
