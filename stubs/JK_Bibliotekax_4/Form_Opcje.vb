' Working replacement of the outside library JK_Bibliotekax_4: the settings screen. Lists every
' setting of MyApp_Par_Dodatkowe by group with its current value and stores them with Rejestr_Zapisz.
Public Class Form_Opcje
    Inherits Form

    ''' <summary>The editor of each setting by its name: a list for allowed values, else a text box.</summary>
    Public ReadOnly Edytory As New Dictionary(Of String, Control)
    Private ReadOnly Tabela As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2}
    Public WithEvents Button_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom, .Height = 32}

    Public Sub New()
        Text = "Opcje"
        Size = New Size(760, 560)
        StartPosition = FormStartPosition.Manual
        Tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        Tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        Controls.Add(Tabela)
        Controls.Add(Button_Zapisz)
    End Sub

    Public Sub Wczytaj_Parametry()
        Tabela.Controls.Clear()
        Edytory.Clear()
        Dim grupy As New List(Of String)
        For Each p As Parametr In MyApp_Par_Dodatkowe.Lista
            If Not grupy.Contains(p.Grupa) Then grupy.Add(p.Grupa)
        Next
        For Each grupa As String In grupy
            Dim naglowek As New Label With {.Text = grupa, .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)}
            Tabela.Controls.Add(naglowek)
            Tabela.SetColumnSpan(naglowek, 2)
            For Each p As Parametr In MyApp_Par_Dodatkowe.Lista.FindAll(Function(x) x.Grupa = grupa)
                Dim wartosc As String = Rejestr_Odczytaj(p.Nazwa).ToString
                Dim edytor As Control
                If p.Dozwolone Is Nothing Then
                    edytor = New TextBox With {.Text = wartosc}
                Else
                    Dim lista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                    lista.Items.AddRange(p.Dozwolone)
                    lista.SelectedItem = wartosc
                    edytor = lista
                End If
                edytor.Dock = DockStyle.Fill
                Tabela.Controls.Add(New Label With {.Text = p.Nazwa, .AutoSize = True})
                Tabela.Controls.Add(edytor)
                Edytory.Add(p.Nazwa, edytor)
            Next
        Next
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        For Each edytor As KeyValuePair(Of String, Control) In Edytory
            If TypeOf edytor.Value Is ComboBox AndAlso CType(edytor.Value, ComboBox).SelectedIndex < 0 Then Continue For
            Rejestr_Zapisz(edytor.Key, edytor.Value.Text)
        Next
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
