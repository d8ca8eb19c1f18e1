' Loads order rows from a CSV export into an in-memory set of sales documents and hands them to
' GenerujDokumenty_RO to create the documents, either after the user picks a file or unattended
' from an FTP folder. Both paths meet in Wczytaj_plik_CSV_ETSY_dekoduj_dane, which fills the
' shared _Dokumenty_HA collection that Generuj_Dokumenty_RO1 then reads, so a file must be decoded
' successfully before generation runs. The FTP path is started by the JK_Automat1 action event. It
' lists the server folder and downloads, decodes and generates each CSV. It moves each file to an
' archive folder on success and finally deletes archived files older than a configured number of
' days. Column names, discount mode, currency and FTP access all come from Rejestr_Odczytaj, with
' the FTP defaults registered in the constructor.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Form_Pusta_Module
Imports JK_Bibliotekax_4.JK_Funkcje_Plikow
Imports JK_Bibliotekax_4.JK_Module_Optima

Public Class Form1
    Public __czas As Long
    ''' <summary>
    ''' True from construction until the last step of Form1_Load, which clears it.
    ''' </summary>
    Public _load As Boolean = True
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True), True), False)

        TSL_Status.Text = ""
        ' From here on every action raised by JK_Automat1 runs the full FTP import; Importuj_z_FTP
        ' pauses and restarts the automat's timer itself.
        AddHandler JK_Automat1.WykonajAkcje, AddressOf Importuj_z_FTP

        _load = False

    End Sub

    Public Sub New()

        ' Wywołanie jest wymagane przez projektanta.
        InitializeComponent()

        ' Dodaj wszelkie inicjalizacje po wywołaniu funkcji InitializeComponent().

        ' Inicjacja parametrów aplikacji
        GenerujDokumenty_RO.MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO()

        ' Dodatkowe ustawienia importu
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog plików na dysku", "c:\", "ustawienia FTP")
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa folderu dla zaimportowanych plików", "Wczytane", "ustawienia FTP")
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Adres FTP", "ftp://ftp.serwer.example", "ustawienia FTP")
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Użytkownik FTP", "xxx", "ustawienia FTP")
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Hasło FTP", "xxx", "ustawienia FTP")
        ' Stored as Tak/Nie; Importuj_z_FTP sets UsePassive to the opposite of Tak.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("FTP active <Tak/Nie>", "Nie", "ustawienia FTP", {"Tak", "Nie"})
        ' Kept as text and converted with CInt each time a listing request is built, so it must
        ' stay a whole number of milliseconds.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("FTP Timeout (ms)", "120000", "ustawienia FTP")
        ' Nie kasuj turns off cleanup of the archive folder; any other choice is read as a number
        ' of days by CDbl in Importuj_z_FTP.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Kasuj zaimportowane pliki starsze niż ilość dni:", "Nie kasuj", "ustawienia FTP", {"Nie kasuj", "1", "2", "3", "5", "10"})

        JK_Module1._Bledy_Do_Statusu = True
        JK_Module1._Bledy_Do_Komunikatu = False

        Ustal_Connection(Me, "KB;KP", True)

        ' Ustal_Connection runs with the form as argument; if the form's Tag then compares equal
        ' to False, End stops the whole process before the form is shown.
        If Me.Tag = False Then
            End
        End If

    End Sub

    ''' <summary>
    ''' Save is enabled only when the file was decoded without error, so the Save button can only
    ''' start generation on a fully decoded set.
    ''' </summary>
    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click
        If Wczytaj_plik_CSV_ETSY() = True Then
            Button_Zapisz.Enabled = True
        Else
            Button_Zapisz.Enabled = False
        End If
        Focus()
    End Sub

    ''' <summary>
    ''' Disables the controls in GroupBox3 and sets JK_OPT_Sesja to Nothing before generating from
    ''' _Dokumenty_HA, and restores the controls on both success and failure.
    ''' </summary>
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        Try
            GroupBox3.Enabled = False
            JK_OPT_Sesja = Nothing
            JK_Powiedz(True)

            ' generuj dokumenty handlowe
            GenerujDokumenty_RO.Generuj_Dokumenty_RO1(Me)

            JK_Powiedz(False)
            GroupBox3.Enabled = True
        Catch ex As Exception
            JK_Powiedz(False)
            GroupBox3.Enabled = True
            JK_Module1._Bledy_Obsluga_Komunikatow_Catch("#CBłąd generowania dokumentów", ex)
        End Try
        ' Disabled after every attempt, successful or not, so the same decoded set cannot be
        ' generated again from this button without loading a file first.
        Button_Zapisz.Enabled = False
    End Sub

    ''' <summary>
    ''' ShowDialog's result is not checked; instead FileName is preset to the mask *.csv, and a
    ''' value still equal to it afterwards is taken as no file chosen.
    ''' </summary>
    Private Function Wczytaj_plik_CSV_ETSY() As Boolean
        OpenFileDialog1.Filter = "Plik CSV|*.csv"
        OpenFileDialog1.FileName = "*.csv"
        OpenFileDialog1.ShowDialog()
        Me.Refresh()
        If OpenFileDialog1.FileName <> "*.csv" Then
            Return Wczytaj_plik_CSV_ETSY_dekoduj_dane(OpenFileDialog1.FileName)
        Else
            JK_Wait_Module.JK_Wait_Ukryj()
            ' Reports in the status bar that no file was chosen.
            TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.Uwaga_24x24, "Nie wybrano pliku do wczytania!", False, False)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Decodes the CSV file into a new _Dokumenty_HA. Row 0 is the header and every following row
    ''' is one line item; consecutive rows with the same order number form one document. Returns
    ''' True only when all rows were decoded; on any failure, or a file without data rows,
    ''' _Dokumenty_HA is replaced by an empty collection so a later generation finds no documents
    ''' from this file.
    ''' </summary>
    Private Function Wczytaj_plik_CSV_ETSY_dekoduj_dane(ByVal Plik As String) As Boolean

        JK_Wait_Module.JK_Wait_Pokaz("czekaj" & ControlChars.NewLine & "...", Windows.Forms.FormStartPosition.CenterParent, Me)
        Form_Status_Dodaj_Opis("Odczyt pliku: " & Plik & " ...", False)
        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "Odczyt pliku...")
        ' DoEvents lets the wait window and status bar repaint before the file is read.
        Application.DoEvents()

        Try

            ' Dane pliku
            Dim arrayListinput As ArrayList = JK_Plik_CSV_to_array(Plik, , , , , , , True)
            ' The file is read twice: the first result, read with an extra True option, supplies
            ' only the header row, while this one supplies the header at index 0 and the data rows
            ' from index 1.
            Dim listaWierszy As ArrayList = JK_Plik_CSV_to_array(Plik)


            TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)


            ' Needs a header and at least one data row; a file with only its header line goes to
            ' the Brak danych branch.
            If arrayListinput.Count > 0 And listaWierszy.Count > 1 Then
                Dim iii As Int32
                Dim arrayHead As String() = CType(arrayListinput(0), String())
                ' nazwy kolumn podajemy z dużych liter
                For iii = 0 To arrayHead.Length - 1
                    arrayHead(iii) = arrayHead(iii).ToUpper
                Next
                TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)

                ' atrybuty dokumentów
                Dim Dopisuj_atrybuty_dokumentow_do_opisu As Boolean = Rejestr_Odczytaj("Dopisuj atrybuty dokumentu również do Opisu dokumentu <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
                Dim Dodatkowe_Atr As String() = {}
                Dim Dodatkowe_Atr_ As String = Rejestr_Odczytaj("Dodatkowe atrybuty (rozdzielone średnikiem)").ToString.Trim
                ' Dodatkowe_Atr ends up holding column positions, not names: each configured name
                ' is trimmed, upper-cased and replaced by its IndexOf in the header, stored as
                ' text and turned back with CInt when rows are read. With header X,A,B and the
                ' setting A; b the entries become 1 and 2. A name not found becomes -1, and
                ' indexing a row with it throws, which ends the load as failed.
                If Dodatkowe_Atr_ <> "" Then
                    Dodatkowe_Atr = Dodatkowe_Atr_.Split(";")
                    Dim i As Integer
                    For i = 0 To Dodatkowe_Atr.Length - 1
                        Dodatkowe_Atr(i) = Dodatkowe_Atr(i).Trim.ToUpper
                        Dodatkowe_Atr(i) = Array.IndexOf(arrayHead, Dodatkowe_Atr(i))
                    Next
                End If

                ' Both flags read the same setting: the text wartość towaru selects subtracting
                ' the row discount from price times quantity, wartość zamówienia collects the
                ' discount for the whole order, and any other value subtracts the discount from
                ' the unit price.
                Dim Rabat_pomniejsza_cene_towaru = Rejestr_Odczytaj("Rabat pomniejsza cenę towaru czy wartość towaru czy wartość zamówienia?").ToString.Trim.ToUpper = "wartość towaru".ToUpper
                Dim Rabat_pomniejsza_wartosc_zamówienia = Rejestr_Odczytaj("Rabat pomniejsza cenę towaru czy wartość towaru czy wartość zamówienia?").ToString.Trim.ToUpper = "wartość zamówienia".ToUpper
                ' Each variable below is the zero-based header position of a configured column
                ' name, compared in upper case; a name missing from the header gives -1, which
                ' makes the first row access with it throw.
                Dim _Nr_zamowienia = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Nr zamówienia").ToString.Trim.ToUpper)
                Dim _Data_sprzedazy = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Data sprzedaży").ToString.Trim.ToUpper)
                ' A value, not a column: an empty value or PLN puts prices in CenaT, and any other
                ' currency puts them in CenaWWD everywhere in this method.
                Dim _Waluta_dokumentow = Rejestr_Odczytaj("Waluta dokumentów").ToString.Trim.ToUpper
                Dim _Metoda_platnosci = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Metoda płatności").ToString.Trim.ToUpper)
                Dim _Koszt_wysylki = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Koszt wysyłki").ToString.Trim.ToUpper)
                Dim _Rabat_na_wysylke = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Rabat na wysyłkę").ToString.Trim.ToUpper)
                Dim _Platnik_Imie = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Płatnik Imię").ToString.Trim.ToUpper)
                Dim _Platnik_Nazwisko = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Płatnik Nazwisko").ToString.Trim.ToUpper)
                Dim _Platnik_Miasto = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Płatnik Miasto").ToString.Trim.ToUpper)
                Dim _Platnik_Kod_Pocztowy = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Płatnik Kod Pocztowy").ToString.Trim.ToUpper)
                Dim _Platnik_Adres = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Płatnik Adres").ToString.Trim.ToUpper)
                Dim _Platnik_Adres2 = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Płatnik Adres 2").ToString.Trim.ToUpper)
                Dim _Platnik_Kraj = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Płatnik Kraj").ToString.Trim.ToUpper)
                Dim _Odbiorca_Imie = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Odbiorca Imię").ToString.Trim.ToUpper)
                Dim _Odbiorca_Nazwisko = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Odbiorca Nazwisko").ToString.Trim.ToUpper)
                Dim _Odbiorca_Miasto = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Odbiorca Miasto").ToString.Trim.ToUpper)
                Dim _Odbiorca_Kod_Pocztowy = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Odbiorca Kod Pocztowy").ToString.Trim.ToUpper)
                Dim _Odbiorca_Adres = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Odbiorca Adres").ToString.Trim.ToUpper)
                Dim _Odbiorca_Adres2 = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Odbiorca Adres 2").ToString.Trim.ToUpper)
                Dim _Odbiorca_Kraj = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Odbiorca Kraj").ToString.Trim.ToUpper)
                Dim _Kod_towaru_pozycja = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Kod towaru").ToString.Trim.ToUpper)
                Dim _Cena_pozycja = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Cena").ToString.Trim.ToUpper)
                Dim _Rabat_pozycja = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Kwota rabatu").ToString.Trim.ToUpper)
                Dim _Ilosc_pozycja = Array.IndexOf(arrayHead, Rejestr_Odczytaj("Nazwa kolumny Ilość").ToString.Trim.ToUpper)

                ' atrybuty pozycji
                Dim Dodatkowe_Atr_pozycji As String() = {}
                Dim Dodatkowe_Atr_pozycji_ As String = Rejestr_Odczytaj("Dodatkowe atrybuty pozycji (rozdzielone średnikiem)").ToString.Trim
                ' Line-item attribute columns are resolved to header positions in the same way as
                ' the document attributes above.
                If Dodatkowe_Atr_pozycji_ <> "" Then
                    Dodatkowe_Atr_pozycji = Dodatkowe_Atr_pozycji_.Split(";")
                    Dim i As Integer
                    For i = 0 To Dodatkowe_Atr_pozycji.Length - 1
                        Dodatkowe_Atr_pozycji(i) = Dodatkowe_Atr_pozycji(i).Trim.ToUpper
                        Dodatkowe_Atr_pozycji(i) = Array.IndexOf(arrayHead, Dodatkowe_Atr_pozycji(i))
                    Next
                End If


                ' Whatever _Dokumenty_HA held before is dropped once a file with data starts
                ' decoding.
                _Dokumenty_HA = New JK_Bibliotekax_4.JK_Struktury.Dokumenty_HA_Class
                ' zmienne pomocnicze
                Dim pierwsza_pozycja_dokumentu As Boolean = False
                ' Holds the order number of the open document; rows with an empty order number
                ' that come before any numbered row go into a document that is never stored.
                Dim Numer_Dok_stary As String = ""
                Dim Dokument_HA_ As New JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class
                ' dekodujemy dane
                TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)
                ' Sums the row discounts of the open document in order-discount mode; it is reset
                ' each time a document is stored.
                Dim WartoscRabatu As Double = 0
                Dim IloscTowary As Double = 0
                Dim WartoscTowary As Double = 0
                Dim wartosc_rabatu_pozycji As Double = 0
                Dim Pozycja_Dostawa As New JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA
                Dim Pozycja_Towar As New JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA
                Try
                    Dim i As Integer
                    ' Starts at 1 to skip the header row.
                    For i = 1 To listaWierszy.Count - 1
                        TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)
                        Dim wiersz As String() = CType(listaWierszy(i), String())
                        ' An order number different from the previous row closes the open
                        ' document, if any, and starts a new one, so rows of one order must be
                        ' adjacent; the same number appearing again later in the file starts a
                        ' second document.
                        If Numer_Dok_stary <> wiersz(_Nr_zamowienia) Then
                            ' kolejny dokument i atrybuty
                            If pierwsza_pozycja_dokumentu = True Then  ' rozliczenie pozycji dotyczących poprzedniego dokumentu
                                ' In order-discount mode the summed discount is spread over the
                                ' goods lines in proportion to their value before the document is
                                ' stored; the Dostawa line keeps its price, as does any line whose
                                ' code is exactly Dostawa.
                                If Rabat_pomniejsza_wartosc_zamówienia = True Then
                                    ' ustalamy rabaty pozycji proporcjonalnie do wartości pozycji
                                    IloscTowary = 0
                                    WartoscTowary = 0
                                    For Each Pozycja_HA As JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA In Dokument_HA_.Pozycje
                                        If Pozycja_HA.KodTowaru <> "Dostawa" Then
                                            IloscTowary += Pozycja_HA.Ilosc
                                            If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                                WartoscTowary += Pozycja_HA.Ilosc * Pozycja_HA.CenaT
                                            Else
                                                WartoscTowary += Pozycja_HA.Ilosc * Pozycja_HA.CenaWWD
                                            End If
                                        End If
                                    Next
                                    ' wyznaczamy część rabatu należną pozycji
                                    wartosc_rabatu_pozycji = 0
                                    ' Example: lines of 2 x 10 and 1 x 30 give WartoscTowary 50.
                                    ' With WartoscRabatu 5 the first line keeps 20 - 20/50*5 = 18,
                                    ' so its unit price becomes 9, and the second keeps 27.
                                    ' wartosc_rabatu_pozycji thus holds the discounted line value,
                                    ' rounded to four decimals before being divided back by the
                                    ' quantity.
                                    For p = 0 To Dokument_HA_.Pozycje.Count - 1
                                        Dim Pozycja_HA As JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA = Dokument_HA_.Pozycje(p)
                                        If Pozycja_HA.KodTowaru <> "Dostawa" Then
                                            If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                                wartosc_rabatu_pozycji = Dokument_HA_.Pozycje(p).CenaT * Dokument_HA_.Pozycje(p).Ilosc - Dokument_HA_.Pozycje(p).CenaT * Dokument_HA_.Pozycje(p).Ilosc * 100.0 / WartoscTowary / 100.0 * WartoscRabatu
                                                Pozycja_HA.CenaT = Math.Round(wartosc_rabatu_pozycji, 4, MidpointRounding.AwayFromZero) / Dokument_HA_.Pozycje(p).Ilosc
                                            Else
                                                wartosc_rabatu_pozycji = Dokument_HA_.Pozycje(p).CenaWWD * Dokument_HA_.Pozycje(p).Ilosc - Dokument_HA_.Pozycje(p).CenaWWD * Dokument_HA_.Pozycje(p).Ilosc * 100.0 / WartoscTowary / 100.0 * WartoscRabatu
                                                Pozycja_HA.CenaWWD = Math.Round(wartosc_rabatu_pozycji, 4, MidpointRounding.AwayFromZero) / Dokument_HA_.Pozycje(p).Ilosc
                                            End If
                                            ' The edited copy is written back into Pozycje(p) so
                                            ' the new price is kept whether the list element is a
                                            ' value type or a reference type.
                                            Dokument_HA_.Pozycje(p) = Pozycja_HA
                                        End If
                                    Next
                                End If
                                ' A document is stored only here, after its last row has been
                                ' read; the discount total is then reset for the next order.
                                _Dokumenty_HA.AddNew(Dokument_HA_)
                                ' Shows how many documents have been stored so far.
                                TSL_Status.Text = "pozycja: " & _Dokumenty_HA.Dokumenty_HA.Count
                                WartoscRabatu = 0
                            End If
                            '----------------------------------------------------------------
                            Numer_Dok_stary = wiersz(_Nr_zamowienia)
                            pierwsza_pozycja_dokumentu = True
                            Dokument_HA_ = New JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class
                            Dokument_HA_.NumerPelny = wiersz(_Nr_zamowienia)
                            ' The date column is expected as a six-character prefix plus a
                            ' two-digit year: 20 is inserted before the year, so AA/BB/YY becomes
                            ' AA/BB/20YY before JK_Data_Parse.
                            Dokument_HA_.Data_Dokumentu = JK_Data_Parse(Mid(wiersz(_Data_sprzedazy), 1, 6) & "20" & Mid(wiersz(_Data_sprzedazy), 7, 2))
                            ' Sale, operation and issue dates are all set from the same column.
                            Dokument_HA_.Data_Operacji = Dokument_HA_.Data_Dokumentu
                            Dokument_HA_.Data_Wystawienia = Dokument_HA_.Data_Dokumentu
                            Dokument_HA_.Waluta = _Waluta_dokumentow
                            Dokument_HA_.FormaPlat = wiersz(_Metoda_platnosci)
                            ' koszt wysyłki z tablicy wysylka trzeba pozycje dodać
                            If wiersz(_Koszt_wysylki).Replace(".", ",") <> 0 Then
                                Try
                                    ' One delivery line per document, added with the order's first
                                    ' row, with quantity 1 and price equal to shipping cost minus
                                    ' shipping discount, e.g. 15.00 and 5.00 give 10.
                                    Pozycja_Dostawa = New JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA
                                    Pozycja_Dostawa.Inicjuj_Wartosci()
                                    Pozycja_Dostawa.KodTowaru = "Dostawa"
                                    Pozycja_Dostawa.Ilosc = 1
                                    If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                        Pozycja_Dostawa.CenaT = wiersz(_Koszt_wysylki).Replace(".", ",") - wiersz(_Rabat_na_wysylke).Replace(".", ",")
                                    Else
                                        Pozycja_Dostawa.CenaWWD = wiersz(_Koszt_wysylki).Replace(".", ",") - wiersz(_Rabat_na_wysylke).Replace(".", ",")
                                    End If
                                    Dokument_HA_.DodajPozycje(Pozycja_Dostawa)
                                Catch ex As Exception
                                    oo()
                                End Try
                            End If
                            ' atrybuty nagłówka
                            For Each str_ In Dodatkowe_Atr
                                If wiersz(CInt(str_)) <> "" Then
                                    ' arrayHead was upper-cased above, so the attribute code
                                    ' passed here is already upper-case.
                                    Dodaj_Atr_Dok(Dokument_HA_, arrayHead(CInt(str_)), wiersz(CInt(str_)), Dopisuj_atrybuty_dokumentow_do_opisu)
                                End If
                            Next

                            ' przepisywanie danych statycznych
                            Dokument_HA_.Platnik.Nazwa_rozbij_na_123(Dokument_HA_.Platnik.Nazwa & " " & wiersz(_Platnik_Imie))
                            ' The payer name is built by passing the current Nazwa, a space and
                            ' the first-name column to Nazwa_rozbij_na_123, after which Nazwa3 is
                            ' set from the surname column.
                            Dokument_HA_.Platnik.Nazwa3 = wiersz(_Platnik_Nazwisko)
                            Dokument_HA_.Platnik.Adres.Miasto = wiersz(_Platnik_Miasto)
                            ' Joins both address columns with a space and trims the result, so an
                            ' empty second line leaves no trailing space.
                            Dokument_HA_.Platnik.Adres.Ulica = ((wiersz(_Platnik_Adres) & "").Trim & " " & wiersz(_Platnik_Adres2)).Trim
                            Dokument_HA_.Platnik.Adres.KodPocztowy = wiersz(_Platnik_Kod_Pocztowy)
                            Dokument_HA_.Platnik.Adres.Kraj = wiersz(_Platnik_Kraj)
                            ' przepisywanie danych statycznych
                            Dokument_HA_.Odbiorca.Nazwa_rozbij_na_123(Dokument_HA_.Odbiorca.Nazwa & " " & wiersz(_Odbiorca_Imie))
                            ' Recipient fields are filled the same way as the payer fields, from
                            ' their own columns.
                            Dokument_HA_.Odbiorca.Nazwa3 = wiersz(_Odbiorca_Nazwisko)
                            Dokument_HA_.Odbiorca.Adres.Miasto = wiersz(_Odbiorca_Miasto)
                            Dokument_HA_.Odbiorca.Adres.Ulica = ((wiersz(_Odbiorca_Adres) & "").Trim & " " & wiersz(_Odbiorca_Adres2)).Trim
                            Dokument_HA_.Odbiorca.Adres.KodPocztowy = wiersz(_Odbiorca_Kod_Pocztowy)
                            Dokument_HA_.Odbiorca.Adres.Kraj = wiersz(_Odbiorca_Kraj)
                        End If

                        ' dane pozycji
                        Dim Pozycja_ As New JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA
                        ' Every data row, including the first row of an order, becomes one line
                        ' item of the open document.
                        Pozycja_.Inicjuj_Wartosci()
                        Pozycja_.KodTowaru = wiersz(_Kod_towaru_pozycja)
                        ' Unit price by discount mode, for 3 units at 10 with a row discount of 6.
                        ' With wartość towaru the price is (30 - 6) / 3 = 8. In the default mode
                        ' it is 10 - 6 = 4. With wartość zamówienia the price stays 10 and 6 is
                        ' added to WartoscRabatu for later spreading.
                        If Rabat_pomniejsza_wartosc_zamówienia = False Then
                            If Rabat_pomniejsza_cene_towaru = True Then
                                If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                    Pozycja_.CenaT = ((wiersz(_Cena_pozycja).Replace(".", ",") * wiersz(_Ilosc_pozycja).Replace(".", ",")) - wiersz(_Rabat_pozycja).Replace(".", ",")) / wiersz(_Ilosc_pozycja).Replace(".", ",")
                                Else
                                    Pozycja_.CenaWWD = ((wiersz(_Cena_pozycja).Replace(".", ",") * wiersz(_Ilosc_pozycja).Replace(".", ",")) - wiersz(_Rabat_pozycja).Replace(".", ",")) / wiersz(_Ilosc_pozycja).Replace(".", ",")
                                End If
                            Else
                                If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                    Pozycja_.CenaT = wiersz(_Cena_pozycja).Replace(".", ",") - wiersz(_Rabat_pozycja).Replace(".", ",")
                                Else
                                    Pozycja_.CenaWWD = wiersz(_Cena_pozycja).Replace(".", ",") - wiersz(_Rabat_pozycja).Replace(".", ",")
                                End If
                            End If
                        Else
                            WartoscRabatu += wiersz(_Rabat_pozycja).Replace(".", ",")
                            If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                Pozycja_.CenaT = wiersz(_Cena_pozycja).Replace(".", ",")
                            Else
                                Pozycja_.CenaWWD = wiersz(_Cena_pozycja).Replace(".", ",")
                            End If
                        End If
                        ' Quantity goes through the same dot-to-comma conversion as the amounts.
                        Pozycja_.Ilosc = wiersz(_Ilosc_pozycja).Replace(".", ",")

                        ' atrybuty pozycji
                        For Each str_ In Dodatkowe_Atr_pozycji
                            If wiersz(CInt(str_)) <> "" Then
                                Dodaj_Atr_Poz(Pozycja_, arrayHead(CInt(str_)), wiersz(CInt(str_)))
                            End If
                        Next

                        Dokument_HA_.DodajPozycje(Pozycja_)

                        ' DoEvents after each row keeps the window and status bar updating while a
                        ' long file is decoded.
                        Application.DoEvents()
                    Next

                    ' The last document has no later order number to close it, so the same
                    ' discount spreading and storing are repeated here after the loop; both copies
                    ' must be changed together.
                    If pierwsza_pozycja_dokumentu = True Then  ' rozliczenie pozycji dotyczących poprzedniego dokumentu
                        If Rabat_pomniejsza_wartosc_zamówienia = True Then
                            ' ustalamy rabaty pozycji proporcjonalnie do wartości pozycji
                            IloscTowary = 0
                            WartoscTowary = 0
                            For Each Pozycja_HA As JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA In Dokument_HA_.Pozycje
                                If Pozycja_HA.KodTowaru <> "Dostawa" Then
                                    IloscTowary += Pozycja_HA.Ilosc
                                    If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                        WartoscTowary += Pozycja_HA.Ilosc * Pozycja_HA.CenaT
                                    Else
                                        WartoscTowary += Pozycja_HA.Ilosc * Pozycja_HA.CenaWWD
                                    End If
                                End If
                            Next
                            ' wyznaczamy część rabatu należną pozycji
                            wartosc_rabatu_pozycji = 0
                            For p = 0 To Dokument_HA_.Pozycje.Count - 1
                                Dim Pozycja_HA As JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA = Dokument_HA_.Pozycje(p)
                                If Pozycja_HA.KodTowaru <> "Dostawa" Then
                                    If _Waluta_dokumentow.Trim.ToUpper = "" Or _Waluta_dokumentow.Trim.ToUpper = "PLN" Then
                                        wartosc_rabatu_pozycji = Dokument_HA_.Pozycje(p).CenaT * Dokument_HA_.Pozycje(p).Ilosc - Dokument_HA_.Pozycje(p).CenaT * Dokument_HA_.Pozycje(p).Ilosc * 100.0 / WartoscTowary / 100.0 * WartoscRabatu
                                        Pozycja_HA.CenaT = Math.Round(wartosc_rabatu_pozycji, 4, MidpointRounding.AwayFromZero) / Dokument_HA_.Pozycje(p).Ilosc
                                    Else
                                        wartosc_rabatu_pozycji = Dokument_HA_.Pozycje(p).CenaWWD * Dokument_HA_.Pozycje(p).Ilosc - Dokument_HA_.Pozycje(p).CenaWWD * Dokument_HA_.Pozycje(p).Ilosc * 100.0 / WartoscTowary / 100.0 * WartoscRabatu
                                        Pozycja_HA.CenaWWD = Math.Round(wartosc_rabatu_pozycji, 4, MidpointRounding.AwayFromZero) / Dokument_HA_.Pozycje(p).Ilosc
                                    End If
                                    Dokument_HA_.Pozycje(p) = Pozycja_HA
                                End If
                            Next
                        End If
                        _Dokumenty_HA.AddNew(Dokument_HA_)
                    End If

                    ' Success is reported only after every row and the final document have been
                    ' processed.
                    JK_Wait_Module.JK_Wait_Ukryj()
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_ZIELONA_32x32, "Odczytano plik.")
                    Form_Status_Dodaj_Opis("#ZOdczytano plik.")
                    Return True
                Catch ex As Exception
                    JK_Wait_Module.JK_Wait_Ukryj()
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_CZERWONA_32x32, "Odczyt pliku z błędami!")
                    JK_Module1._Bledy_Obsluga_Komunikatow_Catch("#CBłąd dekodowania danych pliku", ex)
                    _Dokumenty_HA = New JK_Bibliotekax_4.JK_Struktury.Dokumenty_HA_Class
                    Return False
                End Try
            Else
                JK_Wait_Module.JK_Wait_Ukryj()
                TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_CZERWONA_32x32, "Brak danych w pliku!")
                Form_Status_Dodaj_Opis("Brak danych w pliku!")
                ' A file without data rows also leaves _Dokumenty_HA empty.
                _Dokumenty_HA = New JK_Bibliotekax_4.JK_Struktury.Dokumenty_HA_Class
                Return False
            End If

        Catch ex As Exception
            ' Handles failures outside row decoding, such as reading the file or resolving the
            ' settings.
            JK_Wait_Module.JK_Wait_Ukryj()
            TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_CZERWONA_32x32, "Odczyt pliku z błędami!")
            JK_Module1._Bledy_Obsluga_Komunikatow_Catch("#CBłąd dekodowania danych pliku", ex)
            _Dokumenty_HA = New JK_Bibliotekax_4.JK_Struktury.Dokumenty_HA_Class
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a document attribute of Typ 1 with its code in upper case; when ATR_do_Opisu is True it
    ''' also appends a CODE:value line to the document description, one line per attribute.
    ''' </summary>
    Private Sub Dodaj_Atr_Dok(ByRef _Dokument_HA As JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class, ByVal _Atr_Kod As String, ByVal _Atr_Wart As String, Optional ATR_do_Opisu As Boolean = False)
        If ATR_do_Opisu = True Then
            _Dokument_HA.Opis = _Dokument_HA.Opis & _Atr_Kod & ":" & _Atr_Wart & ControlChars.NewLine
        End If

        _Dokument_HA.Atrybuty_AddNew(New JK_Bibliotekax_4.JK_Struktury.Atrybuty_Class.Atrybut With {.Typ = 1, .Kod = _Atr_Kod.ToUpper, .Wartosc = _Atr_Wart})
    End Sub

    ''' <summary>
    ''' Same as Dodaj_Atr_Dok but for a line item, using the item's own attribute list and
    ''' description.
    ''' </summary>
    Private Sub Dodaj_Atr_Poz(ByRef _Pozycja_HA As JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA, ByVal _Atr_Kod As String, ByVal _Atr_Wart As String, Optional ATR_do_Opisu As Boolean = False)
        If ATR_do_Opisu = True Then
            _Pozycja_HA.Opis = _Pozycja_HA.Opis & _Atr_Kod & ":" & _Atr_Wart & ControlChars.NewLine
        End If

        _Pozycja_HA.Atrybuty.DodajAtrybut(New JK_Bibliotekax_4.JK_Struktury.Atrybuty_Class.Atrybut With {.Typ = 1, .Kod = _Atr_Kod.ToUpper, .Wartosc = _Atr_Wart})
    End Sub

    ''' <summary>
    ''' Minimizing takes the window off the taskbar, leaving NotifyIcon1 as the way back; any other
    ''' state shows it in the taskbar again.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If Me.WindowState = FormWindowState.Minimized Then
            Me.ShowInTaskbar = False
        Else
            Me.ShowInTaskbar = True
        End If
    End Sub

    ''' <summary>
    ''' Restoring the normal state raises SizeChanged, which puts the window back in the taskbar.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' Runs the same FTP import that the automat runs, on demand.
    ''' </summary>
    Private Sub Button_Eksportuj_Click(sender As Object, e As EventArgs)
        Importuj_z_FTP()
    End Sub

    ''' <summary>
    ''' Downloads the CSV files in the configured FTP folder, then decodes and generates each one.
    ''' Processed files are moved to the archive folder on the server, and old archived files are
    ''' deleted if that is set. The automat timer is stopped for the whole run and restarted at the
    ''' end even after an error, since the restart is outside the Try; an error ends the rest of the
    ''' run, leaving later files for a later run.
    ''' </summary>
    Private Sub Importuj_z_FTP()
        JK_Automat1.Timer_Stop("automat wstrzymany")
        Try
            ' The local folder for downloaded files; the file name is appended to it directly when
            ' saving.
            Dim katalog As String = JK_LastChar(Rejestr_Odczytaj("Katalog plików na dysku").ToString.Trim, "\")
            Dim Katalog_archwium As String = JK_LastChar(Rejestr_Odczytaj("Nazwa folderu dla zaimportowanych plików").ToString.Trim, "/")
            Dim ftp_adres As String = JK_LastChar(Rejestr_Odczytaj("Adres FTP").ToString.Trim, "/")
            Dim ftp_user As String = Rejestr_Odczytaj("Użytkownik FTP").ToString.Trim
            Dim ftp_haslo As String = Rejestr_Odczytaj("Hasło FTP").ToString.Trim

            Dim ftp_active As Boolean = Rejestr_Odczytaj("FTP active <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
            Dim ftp_Timeout As String = Rejestr_Odczytaj("FTP Timeout (ms)").ToString.Trim
            Dim lista_plikow As New List(Of String)

            ' ListDirectory returns bare entry names, one per line; only names containing .csv in
            ' any case are kept, each once.
            Dim xreq As FtpWebRequest = CType(WebRequest.Create(New Uri(ftp_adres)), FtpWebRequest)
            ' Passive mode is used unless the FTP active setting is Tak.
            xreq.UsePassive = Not ftp_active
            xreq.Timeout = CInt(ftp_Timeout)
            xreq.Method = WebRequestMethods.Ftp.ListDirectory
            xreq.Credentials = New NetworkCredential(ftp_user, ftp_haslo)
            Dim xresp As FtpWebResponse = CType(xreq.GetResponse(), FtpWebResponse)
            Dim xstream As Stream = xresp.GetResponseStream
            Dim zrecord As String = ""
            Using xreader As New StreamReader(xstream)
                While Not xreader.EndOfStream
                    zrecord = xreader.ReadLine
                    If InStr(zrecord.ToUpper, ".CSV") > 0 Then
                        If Not lista_plikow.Contains(zrecord) Then
                            lista_plikow.Add(zrecord)
                        End If
                    End If
                End While
            End Using

            For Each plik In lista_plikow
                ' Each name from the server is checked first, so an entry such as ..\x.csv cannot
                ' be written outside katalog; such entries are skipped.
                If Not Sciezka_w_katalogu(katalog, plik) Then
                    Continue For
                End If
                ' The download uses WebClient with the same credentials and the base address
                ' followed by the file name.
                Dim klient As New WebClient
                klient.Credentials = New NetworkCredential(ftp_user, ftp_haslo)
                Dim fileData As Byte() = klient.DownloadData(JK_LastChar(ftp_adres, "/") & plik)
                ' Bytes are decoded as UTF-8, passed through JK_Konwertuj_Tekst_WIN_UTF8 and
                ' written as UTF-8 to katalog plus the file name, replacing a local file of that
                ' name; a blank file is neither saved nor decoded.
                Dim plikTMP As String = Encoding.UTF8.GetString(fileData, 0, fileData.Length)
                If plikTMP.Trim <> "" Then
                    Dim utfEncoding As New UTF8Encoding()
                    Dim zapis As StreamWriter
                    zapis = New StreamWriter(katalog & plik, False, utfEncoding)
                    plikTMP = JK_Konwertuj_Tekst_WIN_UTF8(plikTMP)
                    zapis.Write(plikTMP)
                    zapis.Flush()
                    zapis.Close()

                    ' Generation runs without asking the user; the server file is moved to the
                    ' archive only when Generuj_Dokumenty_RO1 returns True, so a file whose
                    ' generation fails stays in the folder and is listed again on the next run.
                    If Wczytaj_plik_CSV_ETSY_dekoduj_dane(katalog & plik) = True Then
                        GroupBox3.Enabled = False
                        JK_OPT_Sesja = Nothing
                        JK_Powiedz(True)
                        ' jeżeli jest polecenie importu z ftp to nie zapytujemy o nic i samo się robi

                        ' generuj dokumenty handlowe
                        If GenerujDokumenty_RO.Generuj_Dokumenty_RO1(Me) = True Then
                            ' jeżeli obsługa plików jest właczona to przenosimy plik na serwerze z folderu do folderu Wczytane
                            Dim adres_pliku As Uri = New Uri(ftp_adres & plik)
                            Dim xreqclient As FtpWebRequest = CType(WebRequest.Create(adres_pliku), FtpWebRequest)
                            ' Rename moves the file on the server; RenameTo is './' followed by
                            ' Katalog_archwium and the file name, so the target is resolved
                            ' relative to the listed directory.
                            xreqclient.Method = WebRequestMethods.Ftp.Rename
                            xreqclient.Credentials = New NetworkCredential(ftp_user, ftp_haslo)
                            xreqclient.RenameTo = "./" & Katalog_archwium & plik

                            Dim xrespclient As FtpWebResponse = CType(xreqclient.GetResponse(), FtpWebResponse)
                            xrespclient.Close()
                            oo()
                        Else
                            oo()
                        End If
                        JK_Powiedz(False)
                        GroupBox3.Enabled = True
                        ' The Save button is left disabled after each imported file, whatever the
                        ' outcome.
                        Button_Zapisz.Enabled = False
                    End If
                End If
            Next

            ' kasowanie plików
            Dim ile_dni = Rejestr_Odczytaj("Kasuj zaimportowane pliki starsze niż ilość dni:").ToString.Trim
            ' Cleanup runs only when the setting is not Nie kasuj, compared without regard to
            ' case.
            If ile_dni.Trim.ToUpper <> "Nie kasuj".ToUpper Then

                Dim lista_plikow_folder As New List(Of String)

                Dim xreqi As FtpWebRequest = CType(WebRequest.Create(New Uri(JK_LastChar(ftp_adres, "/") & JK_LastChar(Katalog_archwium, "/"))), FtpWebRequest)
                xreqi.UsePassive = Not ftp_active
                xreqi.Timeout = CInt(ftp_Timeout)
                ' ListDirectoryDetails returns full listing lines with dates, unlike the name-only
                ' listing above, and the regex below relies on that format.
                xreqi.Method = WebRequestMethods.Ftp.ListDirectoryDetails
                xreqi.Credentials = New NetworkCredential(ftp_user, ftp_haslo)
                Dim xrespi As FtpWebResponse = CType(xreqi.GetResponse(), FtpWebResponse)
                Dim xstreami As Stream = xrespi.GetResponseStream
                Dim zrecordi As String = ""
                Using xreader As New StreamReader(xstreami)
                    While Not xreader.EndOfStream
                        zrecordi = xreader.ReadLine
                        If InStr(zrecordi.ToUpper, ".CSV") > 0 Then
                            If Not lista_plikow_folder.Contains(zrecordi) Then
                                lista_plikow_folder.Add(zrecordi)
                            End If
                        End If
                    End While
                End Using

                ' usuwanie plików
                Dim r As New Regex(".{10}\s*\d\s.+\s.+\s+\d+\s([a-zA-Z]{3})(\s\d\d|\s\s\d)(\s.{5})\s*(.+)")
                ' The regex reads a Unix-style listing line: group 1 is the month abbreviation,
                ' group 2 the day, group 3 a time or a year, and group 4 the file name. For
                ' -rw-r--r-- 1 u g 1234 Mar  5 14:30 a.csv the trimmed groups are Mar, 5, 14:30
                ' and a.csv.
                For Each plik In lista_plikow_folder
                    Dim m As Match = r.Match(plik)
                    Dim plikdata As Date
                    ' A time in group 3 means the listing gave no year, so only day and month are
                    ' parsed and Date.Parse supplies the current year; otherwise the year is
                    ' parsed too. The time of day is dropped in both cases, and parsing follows
                    ' the current culture. A line that does not match leaves the groups empty, so
                    ' Date.Parse throws and the outer Catch ends the cleanup.
                    If m.Groups(3).Value.Contains(":") Then
                        plikdata = Date.Parse(m.Groups(2).Value.Trim & " " & m.Groups(1).Value.Trim)
                    Else
                        plikdata = Date.Parse(m.Groups(2).Value.Trim & " " & m.Groups(1).Value.Trim & " " & m.Groups(3).Value.Trim)
                    End If

                    ' With 3 in the setting, a file dated before now minus three days is deleted;
                    ' since Now keeps its time of day and plikdata is at midnight, a file dated
                    ' exactly three days ago usually counts as older.
                    If plikdata < Now.AddDays(-1 * CDbl(ile_dni.Trim)) Then

                        ' The delete address is the base address, then the archive folder, then
                        ' the parsed file name.
                        Dim adres_pliku As Uri = New Uri(JK_LastChar(ftp_adres, "/") & JK_LastChar(Katalog_archwium, "/") & m.Groups(4).Value.Trim)
                        Dim xreqclient As FtpWebRequest = CType(WebRequest.Create(adres_pliku), FtpWebRequest)
                        xreqclient.Method = WebRequestMethods.Ftp.DeleteFile
                        xreqclient.Credentials = New NetworkCredential(ftp_user, ftp_haslo)
                        Dim xrespclient As FtpWebResponse = CType(xreqclient.GetResponse(), FtpWebResponse)
                        xrespclient.Close()
                        oo()
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any failure in listing, download, generation, moving or cleanup ends the run here,
            ' and the exception is passed to oo().
            JK_Wait_Module.JK_Wait_Ukryj()
            oo()
        End Try
        JK_Wait_Module.JK_Wait_Ukryj()
        ' The automat timer is restarted after every run, successful or not.
        JK_Automat1.Timer_Start()
    End Sub

    ''' <summary>
    ''' Returns True only when katalog joined with plik resolves to a path inside katalog. katalog
    ''' must already end with a separator, because the two are joined without one. For example
    ''' c:\import\ with ..\x.csv resolves to c:\x.csv, which does not start with c:\import\ and is
    ''' rejected. An exception from path resolution, such as invalid characters, also gives False.
    ''' </summary>
    Private Function Sciezka_w_katalogu(ByVal katalog As String, ByVal plik As String) As Boolean
        Try
            Dim baza As String = Path.GetFullPath(If(katalog = "", ".", katalog))
            ' The base ends with exactly one separator, so a sibling folder such as c:\import2
            ' cannot pass the prefix test for c:\import.
            baza = baza.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim pelna As String = Path.GetFullPath(katalog & plik)
            Return pelna.StartsWith(baza, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub JK_Automat1_Load(sender As Object, e As EventArgs) Handles JK_Automat1.Load

    End Sub

    ''' <summary>
    ''' Timer1 ticks run no code; scheduled imports come from the WykonajAkcje event of JK_Automat1.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

    End Sub


End Class
