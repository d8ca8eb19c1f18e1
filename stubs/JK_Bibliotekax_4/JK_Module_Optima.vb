' Working replacement of the outside library JK_Bibliotekax_4: the work with the Optima ERP, done
' through its COM API (here the stand-in in stubs/Optima).
Imports JK_Bibliotekax_4.JK_Struktury

Public Module JK_Module_Optima

    Public JK_OPT_Login As CDNBase.ILogin
    Public JK_OPT_Sesja As CDNBase.AdoSession

    Public Enum JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu
        Dokument
        Element
    End Enum

    ''' <summary>Connects to the ERP with those modules; the form's Tag tells whether it worked.</summary>
    Public Sub Ustal_Connection(forma As Form, moduly As String, x As Boolean)
        forma.Tag = JK_CDN_Logowanie_OPT(moduly, Nothing, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False)
    End Sub

    Public Function JK_CDN_Logowanie_OPT(moduly As String, x As Object, aplikacja As CDNBase.ApplicationClass, ByRef login As CDNBase.ILogin,
                                         y As Boolean, z As Object, w As Boolean) As Boolean
        Try
            login = aplikacja.Login(moduly)
            Return True
        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd logowania do Optimy", ex)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(x As Object, y As Boolean)
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub

    ''' <summary>Drops each order whose number stands as NumerObcy of a saved document of that symbol.</summary>
    Public Sub Kontrola_Duplikacji_RO_TrN_NumerObcy(x As Boolean, dokumenty As Dokumenty_HA_Class, symbol As String, kod_atrybutu As String, forma As Form_Pusta)
        Dim zapisane As New List(Of String)
        For Each dokument As CDNHlmn.IDokumentHaMag In JK_OPT_Login.CreateSession.CreateObject("CDN.DokumentyHaMag")
            If String.Equals(dokument.Numerator.DefinicjaDokumentu.Symbol, symbol, StringComparison.OrdinalIgnoreCase) Then zapisane.Add(dokument.NumerObcy)
        Next
        For i As Integer = dokumenty.Dokumenty_HA.Count - 1 To 0 Step -1
            If zapisane.Contains(dokumenty.Dokumenty_HA(i).NumerPelny) Then
                Form_Status_Dodaj_Opis("#C   zamówienie " & dokumenty.Dokumenty_HA(i).NumerPelny & " już jest w Optimie, pomijam")
                dokumenty.Dokumenty_HA.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>Adds the contractor (its code is its NIP) to the session and returns it.</summary>
    Public Function JK_OPT_Dodaj_KNT(login As CDNBase.ILogin, sesja As CDNBase.AdoSession, kontrahent As Kontrahent_HA, x As Boolean, y As Boolean) As Object
        Dim nowy As CDNHeal.Kontrahent = sesja.CreateObject("CDN.Kontrahenci").AddNew
        nowy.Akronim = kontrahent.Nip
        nowy.Nip = kontrahent.Nip
        nowy.NipKraj = kontrahent.Nip_Kraj
        nowy.Nazwa1 = kontrahent.Nazwa1
        nowy.Nazwa2 = kontrahent.Nazwa2
        nowy.Nazwa3 = kontrahent.Nazwa3
        nowy.Ulica = kontrahent.Adres.Ulica
        nowy.Miasto = kontrahent.Adres.Miasto
        nowy.KodPocztowy = kontrahent.Adres.KodPocztowy
        nowy.Kraj = kontrahent.Adres.Kraj
        nowy.Telefon = kontrahent.Adres.Telefon
        nowy.Email = kontrahent.Adres.Email
        Return nowy
    End Function

    ''' <summary>
    ''' One element a position: its product by KodTowaru, quantity, CenaT (CenaWWD for a foreign
    ''' currency) and attributes. False when a product is missing; that position is not added.
    ''' </summary>
    Public Function JK_OPT_Dodaj_Pozycje_HA(sesja As CDNBase.AdoSession, dokument As CDNHlmn.IDokumentHaMag, pozycje As Dokument_HA_Class.Pozycja_HA(),
                                            forma As Form_Pusta, podziel_ponad_100 As Boolean, x As Boolean) As Boolean
        Dim wynik As Boolean = True
        Dim waluta_obca As Boolean = dokument.Waluta IsNot Nothing AndAlso dokument.Waluta.Symbol <> "PLN"
        Dim towary As CDNTwrb1.Towary = sesja.CreateObject("CDN.Towary")
        For Each pozycja As Dokument_HA_Class.Pozycja_HA In pozycje
            Dim towar As CDNTwrb1.Towar = Nothing
            For Each t As CDNTwrb1.Towar In towary
                If t.Kod = pozycja.KodTowaru Then
                    towar = t
                    Exit For
                End If
            Next
            If towar Is Nothing Then
                Form_Status_Dodaj_Opis("#C     Brak towaru w Optimie: " & pozycja.KodTowaru)
                wynik = False
                Continue For
            End If
            Dim element As CDNHlmn.IElementHaMag = dokument.Elementy.AddNew
            element.Towar = towar
            element.Ilosc = pozycja.Ilosc
            If waluta_obca Then
                element.CenaWWD = pozycja.CenaWWD
            Else
                element.CenaT = pozycja.CenaT
            End If
            If pozycja.Atrybuty IsNot Nothing Then
                JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(element, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Element, podziel_ponad_100, pozycja.Atrybuty.Atrybuty, forma, x)
            End If
        Next
        Return wynik
    End Function

    ''' <summary>
    ''' Adds the attributes to a document or element. A value past the limit (1024 for a document,
    ''' 100 for an element) is split over several attributes of the same code when podziel is on,
    ''' else cut to the limit.
    ''' </summary>
    Public Sub JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(obiekt As Object, typ As JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu, podziel As Boolean,
                                                   atrybuty As List(Of Atrybuty_Class.Atrybut), forma As Form_Pusta, x As Boolean)
        Dim limit As Integer = If(typ = JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument, 1024, 100)
        For Each atrybut As Atrybuty_Class.Atrybut In atrybuty
            Dim wartosc As String = atrybut.Wartosc & ""
            Do
                Dim nowy As CDNBase.Atrybut = obiekt.Atrybuty.AddNew
                nowy.Kod = atrybut.Kod
                nowy.Wartosc = Left(wartosc, limit)
                wartosc = Mid(wartosc, limit + 1)
            Loop While podziel AndAlso wartosc <> ""
        Next
    End Sub

End Module
