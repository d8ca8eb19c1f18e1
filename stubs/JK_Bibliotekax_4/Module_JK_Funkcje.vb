' Working replacement of the outside library JK_Bibliotekax_4: small helpers of the program.
Imports System.Globalization
Imports System.Text

Public Module Module_JK_Funkcje

    ''' <summary>The text ending in the character (appended when missing).</summary>
    Public Function JK_LastChar(tekst As String, znak As String) As String
        Return If(tekst.EndsWith(znak, StringComparison.Ordinal), tekst, tekst & znak)
    End Function

    ''' <summary>Parses the "MM/dd/yyyy" text of a date.</summary>
    Public Function JK_Data_Parse(tekst As String) As Date
        Return Date.ParseExact(tekst.Trim, "MM/dd/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Downloaded text ready to be saved as UTF-8: a leading byte-order mark dropped.</summary>
    Public Function JK_Konwertuj_Tekst_WIN_UTF8(tekst As String) As String
        Return If(tekst.StartsWith(ChrW(&HFEFF), StringComparison.Ordinal), tekst.Substring(1), tekst)
    End Function

    ''' <summary>Encodes a value before it is stored (True); decoding is not part of this replacement.</summary>
    Public Function JK_Kr(tekst As String, koduj As Boolean) As String
        Return If(koduj, Convert.ToBase64String(Encoding.UTF8.GetBytes(tekst)), tekst)
    End Function

    ''' <summary>Marks a long run: True shows the wait cursor and the status window, False ends it.</summary>
    Public Sub JK_Powiedz(start As Boolean)
        If start Then
            Cursor.Current = Cursors.WaitCursor
            Module_Form_Status.Form_Status_Pokaz()
        Else
            Cursor.Current = Cursors.Default
        End If
    End Sub

    ''' <summary>The author's debug hook: does nothing.</summary>
    Public Sub oo()
    End Sub

End Module

Public Module JK_Reduktor_Pamieci

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Module
