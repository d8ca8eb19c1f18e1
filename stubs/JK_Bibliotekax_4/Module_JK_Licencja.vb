' Working replacement of the outside library JK_Bibliotekax_4: the licence state. No licence can be
' had here, so the program stays a demo and the demo limits stay in force.
Public Module Module_JK_Licencja

    Public _Czy_Wersja_Demo As Boolean = True

End Module
