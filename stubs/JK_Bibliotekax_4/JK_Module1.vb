' Working replacement of the outside library JK_Bibliotekax_4: the program's settings and its
' error reporting.
Public Module JK_Module1

    Public Enum _Tlo
        GORNA_STOPKA_Z_IKONA
    End Enum

    Public Enum _Ikona
        Blad_20
    End Enum

    ''' <summary>Errors go to the status window.</summary>
    Public _Bledy_Do_Statusu As Boolean = True
    ''' <summary>Errors go to a message box.</summary>
    Public _Bledy_Do_Komunikatu As Boolean = True

    Public MyApp_Par_Dodatkowe As New Parametry

    ''' <summary>One setting: its name (the registry value's name), default, group and allowed values.</summary>
    Public Class Parametr
        Public Nazwa As String
        Public Domyslna As String
        Public Grupa As String
        Public Dozwolone As String()
    End Class

    Public Class Parametry
        Public ReadOnly Lista As New List(Of Parametr)

        ''' <summary>Registers a setting; a name already registered stays one entry.</summary>
        Public Sub AddNew(nazwa As String, domyslna As String, grupa As String, Optional dozwolone As String() = Nothing, Optional x As Object = Nothing)
            If Znajdz(nazwa) Is Nothing Then
                Lista.Add(New Parametr With {.Nazwa = nazwa, .Domyslna = domyslna, .Grupa = grupa, .Dozwolone = dozwolone})
            End If
        End Sub

        Public Function Znajdz(nazwa As String) As Parametr
            Return Lista.Find(Function(p) p.Nazwa = nazwa)
        End Function
    End Class

    ''' <summary>Reports the text and the exception's message as the two flags say.</summary>
    Public Sub _Bledy_Obsluga_Komunikatow_Catch(tekst As String, ex As Exception, Optional tlo As _Tlo = _Tlo.GORNA_STOPKA_Z_IKONA, Optional ikona As _Ikona = _Ikona.Blad_20)
        If _Bledy_Do_Statusu Then
            Module_Form_Status.Form_Status_Dodaj_Opis(tekst & ": " & ex.Message)
        End If
        If _Bledy_Do_Komunikatu Then
            MessageBox.Show(tekst.TrimStart("#"c, "C"c) & ControlChars.NewLine & ex.Message, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Module
