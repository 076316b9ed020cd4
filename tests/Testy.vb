' Form1 as the program makes it, against the Optima stand-in (stubs/optima.sh); a dialog is answered by a timer.
Public Class Testy
    Implements IDisposable

    ''' <summary>
    ''' Forms made by Nowa; xUnit builds a new Testy for each test and disposes it afterwards, which
    ''' disposes them.
    ''' </summary>
    Private ReadOnly Formy As New List(Of Form1)

    Public Sub New()
        ' settings start from their defaults (they are kept under the running program's name, the test host's here)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\JK", False)
        ' Both companies lose all VAT documents and every contractor but the !NIEOKREŚLONY!
        ' placeholder, so a contractor count of 1 below means nothing was added.
        For Each baza In {"CDN_Firma_Demo", "CDN_Druga_Firma"}
            Tekst(baza, "DELETE FROM CDN.VatNag; DELETE FROM CDN.Kontrahenci WHERE Knt_Kod <> '!NIEOKREŚLONY!'")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Formy.ForEach(Sub(f) f.Dispose())
    End Sub

    Private Function Nowa() As Form1
        Dim f As New Form1
        ' Show raises Load, so the form's Load handling has run before the test uses it.
        f.Show()
        Formy.Add(f)
        Return f
    End Function

    ' Clicks przycisk and closes every window it opens: the file dialog after naming plik in it, a message.
    ' Gives the titles of the windows after the file dialog.
    Private Function Klik(przycisk As Button, Optional plik As String = Nothing) As String
        Dim okna As New List(Of String)
        ' A WinForms timer ticks on the UI thread, so it still fires while PerformClick waits
        ' inside a modal dialog; ticks do nothing while a Form1 is the last open form.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               Dim okno = Application.OpenForms(Application.OpenForms.Count - 1)
                               If TypeOf okno Is Form1 Then Return
                               ' Only the first window handled gets the test file, taken from the
                               ' dane folder beside the test binaries and put into OpenFileDialog1
                               ' before closing; clearing plik makes each later window be recorded
                               ' by its title.
                               If plik IsNot Nothing Then CType(przycisk.FindForm(), Form1).OpenFileDialog1.FileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dane", plik)
                               If plik Is Nothing Then okna.Add(okno.Text)
                               plik = Nothing
                               okno.Close()
                           End Sub
        t.Start()
        przycisk.PerformClick()
        t.Dispose()
        ' Titles are joined with ';', so two messages titled Błąd give "Błąd;Błąd" and none gives
        ' an empty string.
        Return String.Join(";", okna)
    End Function

    ''' <summary>
    ''' Uses its own connection to the named database, not the shared _Connection, and returns the
    ''' first value as text; no row or a null value gives an empty string.
    ''' </summary>
    Private Function Tekst(baza As String, sql As String) As String
        Dim b As New OdbcConnectionStringBuilder(ConfigurationManager.ConnectionStrings("Optima").ConnectionString)
        b("Database") = baza
        Using c As New OdbcConnection(b.ConnectionString)
            c.Open()
            Return New OdbcCommand(sql, c).ExecuteScalar() & ""
        End Using
    End Function

    Private Function Rejestr_VAT(baza As String) As String
        ' Each document becomes number;issued;due;net;VAT;gross;contractor code, ordered by id and
        ' joined by '|'; concat_ws drops nulls, so FV/2/2026, which has no due date, has one field
        ' fewer in the import test.
        Return Tekst(baza, "SELECT string_agg(concat_ws(';', VaN_Dokument, VaN_DataWys, VaN_Termin, VaN_RazemNetto, VaN_RazemVAT, VaN_RazemBrutto, Knt_Kod), '|' ORDER BY VaN_VaNID) FROM CDN.VatNag JOIN CDN.Kontrahenci ON Knt_KntId = VaN_PodmiotID")
    End Function

    <Fact> Public Sub Start_pokazuje_firmy_w_wersji_demo()
        Dim f = Nowa()
        Assert.Equal(2, f.ComboBox_Bazy_Wielofirmowosc.Items.Count)
        ' JK_Sprawdz_Licencje returns False, so demo mode is expected.
        Assert.True(f.demo)
    End Sub

    <Fact> Public Sub Wybrana_firma_jest_pamietana()
        ' A change on a loaded form must save "Baza", so the next form restores index 1 and leaves
        ' the shared _Connection on that company.
        Nowa().ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 1
        Assert.Equal(1, Nowa().ComboBox_Bazy_Wielofirmowosc.SelectedIndex)
        Assert.Equal("CDN_Druga_Firma", _Connection.Database)
    End Sub

    <Fact> Public Sub Wczytanie_pliku_pomija_puste_wiersze_i_kolumny()
        Dim f = Nowa()
        Assert.Equal("", Klik(f.Button_Wczytaj, "dokumenty.xlsx"))
        Assert.True(f.Button_Zapisz.Enabled)
        Assert.Equal("Rozpocznij import, liczba pozycji dokumentów: 3", f.Button_Zapisz.Text)
        Assert.Equal("", _DataTable.Rows(0)("#K5").ToString)
    End Sub

    <Fact> Public Sub Wersja_demo_czyta_dziesiec_wierszy()
        Dim f = Nowa()
        Klik(f.Button_Wczytaj, "dwanascie.xls")
        ' A twelve-row file yields ten rows in demo mode.
        Assert.Equal(10, _DataTable.Rows.Count)
    End Sub

    <Fact> Public Sub Anulowanie_i_bledna_kolumna_nie_pozwalaja_importowac()
        Dim f = Nowa()
        Klik(f.Button_Wczytaj, "dokumenty.xlsx")
        ' Cancelling the dialog, with no file named, empties _DataTable and disables import.
        Klik(f.Button_Wczytaj)
        Assert.False(f.Button_Zapisz.Enabled)
        Assert.Equal(0, _DataTable.Rows.Count)

        ' Mapping Termin to a header missing from the file makes Fill throw, which is reported in
        ' a message titled Błąd.
        Rejestr_Zapisz("Nazwa kolumny [Termin]", "brak", False)
        f = Nowa()
        Assert.Equal("Błąd", Klik(f.Button_Wczytaj, "dokumenty.xlsx"))
        Assert.False(f.Button_Zapisz.Enabled)
    End Sub

    <Fact> Public Sub Import_zapisuje_dokumenty_w_wybranej_firmie()
        Dim f = Nowa()
        Klik(f.Button_Wczytaj, "dokumenty.xlsx")
        Assert.Equal("", Klik(f.Button_Zapisz))
        Assert.Equal("Zaimportowano dokumentów: 3", f.TSL_Status.Text)
        Assert.False(f.Button_Zapisz.Enabled)
        Assert.Equal("FV/1/2026;2026-12-01;2026-12-15;100.00;23.00;123.00;1111111111|FV/2/2026;2026-12-02;200.50;46.12;246.62;1111111111|FV/3/2026;2026-12-03;2026-12-17;10.00;2.30;12.30;!NIEOKREŚLONY!", Rejestr_VAT("CDN_Firma_Demo"))
        Assert.Equal("", Rejestr_VAT("CDN_Druga_Firma"))
    End Sub

    <Fact> Public Sub Nieznany_NIP_bez_zakladania_daje_nieokreslonego()
        Dim f = Nowa()
        f.RadioButton_Nieokreslony.Checked = True
        Klik(f.Button_Wczytaj, "dokumenty.xlsx")
        Klik(f.Button_Zapisz)
        ' Only the placeholder contractor exists, and all three documents point at it.
        Assert.Equal("1", Tekst("CDN_Firma_Demo", "SELECT count(*) FROM CDN.Kontrahenci"))
        Assert.Equal("3", Tekst("CDN_Firma_Demo", "SELECT count(*) FROM CDN.VatNag WHERE VaN_PodmiotID = (SELECT Knt_KntId FROM CDN.Kontrahenci WHERE Knt_Kod = '!NIEOKREŚLONY!')"))
    End Sub

    <Fact> Public Sub Blad_importu_wycofuje_wszystko()
        Dim f = Nowa()
        Klik(f.Button_Wczytaj, "blad.xlsx")
        Assert.Equal("Błąd", Klik(f.Button_Zapisz))
        ' The failed import leaves no documents and no new contractor, and Zapisz stays enabled.
        Assert.Equal("", Rejestr_VAT("CDN_Firma_Demo"))
        Assert.Equal("1", Tekst("CDN_Firma_Demo", "SELECT count(*) FROM CDN.Kontrahenci"))
        Assert.True(f.Button_Zapisz.Enabled)
    End Sub

    <Fact> Public Sub Opcje_zapisane_czyta_nastepna_forma()
        Dim f = Nowa()
        f.SS_Gorny.Items(0).PerformClick()
        ' Controls(0) is the grid and Controls(1) is the Zapisz button, in AddRange order.
        Dim siatka As DataGridView = f._Form_Opcje.Controls(0)
        Assert.Equal(9, siatka.Rows.Count)
        ' Row 5 is the sixth parameter; the last assertion reads its saved value back from a new
        ' form.
        siatka.Rows(5).Cells(1).Value = "adres"
        CType(f._Form_Opcje.Controls(1), Button).PerformClick()
        Assert.False(f._Form_Opcje.Visible)
        Assert.Equal("adres", Nowa().k5)
    End Sub
End Class
