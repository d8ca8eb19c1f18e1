Imports System.Data
Imports System.Text.RegularExpressions
Imports JK_Import_RO_ETSY

''' <summary>Job: generate RO documents in the ERP stand-in (Button_Zapisz).</summary>
Public Class GenerujTesty
    Inherits Wspolne

    ''' <summary>
    ''' These names match the last two Naglowek columns. Express becomes a document attribute and
    ''' GRAWER_PEN_PRZOD becomes an item attribute.
    ''' </summary>
    Public Sub New()
        Ustaw("Dodatkowe atrybuty (rozdzielone średnikiem)", "Express")
        Ustaw("Dodatkowe atrybuty pozycji (rozdzielone średnikiem)", "GRAWER_PEN_PRZOD")
    End Sub

    ''' <summary>
    ''' Writes the header and rows to a CSV file, decodes it through Form1's own private method,
    ''' then generates the documents, all on the UI thread. The result is passed out through wynik
    ''' because UI only takes an Action.
    ''' </summary>
    Private Function Generuj(ParamArray wiersze As String()) As Boolean
        Dim plik As String = Zapisz_CSV("zamowienia.csv", {Naglowek}.Concat(wiersze).ToArray)
        Dim wynik As Boolean
        UI(Sub()
               Assert.True(Dekoduj(plik))
               wynik = GenerujDokumenty_RO.Generuj_Dokumenty_RO1(Forma)
           End Sub)
        Return wynik
    End Function

    Private Function Dokument(numer_obcy As String) As DataRow
        ' Single fails when no row or several rows carry that order number, so this also checks
        ' that nothing was saved twice.
        Return Tabela("Dokumenty").Select().Single(Function(r) r("TrN_NumerObcy").ToString = numer_obcy)
    End Function

    <Fact>
    Public Sub Zamowienia_zapisuja_sie_jako_dokumenty_RO()
        ' The first two rows share order 1001, giving one document with two items. Shipping of
        ' 12.50 has a shipping discount of 2.50.
        Assert.True(Generuj(Wiersz("1001", "PEN-16", "30.00", "3.00", "1", "12.50", "2.50", express:="TAK", grawer:="Ala"),
                            Wiersz("1001", "PEN-32", "35.00", "7.00", "2"),
                            Wiersz("1002", "PUD-01", "20.00", "0", "1")))
        Assert.Equal(2, Tabela("Dokumenty").Rows.Count)
        Dim d As DataRow = Dokument("1001")
        ' The stub numbers a document as symbol "/" (rows already saved with that symbol + 1).
        ' Order 1001 is saved first and gets RO/1, and 1002 gets RO/2.
        Assert.Equal("RO/1", d("TrN_NumerPelny"))
        Assert.Equal("RO", d("TrN_Symbol"))
        ' The sale date comes from "03/15/24" in Wiersz. The expected sending date is ten days
        ' later.
        Assert.Equal("2024-03-15 00:00:00", d("TrN_DataSprzedazy"))
        Assert.Equal("2024-03-25 00:00:00", d("TrN_DataWys"))
        ' A payer without a NIP ends up with the !NIEOKREŚLONY! contractor.
        ' Platnik_z_NIP_jest_dodawany_raz_a_potem_znajdowany covers the case with a NIP.
        Assert.Equal("!NIEOKREŚLONY!", d("TrN_Podmiot"))
        Assert.Equal("!NIEOKREŚLONY!", d("TrN_Odbiorca"))
        Assert.Equal("EUR", d("TrN_Waluta"))
        Assert.Equal("online_cc", d("TrN_FormaPlatnosci"))
        Assert.Equal("1", d("TrN_Bufor"))
        Assert.Contains("EXPRESS:TAK", d("TrN_Uwagi").ToString)
        Dim elementy = Tabela("Elementy").Select().Where(Function(r) r("TrE_TrNId").Equals(d("TrN_Id"))).ToList
        Assert.Equal({"Dostawa", "PEN-16", "PEN-32"}, elementy.Select(Function(r) r("TrE_TwrKod").ToString))
        ' Dostawa is 12.50 − 2.50 = 10. The order's discount of 3 + 7 = 10 on goods worth 30 + 2 ×
        ' 35 = 100 takes 10% off each price: 30 → 27 and 35 → 31.5.
        Assert.Equal({"10", "27", "31.5"}, elementy.Select(Function(r) r("TrE_CenaWWD").ToString))
        Dim atrybuty = Tabela("Atrybuty").Select().Where(Function(r) r("DAt_TrNId").Equals(d("TrN_Id"))).ToList
        ' Header attributes are written with lp 0. Item lp counts from 1 in Elementy order, so
        ' GRAWER on PEN-16 has lp 2 because Dostawa is item 1.
        Assert.Equal({"Aplikacja|0", "EXPRESS|0", "GRAWER_PEN_PRZOD|2"}, atrybuty.Select(Function(r) r("DAt_Kod") & "|" & r("DAt_TrELp")))
        Assert.StartsWith("JKImportROETSY [v. ", atrybuty(0)("DAt_Wartosc").ToString)
        Assert.Equal("RO/2", Dokument("1002")("TrN_NumerPelny"))
        Assert.Contains("Zapisano dokument: RO/1", Log)
        UI(Sub() Assert.Equal("Koniec importu.", Forma.TSL_Status.Text))
    End Sub

    <Fact>
    Public Sub Wersja_demo_zapisuje_5_zamowien_a_drugi_przebieg_nic_nie_powtarza()
        ' Seven orders, 5001 to 5007, of one row each.
        Dim wiersze As String() = Enumerable.Range(1, 7).Select(Function(i) Wiersz("500" & i, "PUD-01", "20.00", "0", "1")).ToArray
        Assert.True(Generuj(wiersze))
        Assert.Equal({"5001", "5002", "5003", "5004", "5005"}, Tabela("Dokumenty").Select().Select(Function(r) r("TrN_NumerObcy").ToString))
        Assert.Contains("Wersja DEMO zapisuje tylko 5 dokumentów!", Log)

        ' The second run skips the five orders already saved and saves 5006 and 5007. That leaves
        ' 7 rows with 7 distinct order numbers and no duplicate.
        Assert.True(Generuj(wiersze))
        Assert.Equal(7, Tabela("Dokumenty").Select().Select(Function(r) r("TrN_NumerObcy")).Distinct.Count)
        Assert.Equal(7, Tabela("Dokumenty").Rows.Count)
        Assert.Contains("zamówienie 5001 już jest w Optimie", Log)
    End Sub

    <Fact>
    Public Sub Kraj_UE_daje_OSS_a_brak_towaru_wstrzymuje_tylko_swoje_zamowienie()
        Assert.True(Generuj(Wiersz("4001", "PEN-16", "10", "0", "1", kraj:="Germany"),
                            Wiersz("4002", "BRAK", "10", "0", "1"),
                            Wiersz("4003", "PUD-01", "10", "0", "1")))
        ' The missing product holds back only order 4002; the orders before and after it are
        ' saved.
        Assert.Equal({"4001", "4003"}, Tabela("Dokumenty").Select().Select(Function(r) r("TrN_NumerObcy").ToString))
        Dim d As DataRow = Dokument("4001")
        Assert.Equal("10", d("TrN_Export"))
        Assert.Equal("1", d("TrN_RozliczamPodatekWOSS"))
        Assert.Equal("DE", d("TrN_PodNipKraj"))
        Assert.Equal("DE", d("TrN_OdbNipKraj"))
        Assert.Equal("0", Dokument("4003")("TrN_Export"))
        Assert.Equal("0", Dokument("4003")("TrN_RozliczamPodatekWOSS"))
        Assert.Contains("usatwiam procedurę OSS, kraj: Niemcy (DE)", Log)
        Assert.Contains("Brak towaru w Optimie: BRAK", Log)
    End Sub

    <Fact>
    Public Sub Platnik_z_NIP_jest_dodawany_raz_a_potem_znajdowany()
        ' The NIP is set on both payers after decoding and before generating. The first order
        ' therefore has to add the contractor, and the second has to find it.
        Dim plik As String = Zapisz_CSV("nip.csv", Naglowek, Wiersz("6001", "PUD-01", "10", "0", "1"), Wiersz("6002", "PUD-01", "10", "0", "1"))
        UI(Sub()
               Assert.True(Dekoduj(plik))
               Dokumenty.ForEach(Sub(d) d.Platnik.Nip = "5260001234")
               Assert.True(GenerujDokumenty_RO.Generuj_Dokumenty_RO1(Forma))
           End Sub)
        Assert.Equal({"5260001234", "5260001234"}, Tabela("Dokumenty").Select().Select(Function(r) r("TrN_Podmiot").ToString))
        Assert.Equal({"5260001234", "5260001234"}, Tabela("Dokumenty").Select().Select(Function(r) r("TrN_Odbiorca").ToString))
        ' The contractor exists once and was added once, according to the log. Both documents
        ' point at it by its NIP.
        Assert.Equal(1, Tabela("Kontrahenci").Select().Count(Function(r) r("Knt_Nip").ToString = "5260001234"))
        Assert.Equal(1, Regex.Matches(Log, "dodaję kontrahenta").Count)
    End Sub

End Class
