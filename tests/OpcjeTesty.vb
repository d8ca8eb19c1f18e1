Imports JK_Bibliotekax_4

''' <summary>Job: change the settings through the options item of the main form.</summary>
Public Class OpcjeTesty
    Inherits Wspolne

    <Fact>
    Public Sub Wartosc_zmieniona_na_ekranie_opcji_czyta_Rejestr_Odczytaj()
        ' The options edit is queued with BeginInvoke before the menu click. It therefore runs
        ' once the options window is up, and the click on Button_Zapisz is expected to close that
        ' window.
        UI(Sub()
               Forma.Show()
               Forma.BeginInvoke(Sub()
                                     Dim opcje As Form_Opcje = Forma._Form_Opcje
                                     Assert.True(opcje.Visible)
                                     Assert.Equal("RO", opcje.Edytory("Symbol dokumentu RO").Text)
                                     opcje.Edytory("Symbol dokumentu RO").Text = "ROE"
                                     CType(opcje.Edytory("FTP active <Tak/Nie>"), ComboBox).SelectedItem = "Tak"
                                     opcje.Button_Zapisz.PerformClick()
                                 End Sub)
               Forma.TSMI_Opcje.PerformClick()
               Assert.False(Forma._Form_Opcje.Visible)
           End Sub)
        ' Read back from the registry after the UI work has returned. The registry was cleared in
        ' Wspolne's constructor, so EUR for the untouched setting comes from the defaults.
        Assert.Equal("ROE", JK_Rejestry.Rejestr_Odczytaj("Symbol dokumentu RO"))
        Assert.Equal("Tak", JK_Rejestry.Rejestr_Odczytaj("FTP active <Tak/Nie>"))
        Assert.Equal("EUR", JK_Rejestry.Rejestr_Odczytaj("Waluta dokumentów"))
    End Sub

End Class
