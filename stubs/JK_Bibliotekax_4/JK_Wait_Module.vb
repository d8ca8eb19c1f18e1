' Working replacement of the outside library JK_Bibliotekax_4: a small window that asks to wait.
Public Module JK_Wait_Module

    Private _Okno As Form

    Public Sub JK_Wait_Pokaz(tekst As String, pozycja As FormStartPosition, wlasciciel As Form)
        JK_Wait_Ukryj()
        _Okno = New Form With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .Size = New Size(200, 100),
                               .StartPosition = pozycja, .ShowInTaskbar = False, .ControlBox = False}
        _Okno.Controls.Add(New Label With {.Text = tekst, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        _Okno.Show(wlasciciel)
        _Okno.Refresh()
    End Sub

    Public Sub JK_Wait_Ukryj()
        If _Okno IsNot Nothing Then
            _Okno.Close()
            _Okno = Nothing
        End If
    End Sub

End Module
