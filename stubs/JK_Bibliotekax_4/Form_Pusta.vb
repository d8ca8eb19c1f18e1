' Working replacement of the outside library JK_Bibliotekax_4: the base form of the program, with
' the options item at the top and the status strip at the bottom.
Public Class Form_Pusta
    Inherits Form

    Public ReadOnly MenuStrip_Pusta As New MenuStrip
    Public WithEvents TSMI_Opcje As New ToolStripMenuItem("Opcje")
    Public ReadOnly StatusStrip_Pusta As New StatusStrip
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Public _Form_Opcje As New Form_Opcje

    Public Sub New()
        MenuStrip_Pusta.Items.Add(TSMI_Opcje)
        StatusStrip_Pusta.Items.Add(TSL_Status)
        Controls.Add(MenuStrip_Pusta)
        Controls.Add(StatusStrip_Pusta)
        MainMenuStrip = MenuStrip_Pusta
    End Sub

    Public Sub TSL_Status_Ustaw_Ikone(obraz As Image, Optional x As Boolean = False, Optional y As Boolean = False)
        TSL_Status.Image = obraz
    End Sub

    Private Sub TSMI_Opcje_Click(sender As Object, e As EventArgs) Handles TSMI_Opcje.Click
        _Form_Opcje.Wczytaj_Parametry()
        _Form_Opcje.ShowDialog(Me)
    End Sub

End Class

Public Module Form_Pusta_Module

    ''' <summary>Image and text on the form's status label; nothing when there is no form.</summary>
    Public Sub TSL_Status_Ustaw_IkoneTekst(forma As Form_Pusta, obraz As Image, tekst As String, Optional x As Boolean = False, Optional y As Boolean = False)
        If forma Is Nothing Then Return
        forma.TSL_Status_Ustaw_Ikone(obraz)
        forma.TSL_Status.Text = tekst
    End Sub

End Module
