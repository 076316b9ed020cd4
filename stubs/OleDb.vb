' Stand-in for the Excel OLE DB provider (Microsoft.ACE.OLEDB.12.0), a Windows component: runs the
' SELECT that Form1 builds ([TOP n] [header] as [alias], ... FROM [sheet$]) on the file through
' ExcelDataReader. The first row holds the headers; a column of mixed types is read as text.
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Public ReadOnly Plik As String

        Public Sub New(polaczenie As String)
            Plik = New Common.DbConnectionStringBuilder With {.ConnectionString = polaczenie}("Data Source")
        End Sub

        ''' <summary>
        ''' The real OleDbConnection.Open connects through the ACE provider; this one only checks
        ''' that the file exists, and Close and Dispose do nothing.
        ''' </summary>
        Public Sub Open()
            If Not IO.File.Exists(Plik) Then Throw New IO.FileNotFoundException("Nie można odnaleźć pliku '" & Plik & "'.")
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Public ReadOnly CommandText As String
        Public ReadOnly Connection As OleDbConnection

        Public Sub New(polecenie As String, polaczenie As OleDbConnection)
            CommandText = polecenie
            Connection = polaczenie
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Polecenie As OleDbCommand

        Public Sub New(polecenie As OleDbCommand)
            Me.Polecenie = polecenie
        End Sub

        ''' <summary>
        ''' The real adapter passes any SQL to the provider; this Fill understands only that SELECT
        ''' shape and throws InvalidOperationException for anything else or for a header it cannot
        ''' find.
        ''' </summary>
        Public Function Fill(tabela As DataTable) As Integer
            Dim zapytanie = Regex.Match(Polecenie.CommandText, "^\s*SELECT\s+(?:TOP\s+(\d+)\s+)?(.*?)\s*FROM\s+\[(.*)\$\]\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim kolumny = Regex.Matches(zapytanie.Groups(2).Value, "\[([^\]]*)\]\s+as\s+\[([^\]]*)\]", RegexOptions.IgnoreCase).Cast(Of Match)().ToList()
            If kolumny.Count = 0 Then Throw New InvalidOperationException("Błąd składni w zapytaniu: " & Polecenie.CommandText)
            Dim wiersze As New List(Of Object())
            Using plik = IO.File.OpenRead(Polecenie.Connection.Plik), arkusz = ExcelDataReader.ExcelReaderFactory.CreateReader(plik)
                Do Until String.Equals(arkusz.Name, zapytanie.Groups(3).Value, StringComparison.OrdinalIgnoreCase)
                    If Not arkusz.NextResult() Then Throw New InvalidOperationException("Nie można odnaleźć obiektu '" & zapytanie.Groups(3).Value & "$'.")
                Loop
                Dim naglowki As New List(Of String)
                If arkusz.Read() Then naglowki = Enumerable.Range(0, arkusz.FieldCount).Select(Function(i) Convert.ToString(arkusz.GetValue(i))).ToList()
                Dim indeksy = kolumny.Select(Function(k) naglowki.FindIndex(Function(n) String.Equals(n, k.Groups(1).Value, StringComparison.OrdinalIgnoreCase))).ToList()
                If indeksy.Contains(-1) Then Throw New InvalidOperationException("Nie podano wartości dla jednego lub kilku wymaganych parametrów.")
                Do While (zapytanie.Groups(1).Value = "" OrElse wiersze.Count < CInt(zapytanie.Groups(1).Value)) AndAlso arkusz.Read()
                    wiersze.Add(indeksy.Select(Function(i) If(arkusz.GetValue(i), DBNull.Value)).ToArray())
                Loop
            End Using
            For Each k In kolumny
                Dim j = tabela.Columns.Count
                Dim typy = wiersze.Select(Function(w) w(j).GetType()).Where(Function(t) t IsNot GetType(DBNull)).Distinct().ToList()
                tabela.Columns.Add(k.Groups(2).Value, If(typy.Count = 1, typy(0), GetType(String)))
            Next
            wiersze.ForEach(Sub(w) tabela.Rows.Add(w))
            Return wiersze.Count
        End Function

        Public Sub Dispose()
        End Sub
    End Class
End Namespace
