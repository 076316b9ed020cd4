' Imports the rows of one Excel sheet into the accounting database as VAT register headers,
' optionally matching or creating a contractor by tax number. The constructor registers default
' sheet and column names, and Form1_Load reads them into k1 to k8. Wczytaj_PLIK_xls then selects
' those columns into the shared _DataTable under the fixed aliases #K1 to #K8.
' Uporzadkuj_DataTable evens out the table's columns and rows. Zapisz_PLIK writes each row through
' Zapytanie inside one transaction, so the load has to finish before the import button is enabled.
Imports System.Data
Imports System.Data.OleDb
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_Wielofirmowosc_Module
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.Module_JK_Tabele

Public Class Form1

#Region "Zmienne moduł formy"
    Public pom_TYP_PLIKU As String = ""
    Dim WartosciParagonów
    ''' <summary>
    ''' Hold the source column names read from the registry in Form1_Load; position n maps to alias
    ''' #Kn in the query, so #K1 is NIP, #K5 is address and #K8 is due date.
    ''' </summary>
    Public k1, k2, k3, k4, k5, k6, k7, k8 As String
    Public demo As Boolean
#End Region

    Public Sub New()

        InitializeComponent()

        ' Defaults for the sheet and column-name settings that Form1_Load and Wczytaj_PLIK_xls
        ' read back by the same keys; the address default is empty, so that column stays out of
        ' the query unless a name is set.
        MyApp_Par_Dodatkowe.AddNew("Nazwa arkusza", "Arkusz1")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [NIP]", "NIP")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Nazwa]", "Nazwa")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Dokument]", "numer")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Data wystawienia]", "data_wystaw")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Adres]", "")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Netto]", "netto")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Brutto]", "brutto")
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Termin]", "termin")

        JK_Dodaj_Handler_MouseEnter_Leave(Me)

        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False
        Ustal_Connection(Me, True, "KB;KP", True)

        If Me.Tag = False Then End

    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable

        SS_Gorny.Visible = True
        SS_Dolny.Visible = True

        TSL_Status.TextAlign = ContentAlignment.MiddleLeft
        TSL_Status.Font = New Font("Microsoft Sans Serif", 8)

        demo = _Czy_Wersja_Demo

        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString() & 12345, True, ""), True, ""), False)

        ' Read once at load, so column-name changes made later take effect only after the form
        ' reloads.
        k1 = Rejestr_Odczytaj("Nazwa kolumny [NIP]", False)
        k2 = Rejestr_Odczytaj("Nazwa kolumny [Nazwa]", False)
        k3 = Rejestr_Odczytaj("Nazwa kolumny [Dokument]", False)
        k4 = Rejestr_Odczytaj("Nazwa kolumny [Data wystawienia]", False)
        k5 = Rejestr_Odczytaj("Nazwa kolumny [Adres]", False)
        k6 = Rejestr_Odczytaj("Nazwa kolumny [Netto]", False)
        k7 = Rejestr_Odczytaj("Nazwa kolumny [Brutto]", False)
        k8 = Rejestr_Odczytaj("Nazwa kolumny [Termin]", False)

        ' dla Optima 
        JK_OPT_Wielofirmowosc(Me, False)

        My.Application.DoEvents()

        _load = False

        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub

    Private Sub Button_Wczytaj_Click(sender As System.Object, e As System.EventArgs) Handles Button_Wczytaj.Click

        pom_TYP_PLIKU = "XLS"
        Wczytaj_PLIK_xls()

    End Sub

    Private Sub Button_Zapisz_Click(sender As System.Object, e As System.EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub

    Private Sub Wczytaj_PLIK_xls()

        Button_Zapisz.Text = "Rozpocznij import"
        ' Resetting the table and disabling the import button here means a cancelled or failed
        ' load cannot import rows left from an earlier file.
        _DataTable = New DataTable

        Button_Zapisz.Enabled = False
        OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        OpenFileDialog1.FileName = "*.xlsx"

        OpenFileDialog1.ShowDialog()

        Me.Refresh()

        ' jezeli jest dobrze podany plik

        If OpenFileDialog1.FileName <> "*.xls" And OpenFileDialog1.FileName <> "*.xlsx" Then

            ' Reached only when the dialog returned a real path; a cancelled dialog keeps the
            ' *.xlsx placeholder set above, which the check rejects.
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try

                _DataTable = New DataTable

                ' HDR=Yes takes the first sheet row as column names, matched against k1 to k8;
                ' IMEX=1 makes the provider read mixed-type columns as text.
                Dim strConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName & ";Extended Properties=" & Chr(34) & "Excel 12.0;HDR=Yes;IMEX=1" & Chr(34) & ";"

                Dim sql As String = ""

                ' Only configured columns are selected, each renamed to its fixed #K alias so
                ' later code does not depend on sheet headers.
                If k1.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k1 & "] as [#K1]"
                If k2.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k2 & "] as [#K2]"
                If k3.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k3 & "] as [#K3]"
                If k4.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k4 & "] as [#K4]"
                If k5.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k5 & "] as [#K5]"
                If k6.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k6 & "] as [#K6]"
                If k7.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k7 & "] as [#K7]"
                If k8.Trim <> "" Then sql = JK_Czy_Puste(sql, " , ", True) & " [" & k8 & "] as [#K8]"

                ' With sheet name Arkusz1 this ends in FROM [Arkusz1$]; in demo mode TOP 10 limits
                ' the load to ten rows.
                sql = "SELECT " & IIf(demo, " TOP  10 ", "") & sql & "    FROM [" & Rejestr_Odczytaj("Nazwa arkusza", False).Trim & "$] "

                Dim con As OleDbConnection = New OleDbConnection(strConnectionString)
                con.Open()
                Dim command As New OleDbCommand(sql, con)

                Dim adapter As OleDbDataAdapter = New OleDbDataAdapter(command)

                ' The inner Finally closes the file connection even when Fill throws; the outer
                ' Catch then reports the error.
                Try
                    adapter.Fill(_DataTable)
                Finally
                    adapter.Dispose()
                    command.Dispose()
                    con.Close()
                    con.Dispose()
                End Try

                Uporzadkuj_DataTable()

                Button_Zapisz.Text = "Rozpocznij import, liczba pozycji dokumentów: " & _DataTable.Rows.Count
                Button_Zapisz.Refresh()
                Button_Zapisz.Enabled = True

                My.Application.DoEvents()

            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Color_Blue, _Ikona._Krytyk, "Błąd", ex.Message, "", _Button_Ikona._OK, "", _Button_Ikona._Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona._Brak, Nothing)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try

            JK_Progres_Ukryj(JK_Progres)

        End If

    End Sub

    ''' <summary>
    ''' Adds every #K1 to #K8 column left out of the query, so Zapisz_PLIK can index all eight, and
    ''' drops rows whose values are all blank (a DBNull prints as empty). Select() returns an array,
    ''' so deleting inside the loop is allowed; AcceptChanges then removes the deleted rows from
    ''' Rows.
    ''' </summary>
    Private Sub Uporzadkuj_DataTable()

        ' kolumny pominięte w zapytaniu (puste w ustawieniach) są dodawane jako puste, a puste wiersze usuwane
        For i = 1 To 8
            If Not _DataTable.Columns.Contains("#K" & i) Then _DataTable.Columns.Add("#K" & i)
        Next
        For Each r As DataRow In _DataTable.Select()
            If r.ItemArray.All(Function(v) v.ToString.Trim = "") Then r.Delete()
        Next
        _DataTable.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Binds the values to the ? placeholders in the order given and runs the command on the shared
    ''' _Connection within transaction tr. It returns the first column of the first row, or Nothing
    ''' when there are no rows; for INSERTs the result is ignored.
    ''' </summary>
    Private Function Zapytanie(tekst As String, tr As OdbcTransaction, ParamArray wartosci() As Object) As Object
        Using c As New OdbcCommand(tekst, _Connection, tr)
            For Each w In wartosci
                c.Parameters.AddWithValue("?", w)
            Next
            Return c.ExecuteScalar()
        End Using
    End Function

    Private Sub Zapisz_PLIK()

        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
        ' One transaction covers every row, so the import is all or nothing.
        Dim tr As OdbcTransaction = _Connection.BeginTransaction()
        Dim n As Integer = 0

        Try
            For Each r As DataRow In _DataTable.Rows
                n += 1
                TSL_Status.Text = "Import pozycji " & n & " z " & _DataTable.Rows.Count
                SS_Dolny.Refresh()

                ' Dashes and spaces are removed here and in the stored NIP, so 123-456-78-90
                ' matches 1234567890.
                Dim nip As String = r("#K1").ToString.Replace("-", "").Replace(" ", "")
                Dim id As Object = Nothing
                ' The contractor lookup runs only when CheckBox1 is checked and the row has a NIP.
                ' A missing contractor is created only when RadioButton1 is checked, with the
                ' cleaned NIP as its code, and is then looked up again to get its id.
                If CheckBox1.Checked And nip <> "" Then
                    Const szukaj As String = "SELECT Knt_KntId FROM CDN.Kontrahenci WHERE REPLACE(REPLACE(Knt_Nip, '-', ''), ' ', '') = ?"
                    id = Zapytanie(szukaj, tr, nip)
                    If id Is Nothing And RadioButton1.Checked Then
                        Zapytanie("INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nip, Knt_Nazwa1, Knt_Adres) VALUES (?, ?, ?, ?)", tr, nip, r("#K1"), r("#K2"), r("#K5"))
                        id = Zapytanie(szukaj, tr, nip)
                    End If
                End If
                ' Rows without a matched contractor are assigned to the contractor coded
                ' !NIEOKREŚLONY!.
                If id Is Nothing Then id = Zapytanie("SELECT Knt_KntId FROM CDN.Kontrahenci WHERE Knt_Kod = ?", tr, "!NIEOKREŚLONY!")

                ' A blank due date is stored as NULL. VAT is brutto minus netto: netto 100 and
                ' brutto 123 give VAT 23. A blank or non-numeric amount makes CDec throw, which
                ' rolls back every row.
                Zapytanie("INSERT INTO CDN.VatNag (VaN_Dokument, VaN_DataWys, VaN_Termin, VaN_PodmiotID, VaN_RazemNetto, VaN_RazemVAT, VaN_RazemBrutto) VALUES (?, ?, ?, ?, ?, ?, ?)", tr,
                          r("#K3"), r("#K4"), If(r("#K8").ToString = "", DBNull.Value, r("#K8")), id, CDec(r("#K6")), CDec(r("#K7")) - CDec(r("#K6")), CDec(r("#K7")))
            Next
            tr.Commit()

            ' Runs only after Commit. Disabling the button stops the same table from being
            ' imported twice.
            TSL_Status.Text = "Zaimportowano dokumentów: " & n
            Button_Zapisz.Enabled = False

        Catch ex As Exception
            tr.Rollback()
            JK_Progres_Ukryj(JK_Progres)
            ' n is the 1-based position of the row that failed, because it is incremented before
            ' the row is processed.
            JK_Komunikat(_Tlo._Color_Blue, _Ikona._Krytyk, "Błąd", "Pozycja " & n & ": " & ex.Message, "", _Button_Ikona._OK, "", _Button_Ikona._Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona._Brak, Nothing)
        End Try

        JK_Progres_Ukryj(JK_Progres)

    End Sub

End Class
