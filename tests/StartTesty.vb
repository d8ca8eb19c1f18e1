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
               ' Minimised, the form leaves the taskbar, seen as SizeChanged is raised. Under Mono that
               ' change re-creates the window and rewrites its _NET_WM_STATE without _NET_WM_STATE_HIDDEN;
               ' whether the window manager marks the new window hidden before or after that decides if
               ' the form then reads Minimized or Normal, and with Normal a later SizeChanged puts it back.
               Dim poza_paskiem As Boolean
               AddHandler Forma.SizeChanged, Sub() poza_paskiem = poza_paskiem OrElse Not Forma.ShowInTaskbar
               Pokaz()
               Assert.NotNull(Forma.NotifyIcon1.Icon)
               Forma.WindowState = FormWindowState.Minimized
               Assert.True(Czekaj(Function() poza_paskiem))

               ' A double-click on the tray icon restores the form. Checked on a new form already out of
               ' the taskbar: minimised, it is not re-created, so it reads Minimized till the handler runs.
               JK_Import_RO_ETSY.My.MyProject.Forms.Form1 = Nothing
               Forma.ShowInTaskbar = False
               Pokaz()
               Forma.WindowState = FormWindowState.Minimized
               Assert.True(Czekaj(Function() Forma.WindowState = FormWindowState.Minimized))
               GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                   Invoke(Forma.NotifyIcon1, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
               Assert.True(Czekaj(Function() Forma.WindowState = FormWindowState.Normal))
           End Sub)
    End Sub

    ''' <summary>Shows the form once the window manager has taken it: asked to, it gives it the focus.</summary>
    Private Shared Sub Pokaz()
        Forma.Show()
        Assert.True(Czekaj(Function()
                               Forma.Activate()
                               Return Form.ActiveForm Is Forma
                           End Function))
    End Sub

End Class
