''' <summary>The start: Form1 as the program creates it, and its tray behaviour.</summary>
Public Class StartTesty
    Inherits Wspolne

    <Fact>
    Public Sub Form1_laczy_sie_z_Optima_i_rejestruje_ustawienia()
        UI(Sub()
               Assert.Equal(True, Forma.Tag)
               Dim nazwy = JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.Lista.Select(Function(p) p.Nazwa).ToList
               Assert.Contains("Symbol dokumentu RO", nazwy)
               Assert.Contains("Adres FTP", nazwy)
               Assert.Equal(nazwy.Count, nazwy.Distinct.Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub Zminimalizowane_okno_chowa_sie_w_zasobniku()
        UI(Sub()
               Forma.Show()
               ' The window manager takes the window first: it gets the focus.
               Czekaj(Function() Form.ActiveForm Is Forma)
               Assert.NotNull(Forma.NotifyIcon1.Icon)
               Forma.WindowState = FormWindowState.Minimized
               Assert.True(Czekaj(Function() Not Forma.ShowInTaskbar))
               GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                   Invoke(Forma.NotifyIcon1, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
               Assert.Equal(FormWindowState.Normal, Forma.WindowState)
           End Sub)
    End Sub

End Class
