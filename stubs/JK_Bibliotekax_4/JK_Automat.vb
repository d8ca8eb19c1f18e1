' Working replacement of the outside library JK_Bibliotekax_4: the automat. While it is switched
' on, its timer raises WykonajAkcje at each interval.
Public Class JK_Automat
    Inherits UserControl

    Public Event WykonajAkcje()

    Public WithEvents CheckBox_Wlacz As New CheckBox With {.Text = "Automat włączony", .Location = New Point(6, 6), .AutoSize = True}
    Public NumericUpDown_Interwal As New NumericUpDown With {.Minimum = 1, .Maximum = 86400, .Value = 300, .Location = New Point(130, 32), .Width = 80}
    Public ReadOnly Label_Stan As New Label With {.Text = "automat wyłączony", .Location = New Point(6, 62), .AutoSize = True}
    Private WithEvents Timer_Automat As New Timer

    Public Sub New()
        Controls.Add(CheckBox_Wlacz)
        Controls.Add(New Label With {.Text = "Co ile sekund:", .Location = New Point(6, 34), .AutoSize = True})
        Controls.Add(NumericUpDown_Interwal)
        Controls.Add(Label_Stan)
    End Sub

    Public Sub Timer_Stop(tekst As String)
        Timer_Automat.Stop()
        Label_Stan.Text = tekst
    End Sub

    ''' <summary>Starts the timer again while the switch is on.</summary>
    Public Sub Timer_Start()
        If CheckBox_Wlacz.Checked Then
            Timer_Automat.Interval = CInt(NumericUpDown_Interwal.Value) * 1000
            Timer_Automat.Start()
            Label_Stan.Text = "automat włączony, co " & NumericUpDown_Interwal.Value & " s"
        End If
    End Sub

    Private Sub CheckBox_Wlacz_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Wlacz.CheckedChanged
        If CheckBox_Wlacz.Checked Then
            Timer_Start()
        Else
            Timer_Stop("automat wyłączony")
        End If
    End Sub

    Private Sub Timer_Automat_Tick(sender As Object, e As EventArgs) Handles Timer_Automat.Tick
        RaiseEvent WykonajAkcje()
    End Sub

End Class

Public Class JK_Progress
    Inherits ProgressBar
End Class
