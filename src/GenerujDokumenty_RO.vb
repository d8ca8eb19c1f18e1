' Imports the orders held in the shared document list into the Optima database as sales documents,
' one per order number, using the document symbol configured as RO by default. The first sub
' registers the user settings with their defaults and allowed values. Generuj_Dokumenty_RO1 logs
' in and reads several of those settings back by the same names. It then walks the list and builds
' each document's header, payer, receiver, currency, payment form and attributes, and adds the
' positions through library helpers. The module-level Faktura, Kontrahenci and contractor fields
' carry the document under construction across loop iterations. Zapis_Sesji commits the current
' session whenever an order is finished.
Option Explicit On
Option Infer Off

Imports CDNBase
Imports OP_KASBOLib
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne

Imports CDNTwrb1
Imports CDNHlmn
Imports CDNHeal

Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Module_JK

Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Currency_Module
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_NIP
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports JK_Bibliotekax_4.JK_Module_Konwersja_Wartosci
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class

Module GenerujDokumenty_RO
    ''' <summary>
    ''' Shared between iterations of the import loop: Faktura is the document still being filled
    ''' while consecutive entries share one order number, and it is saved only when the number
    ''' changes or the loop ends.
    ''' </summary>
    Public Faktury As CDNHlmn.DokumentyHaMag
    Public Faktura As CDNHlmn.IDokumentHaMag
    ''' <summary>
    ''' Contractor collection from the current session; it is recreated with each new session and
    ''' after a new contractor is added, so that lookups see the new record.
    ''' </summary>
    Public Kontrahenci As CDNBase.ICollection
    Public KontrahentPlatnik As CDNHeal.IKontrahent
    Public KontrahentOdbiorca As CDNHeal.IKontrahent
    Public Towary As CDNTwrb1.Towary
    Public Towar As CDNTwrb1.Towar

    ''' <summary>
    ''' Input list for the import; it must be filled before Generuj_Dokumenty_RO1 runs, which reads
    ''' its Count and iterates its Dokumenty_HA entries.
    ''' </summary>
    Public _Dokumenty_HA As JK_Struktury.Dokumenty_HA_Class = Nothing

    ''' <summary>
    ''' Each AddNew call registers one setting with a display name, a default value, a group heading
    ''' and, for Tak/Nie or choice settings, the array of allowed values. The generator later reads
    ''' some of these back through Rejestr_Odczytaj, so the name strings here must match the keys
    ''' used there character for character.
    ''' </summary>
    Public Sub MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO()
        MyApp_Par_Dodatkowe.AddNew("Dopisuj atrybuty dokumentu również do Opisu dokumentu <Tak/Nie>", "Tak",
                                   "Wspólne", New String() {"Tak", "Nie"}, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>", "Tak",
                                   "Wspólne", New String() {"Tak", "Nie"}, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>", "Tak",
                                   "Wspólne", New String() {"Tak", "Nie"}, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>", "Tak",
                                   "Wspólne", New String() {"Tak", "Nie"}, Nothing)
        ' Read by the generator as Zapis_Do_Bufora; the value only counts as enabled when it trims
        ' and uppercases to TAK.
        MyApp_Par_Dodatkowe.AddNew("Czy zapisywać dokumenty do Bufora <Tak/Nie>", "Tak", "Wspólne", New String() {"Tak", "Nie"}, Nothing)

        MyApp_Par_Dodatkowe.AddNew("Waluta dokumentów", "EUR", "Nagłówek dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Kod kontrahenta jednorazowego", "!NIEOKREŚLONY!", "Nagłówek dokumentu", Nothing, Nothing)

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Nr zamówienia", "Identyfikator zamówienia", "Nagłówek dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Data sprzedaży", "Data sprzedaży", "Nagłówek dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Metoda płatności", "Typ płatności", "Nagłówek dokumentu", Nothing, Nothing)
        ' Parsed with CInt by the generator, so a non-numeric value raises an exception that
        ' aborts the whole import through its outer Catch.
        MyApp_Par_Dodatkowe.AddNew("Na ile dni ustawić ważność rezerwacji zamówienia", "10", "Nagłówek dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu RO", "RO", "Nagłówek dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Domyślna forma płatności", "przelew", "Nagłówek dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu z nazwą aplikacji importującej", "Aplikacja", "Nagłówek dokumentu (atrybut)", Nothing, Nothing)
        ' A single string whose attribute codes are separated by semicolons, with spaces after
        ' each separator in the default value.
        MyApp_Par_Dodatkowe.AddNew("Dodatkowe atrybuty (rozdzielone średnikiem)",
            "P24_order_id; P24_order_session_id; Paczkomat_kod; Express", "Nagłówek dokumentu (atrybut)", Nothing, Nothing)

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Imię", "Nazwa wysyłki", "Dane płatnika", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Nazwisko", "Kupujący", "Dane płatnika", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Miasto", "Miejscowość wysyłki", "Dane płatnika", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Kod Pocztowy", "Kod pocztowy wysyłki", "Dane płatnika", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Adres", "Adres wysyłki 1", "Dane płatnika", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Adres 2", "Adres wysyłki 2", "Dane płatnika", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Kraj", "Kraj wysyłki", "Dane płatnika", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>", "Nie", "Dane płatnika",
                                   New String() {"Tak", "Nie"}, Nothing)

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Imię", "Nazwa wysyłki", "Dane odbiorcy", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Nazwisko", "Kupujący", "Dane odbiorcy", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Miasto", "Miejscowość wysyłki", "Dane odbiorcy", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Kod Pocztowy", "Kod pocztowy wysyłki", "Dane odbiorcy", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Adres", "Adres wysyłki 1", "Dane odbiorcy", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Adres 2", "Adres wysyłki 2", "Dane odbiorcy", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Kraj", "Kraj wysyłki", "Dane odbiorcy", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>", "Nie", "Dane odbiorcy",
                                   New String() {"Tak", "Nie"}, Nothing)


        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Kod towaru", "SKU", "Pozycje dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Cena", "Cena", "Pozycje dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Kwota rabatu", "Kwota rabatu", "Pozycje dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Ilość", "Liczba", "Pozycje dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Koszt wysyłki", "Wysyłka zamówień", "Pozycje dokumentu", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Rabat na wysyłkę", "Rabat na wysyłkę", "Pozycje dokumentu", Nothing, Nothing)

        ' Offers three choices for where a discount is applied: to the item price, to the item
        ' value or to the order value, with the order value as the default.
        MyApp_Par_Dodatkowe.AddNew("Rabat pomniejsza cenę towaru czy wartość towaru czy wartość zamówienia?",
                                   "wartość zamówienia", "Pozycje dokumentu", New String() {"cenę towaru", "wartość towaru", "wartość zamówienia"}, Nothing)


        MyApp_Par_Dodatkowe.AddNew("Dodatkowe atrybuty pozycji (rozdzielone średnikiem)",
                                   "GRAWER_PEN_PRZOD; GRAWER_PEN_TYL; GRAWER_NA_PUD_PRZOD; GRAWER_NA_PUD_TYL; KOLOR_MALOWANIA; RODZAJ_PENDRIVE; POJEMNOSC_USB",
                                    "Pozycje dokumentu (atrybut)", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Commits every change made in the shared session, which writes the current document.
    ''' Exceptions are reported in the status bar and are not rethrown, so the caller goes on with
    ''' the next order.
    ''' </summary>
    Private Sub Zapis_Sesji()
        Try
            JK_OPT_Sesja.Save()
        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd! (Zapis_Sesji)", ex, _Tlo.GORNA_STOPKA_Z_IKONA, _Ikona.Blad_20)
            Form1.TSL_Status.Text = "Błąd! (Zapis_Sesji)"
            Form1.TSL_Status_Ustaw_Ikone(My.Resources.Resources.Uwaga_24x24, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when login succeeds and the loop and final save finish without an uncaught
    ''' exception. A failed login, or any exception reaching the outer Catch, leaves the result
    ''' False. Forma_Wolajaca is the form whose status bar shows progress and may be Nothing.
    ''' </summary>
    Public Function Generuj_Dokumenty_RO1(Optional ByVal Forma_Wolajaca As Form_Pusta = Nothing) As Boolean
        Generuj_Dokumenty_RO1 = False

        Try
            Dim Zapis_Do_Bufora As Boolean
            Dim Zapis_OK As Boolean

            Dim domyslna_Forma_Platnosci As String
            Dim Numer_Kontrahenta_Jednorazowego_Optima As String

            Dim Lp As Integer
            Dim Lp_Suma As Integer

            Dim KontrolujZamowienie As Boolean
            Dim Symbol_Dokumentu_RO As String

            Dim przechowaj_Dokument_RO_Numer_Zamowienia As String

            Dim Ilosc_dni_Waznosci_Rezerwacji As Integer

            Dim Zapisz_Atrybuty_Wiele_Bigger_1024 As Boolean
            Dim Zapisz_Atrybuty_Wiele_Bigger_100 As Boolean

            Dim Dokument_PZ_HA As JK_Struktury.Dokument_HA_Class

            Dim Pozycje_Kompletne As Boolean
            Dim Dodano_Pozycje As Boolean

            Dim Klucz_Atrybutu_Dokumentu_z_Nazwa_Aplikacji As String

            Dim Destination_Zagraniczna_Optima As String

            Dim Napisuj_Platnik_Z_Optimy As Boolean
            Dim Napisuj_Odbiorca_Z_Optimy As Boolean

            '-------------------------------------
            'Create Application object.
            '-------------------------------------
            If JK_CDN_Logowanie_OPT("KB;HA", Nothing, New CDNBase.ApplicationClass, _
                                JK_OPT_Login, False, Nothing, False) = True Then

                ' Starting from an empty stored number makes the first entry always count as a new
                ' order.
                Lp = 0
                przechowaj_Dokument_RO_Numer_Zamowienia = ""
                Zapis_OK = True

                ' Each Tak/Nie flag is trimmed, uppercased and compared with TAK. For example, "
                ' tak " gives True, while an empty or missing value gives False.
                Zapis_Do_Bufora = (JK_Rejestry.Rejestr_Odczytaj("Czy zapisywać dokumenty do Bufora <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

                Numer_Kontrahenta_Jednorazowego_Optima = JK_Rejestry.Rejestr_Odczytaj("Kod kontrahenta jednorazowego", False).ToString.Trim

                Zapisz_Atrybuty_Wiele_Bigger_1024 = (JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")
                Zapisz_Atrybuty_Wiele_Bigger_100 = (JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

                ' Parsed as an integer and added to the issue date later. A value such as "abc"
                ' throws here, before any document is created.
                Ilosc_dni_Waznosci_Rezerwacji = CInt(JK_Rejestry.Rejestr_Odczytaj("Na ile dni ustawić ważność rezerwacji zamówienia", False).ToString.Trim)

                domyslna_Forma_Platnosci = JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności", False).ToString.Trim

                KontrolujZamowienie = (JK_Rejestry.Rejestr_Odczytaj("Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

                Symbol_Dokumentu_RO = JK_Rejestry.Rejestr_Odczytaj("Symbol dokumentu RO", False).ToString.Trim.ToUpper

                Klucz_Atrybutu_Dokumentu_z_Nazwa_Aplikacji = JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu z nazwą aplikacji importującej", False).ToString.Trim

                Napisuj_Platnik_Z_Optimy = (JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")
                Napisuj_Odbiorca_Z_Optimy = (JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

                ' This session exists only to fetch the contractor collection. Clearing the
                ' reference at the next step means the save block inside the loop is skipped on
                ' the first entry, since there is no finished document yet.
                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)

                JK_OPT_Sesja = Nothing

                ' The duplicate check runs before Lp_Suma is read, so the total shown in the
                ' progress messages reflects the list as it stands after the check.
                If KontrolujZamowienie = True Then
                    Kontrola_Duplikacji_RO_TrN_NumerObcy(False, _Dokumenty_HA, Symbol_Dokumentu_RO, Klucz_Atrybutu_Dokumentu_z_Nazwa_Aplikacji, Form1)
                End If
                Lp_Suma = _Dokumenty_HA.Dokumenty_HA.Count

                ' Entries are grouped by consecutive NumerPelny. Entries of one order must be
                ' adjacent in the list, or the order is split into several documents.
                For Each Dokument_PZ_HA In _Dokumenty_HA.Dokumenty_HA
                    Lp = Lp + 1
                    ' A change of order number closes the previous document and opens a new one.
                    ' Entries with the same number skip this block and only add their positions to
                    ' the open Faktura.
                    If przechowaj_Dokument_RO_Numer_Zamowienia <> Dokument_PZ_HA.NumerPelny Then
                        ' The previous document is saved only when a session exists and every
                        ' position call for it succeeded. Otherwise its session reference is
                        ' simply replaced below without being saved.
                        If Not IsNothing(JK_OPT_Sesja) And Zapis_OK = True Then
                            Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...", False, "", False, False)
                            Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Zapisz_do_Optimy_24x24, "Zapisuję dokument do bazy...", False, False)
                            Call System.Windows.Forms.Application.DoEvents()

                            ' The buffer flag is set just before the save: 1 when saving to the
                            ' buffer is enabled, otherwise 0.
                            Faktura.Bufor = CInt(IIf(Zapis_Do_Bufora, 1, 0))
                            Call Zapis_Sesji()
                            Form_Status_Dodaj_Opis("#NZapisano dokument: " & Faktura.NumerPelny, False, "", False, False)
                            Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.ZAPISZ_OK, "Zapisano dokument: " & Faktura.NumerPelny, False, False)
                            Call System.Windows.Forms.Application.DoEvents()
                        End If
                        ' In the demo version the loop stops once the entry counter passes 5. The
                        ' check runs after the previous document has been saved, so the stop does
                        ' not lose it.
                        If _Czy_Wersja_Demo = True Then
                            Form_Status_Dodaj_Opis("#CWersja DEMO zapisuje tylko 5 dokumentów!", False, "", False, False)
                            If Lp > 5 Then Exit For
                        End If

                        ' Reset for the new document, so a failed position in an earlier order
                        ' does not block saving this one.
                        Zapis_OK = True

                        'JK_Reduktor_Pamieci - *** REDUKUJ PAMIEĆ ***
                        JK_Redukuj_Pamiec()

                        przechowaj_Dokument_RO_Numer_Zamowienia = Dokument_PZ_HA.NumerPelny

                        ' Each order gets a fresh session and fresh Kontrahenci and DokumentyHaMag
                        ' collections, so one Zapis_Sesji call commits exactly one document.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)

                        Faktury = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag", Nothing)
                        Faktura = Faktury.AddNew

                        '-------------------------------------
                        'Create Document object.
                        'Invoices is a Facades object.
                        'Invoices.AddNew return object of type DokumentHaMag_Row.
                        '-------------------------------------
                        Form_Status_Dodaj_Opis("(" & Lp & " z " & Lp_Suma & ") Zakładam dokument do zamówienia: " & Dokument_PZ_HA.NumerPelny & "...", False, "", False, False)
                        ' Lp counts list entries, not documents, so with several positions per
                        ' order the counter moves forward by more than one between headers.
                        Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.STOPY_16x16, "(" & Lp & " z " & Lp_Suma & ") Zakładam dokument do zamówienia: " & vbNewLine & Dokument_PZ_HA.NumerPelny, False, False)

                        Faktura.Rodzaj = 308000
                        Faktura.TypDokumentu = 308

                        ' The order number from the file is stored as the document's external
                        ' number.
                        Faktura.NumerObcy = przechowaj_Dokument_RO_Numer_Zamowienia

                        ' The numbering definition is picked from active definitions by the
                        ' configured symbol. Single quotes are doubled so the symbol cannot break
                        ' the filter string, and a symbol with no match throws into the outer
                        ' Catch.
                        Faktura.Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" & Replace(Symbol_Dokumentu_RO, "'", "''") & "'")

                        '-------------------------------------
                        'Setting data to the document header.
                        '-------------------------------------
                        Faktura.DataSprzedazy = Dokument_PZ_HA.Data_Operacji
                        ' The document date is the issue date moved forward by the configured
                        ' number of days. For example, an issue date on the 10th with the default
                        ' of 10 days gives the 20th.
                        Faktura.DataWys = Dokument_PZ_HA.Data_Wystawienia.AddDays(Ilosc_dni_Waznosci_Rezerwacji)

                        ' Concatenating an empty string turns a Nothing NIP into an empty string,
                        ' so the check covers both. A payer without a NIP falls back to the
                        ' one-time contractor code.
                        If Dokument_PZ_HA.Platnik.Nip & "" <> "" Then
                            Try
                                ' Payer lookup runs in three steps. The NIP is tried as a NIP,
                                ' then as a contractor code, and if both lookups throw, a new
                                ' contractor is created from the payer data.
                                KontrahentPlatnik = Kontrahenci.Item("Knt_Nip = '" & Replace(Dokument_PZ_HA.Platnik.Nip, "'", "''") & "'")
                                Faktura.Podmiot = KontrahentPlatnik

                            Catch ex As Exception
                                Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex.Message, False, "", False)
                                Try
                                    KontrahentPlatnik = Kontrahenci.Item("Knt_Kod = '" & Replace(Dokument_PZ_HA.Platnik.Nip, "'", "''") & "'")
                                    Faktura.Podmiot = KontrahentPlatnik

                                Catch ex2 As Exception
                                    Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex2.Message, False, "", False)

                                    Form_Status_Dodaj_Opis("#P     dodaję kontrahenta: " & Dokument_PZ_HA.Platnik.Nip & " " & Dokument_PZ_HA.Platnik.Nazwa1, False, "", False, False)
                                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.Dodaj_Knt_24x24, "dodaję kontrahenta: " & Dokument_PZ_HA.Platnik.Nip & vbNewLine & Dokument_PZ_HA.Platnik.Nazwa1, False, False)

                                    Dim NowyKontrahent As CDNHeal.Kontrahent
                                    ' The new contractor's Export value is copied to the document,
                                    ' and the collection is fetched again so that the item lookup
                                    ' by its Akronim can find the record just added.
                                    NowyKontrahent = CType(JK_OPT_Dodaj_KNT(JK_OPT_Login, JK_OPT_Sesja, Dokument_PZ_HA.Platnik, False, True), CDNHeal.Kontrahent)

                                    Faktura.Export = NowyKontrahent.Export

                                    If NowyKontrahent.Export = 10 Then Faktura.RozliczamPodatekWOSS = 1

                                    Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                                    KontrahentPlatnik = Kontrahenci.Item(" Knt_Kod = '" & Replace(NowyKontrahent.Akronim, "'", "''") & "' ")
                                    Faktura.Podmiot = KontrahentPlatnik

                                End Try
                            End Try
                        Else
                            ' Uses the configured one-time contractor code (default
                            ' !NIEOKREŚLONY!). If that code does not exist, the lookup throws into
                            ' the outer Catch and ends the import.
                            KontrahentPlatnik = Kontrahenci.Item(" Knt_Kod = '" & Replace(Numer_Kontrahenta_Jednorazowego_Optima, "'", "''") & "' ")
                            Faktura.Podmiot = KontrahentPlatnik
                        End If

                        ' When enabled, the payer name and address from the file replace the
                        ' values the document took from the chosen contractor.
                        If Napisuj_Platnik_Z_Optimy = True Then
                            Faktura.PodNazwa1 = Dokument_PZ_HA.Platnik.Nazwa1
                            Faktura.PodNazwa2 = Dokument_PZ_HA.Platnik.Nazwa2
                            Faktura.PodNazwa3 = Dokument_PZ_HA.Platnik.Nazwa3

                            Faktura.PodAdres.Kraj = Dokument_PZ_HA.Platnik.Adres.Kraj & ""
                            Faktura.PodAdres.Miasto = Dokument_PZ_HA.Platnik.Adres.Miasto & ""
                            Faktura.PodAdres.KodPocztowy = Dokument_PZ_HA.Platnik.Adres.KodPocztowy & ""
                            Faktura.PodAdres.Ulica = Dokument_PZ_HA.Platnik.Adres.Ulica & ""
                            Faktura.PodAdres.Miasto = Dokument_PZ_HA.Platnik.Adres.Miasto & ""
                        End If

                        Destination_Zagraniczna_Optima = ""
                        ' The country code is derived only when none came with the NIP and the
                        ' address names a country other than Poland, whether written as POLSKA or
                        ' PL.
                        If (Dokument_PZ_HA.Platnik.Nip_Kraj & "").Trim = "" And _
                            (Dokument_PZ_HA.Platnik.Adres.Kraj & "").Trim <> "" And _
                            (Dokument_PZ_HA.Platnik.Adres.Kraj & "").Trim.ToUpper <> "POLSKA" And _
                            (Dokument_PZ_HA.Platnik.Adres.Kraj & "").Trim.ToUpper <> "PL" Then
                            ' A value of more than two characters is treated as a country name and
                            ' passed straight to the ISO lookup. Shorter values go through the
                            ' name lookup first, so both forms reach JK_Oddaj_Kraj_UE_ISO.
                            If (Dokument_PZ_HA.Platnik.Adres.Kraj & "").Trim.Length > 2 Then
                                Dokument_PZ_HA.Platnik.Nip_Kraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(Dokument_PZ_HA.Platnik.Adres.Kraj.Trim.ToUpper)
                            Else
                                Dokument_PZ_HA.Platnik.Nip_Kraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(Dokument_PZ_HA.Platnik.Adres.Kraj.Trim.ToUpper))
                            End If
                        End If
                        ' A foreign country code sets Export 6. If JK_Oddaj_Kraj_UE_Nazwa also
                        ' resolves the code to a non-empty name other than "PL", Export becomes 10
                        ' and OSS is set (RozliczamPodatekWOSS) and logged. This runs after the payer
                        ' is chosen, so it overrides the value copied from a newly created contractor.
                        If (Dokument_PZ_HA.Platnik.Nip_Kraj & "").Trim <> "" And (Dokument_PZ_HA.Platnik.Nip_Kraj & "").Trim <> "PL" Then

                            Faktura.PodNipKraj = Dokument_PZ_HA.Platnik.Nip_Kraj
                            Faktura.PodNumerNIP.NIPKraj = Dokument_PZ_HA.Platnik.Nip_Kraj
                            Faktura.Export = 6

                            Destination_Zagraniczna_Optima = JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(Dokument_PZ_HA.Platnik.Nip_Kraj.Trim)

                            If Destination_Zagraniczna_Optima.Trim <> "PL" And Destination_Zagraniczna_Optima.Trim <> "" Then
                                Faktura.Export = 10
                                Faktura.RozliczamPodatekWOSS = 1
                                Form_Status_Dodaj_Opis("   usatwiam procedurę OSS, kraj: " & Destination_Zagraniczna_Optima & " (" & Dokument_PZ_HA.Platnik.Nip_Kraj.Trim & ")", False, "", False, False)
                            End If
                        End If

                        ' The receiver is looked up only by NIP. Unlike the payer, a failed lookup
                        ' falls back to the one-time contractor and no new contractor is created.
                        If Dokument_PZ_HA.Odbiorca.Nip & "" <> "" Then
                            Try
                                KontrahentOdbiorca = Kontrahenci.Item("Knt_Nip = '" & Replace(Dokument_PZ_HA.Odbiorca.Nip, "'", "''") & "'")
                                Faktura.Odbiorca = KontrahentOdbiorca

                            Catch ex As Exception
                                KontrahentOdbiorca = Kontrahenci.Item(" Knt_Kod = '" & Replace(Numer_Kontrahenta_Jednorazowego_Optima, "'", "''") & "' ")
                                Faktura.Odbiorca = KontrahentOdbiorca
                            End Try
                        Else

                            ' Without a NIP, a receiver whose first name line matches the payer's
                            ' reuses the payer contractor. For example, two entries both named
                            ' "Jan Kowalski" share one contractor, while differing names send the
                            ' receiver to the one-time code.
                            If Dokument_PZ_HA.Platnik.Nazwa1 <> Dokument_PZ_HA.Odbiorca.Nazwa1 Then
                                KontrahentOdbiorca = Kontrahenci.Item(" Knt_Kod = '" & Replace(Numer_Kontrahenta_Jednorazowego_Optima, "'", "''") & "' ")
                            Else
                                KontrahentOdbiorca = KontrahentPlatnik
                            End If
                            Faktura.Odbiorca = KontrahentOdbiorca
                        End If

                        ' When enabled, the receiver name, address and NIP come from the file. The
                        ' receiver country code is filled only when the ISO lookup of the address
                        ' country returns a non-empty value.
                        If Napisuj_Odbiorca_Z_Optimy = True Then
                            Faktura.OdbNazwa1 = Dokument_PZ_HA.Odbiorca.Nazwa1
                            Faktura.OdbNazwa2 = Dokument_PZ_HA.Odbiorca.Nazwa2
                            Faktura.OdbNazwa3 = Dokument_PZ_HA.Odbiorca.Nazwa3

                            Faktura.OdbAdres.Kraj = Dokument_PZ_HA.Odbiorca.Adres.Kraj & ""
                            Faktura.OdbAdres.Miasto = Dokument_PZ_HA.Odbiorca.Adres.Miasto & ""
                            Faktura.OdbAdres.KodPocztowy = Dokument_PZ_HA.Odbiorca.Adres.KodPocztowy & ""
                            Faktura.OdbAdres.Ulica = Dokument_PZ_HA.Odbiorca.Adres.Ulica & ""
                            Faktura.OdbAdres.Miasto = Dokument_PZ_HA.Odbiorca.Adres.Miasto & ""

                            Faktura.OdbNipE = Dokument_PZ_HA.Odbiorca.Nip & ""
                            Dim kodKraj As String = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(Faktura.OdbAdres.Kraj)
                            If kodKraj.Trim <> "" Then Faktura.OdbNipKraj = kodKraj.Trim
                        End If

                        ' When Export was set to 10 above and the receiver has no country code,
                        ' the payer's code is copied so that both parties carry one.
                        If Faktura.Export = 10 And Faktura.OdbNipKraj = "" Then Faktura.OdbNipKraj = Faktura.PodNipKraj

                        ' Phone and email are always copied from the file, whatever the receiver
                        ' setting says, with Nothing turned into empty strings.
                        Faktura.OdbTelefon = Dokument_PZ_HA.Odbiorca.Adres.Telefon & ""
                        Faktura.OdbEmail = Dokument_PZ_HA.Odbiorca.Adres.Email & ""

                        Form_Status_Dodaj_Opis("#S     Wybrany odbiorca: [" & Faktura.Podmiot.Akronim & "] " & Faktura.Podmiot.Nazwa1, False, "", False, False)

                        '-------------------------------------
                        'Setting data to the document header.
                        '-------------------------------------
                        If Not IsNothing(Dokument_PZ_HA.Waluta) AndAlso (Dokument_PZ_HA.Waluta.Trim() <> "PLN" And Dokument_PZ_HA.Waluta.Trim() <> "") Then
                            Faktura.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Nieaktualizowana = 0 and WNa_Symbol='" & Replace(Dokument_PZ_HA.Waluta, "'", "''") & "'")
                        End If
                        ' A payment form named in the file that is missing from the database is
                        ' only logged, and the document keeps its default form. The configured
                        ' default form has no such guard, so a missing default aborts the import.
                        If Not IsNothing(Dokument_PZ_HA.FormaPlat) AndAlso Dokument_PZ_HA.FormaPlat.Trim <> "" Then
                            Try
                                Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & Replace(Dokument_PZ_HA.FormaPlat, "'", "''") & "'")
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#C     Brak formy płatności w Optimie: " & Dokument_PZ_HA.FormaPlat, False, "", False, False)
                            End Try
                        Else
                            Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & Replace(domyslna_Forma_Platnosci, "'", "''") & "'")
                        End If

                        Faktura.TypNB = 2

                        '-------------------------------------
                        'Setting Uwagi i Opis
                        '-------------------------------------
                        Faktura.Uwagi = Dokument_PZ_HA.Opis

                        Dim Atrybuty As New Atrybuty_Class

                        ' The first attribute records the importing program's assembly name and
                        ' version under the configured attribute code. It is added without
                        ' splitting, separately from the file's own attributes.
                        Atrybuty.DodajAtrybut(New JK_Bibliotekax_4.JK_Struktury.Atrybuty_Class.Atrybut With
                                                {.Kod = Klucz_Atrybutu_Dokumentu_z_Nazwa_Aplikacji,
                                                 .Wartosc = My.Application.Info.AssemblyName & " [v. " & My.Application.Info.Version.ToString & "]"})
                        JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument, False, Atrybuty.Atrybuty, Form1, False)

                        'Atrybuty dokumentu nagłówka
                        JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.Dokument, Zapisz_Atrybuty_Wiele_Bigger_1024, Dokument_PZ_HA.Atrybuty, Form1, False)
                    End If

                    ' Runs for every entry, including the one that opened the document, so each
                    ' entry's positions land on the currently open Faktura. A False result stops
                    ' this document from being saved.
                    Dodano_Pozycje = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Dodaj_Pozycje_HA(JK_OPT_Sesja, Faktura, Dokument_PZ_HA.Pozycje.ToArray, Form1, Zapisz_Atrybuty_Wiele_Bigger_100, False)

                    If Dodano_Pozycje = False Then Zapis_OK = False

                    Pozycje_Kompletne = (Dokument_PZ_HA.Pozycje.Count = Faktura.Elementy.Count)

                    Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                Next

                ' Saves the last open document, which the loop never reaches a number change for.
                ' The same session and Zapis_OK conditions apply as inside the loop.
                If Not IsNothing(JK_OPT_Sesja) And Zapis_OK = True Then
                    Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...", False, "", False, False)

                    '*** Zapis dokumentu ***
                    Faktura.Bufor = CInt(IIf(Zapis_Do_Bufora, 1, 0))
                    Call Zapis_Sesji()
                    Form_Status_Dodaj_Opis("#NZapisano dokument " & Faktura.NumerPelny, False, "", False, False)

                End If

                Form_Status_Dodaj_Opis("Koniec importu.", False, "", False, False)
                Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.META_ZIELONA_32x32, "Koniec importu.", False, False)

                ' Exit Function returns at this point, so the logout below runs only when login
                ' fails or an exception reaches the outer Catch.
                Generuj_Dokumenty_RO1 = True
                Exit Function
            Else
                ' Login failed, so no settings are read and no documents are created, and the
                ' function returns False.
                Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Resources.META_CZERWONA_32x32, "Koniec importu (z błędami).", False, False)
            End If
        Catch ex As Exception
            ' Any exception from setup, lookups or saving ends the import here. Documents saved
            ' before the failure stay in the database.
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!", ex, _Tlo.GORNA_STOPKA_Z_IKONA, _Ikona.Blad_20)
        End Try

        Try
            ' Logout errors are swallowed so that the function still returns its False result.
            Call Wylogowanie(Nothing, False)
        Catch ex As Exception
        End Try

    End Function

End Module
