''' <summary>
''' Shared DataTable that the tests read after a file is loaded.
''' </summary>
Public Module Module_JK_Tabele
    Public _DataTable As New DataTable
End Module
