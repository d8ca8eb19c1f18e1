' Working replacement of the outside library JK_Bibliotekax_4: the status window, a log of what
' the program does. A leading code #Z, #C, #N, #S or #P gives the line's colour.
Public Class Form_Status
    Inherits Form

    Public ReadOnly Opis As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}

    Public Sub New()
        Text = "Status"
        Size = New Size(520, 360)
        Controls.Add(Opis)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Closing only hides the window, so the log goes on.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class

Public Module Module_Form_Status

    Public _Form_Status As Form_Status

    Private ReadOnly Kolory As New Dictionary(Of String, Color) From {
        {"#Z", Color.Green}, {"#C", Color.Red}, {"#N", Color.Navy}, {"#S", Color.Gray}, {"#P", Color.Purple}}

    Public Sub Form_Status_Pokaz()
        If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then _Form_Status = New Form_Status
        _Form_Status.Show()
    End Sub

    ''' <summary>Appends a line to the status window and shows it.</summary>
    Public Sub Form_Status_Dodaj_Opis(tekst As String, Optional x As Boolean = False, Optional y As String = "", Optional z As Boolean = False, Optional w As Boolean = False)
        Form_Status_Pokaz()
        Dim kolor As Color = Color.Black
        If tekst.Length >= 2 AndAlso Kolory.ContainsKey(tekst.Substring(0, 2)) Then
            kolor = Kolory(tekst.Substring(0, 2))
            tekst = tekst.Substring(2)
        End If
        With _Form_Status.Opis
            .SelectionStart = .TextLength
            .SelectionColor = kolor
            .AppendText(tekst & ControlChars.NewLine)
            .ScrollToCaret()
        End With
    End Sub

    Public Sub Form_Status_Dodaj_Opis_Debug(tekst As String, x As Boolean, y As String, z As Boolean)
        Debug.WriteLine(tekst)
    End Sub

End Module
