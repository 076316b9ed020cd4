''' <summary>
''' Demo flag; it starts True, and Ustal_Connection sets it from the licence check when asked to.
''' </summary>
Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
End Module
