' Working replacement of the outside library JK_Bibliotekax_4: settings kept in the registry
' (HKEY_CURRENT_USER, one key of this program).
Imports Microsoft.Win32

Public Module JK_Rejestry

    Public ReadOnly Klucz As String = "Software\JK_Bibliotekax_4\" & Application.ProductName

    ''' <summary>The stored value, else the default registered in MyApp_Par_Dodatkowe ("" for none).</summary>
    Public Function Rejestr_Odczytaj(nazwa As String, Optional x As Boolean = False) As Object
        Using klucz_ As RegistryKey = Registry.CurrentUser.OpenSubKey(Klucz)
            Dim wartosc As Object = klucz_?.GetValue(nazwa)
            If wartosc IsNot Nothing Then Return wartosc
        End Using
        Dim parametr As Parametr = MyApp_Par_Dodatkowe.Znajdz(nazwa)
        Return If(parametr Is Nothing, "", parametr.Domyslna)
    End Function

    Public Sub Rejestr_Zapisz(nazwa As String, wartosc As Object, Optional x As Boolean = False)
        Using klucz_ As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz)
            klucz_.SetValue(nazwa, wartosc.ToString)
        End Using
    End Sub

End Module
