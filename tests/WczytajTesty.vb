''' <summary>Job: load an orders CSV (Button_Wczytaj and Form1's decoding).</summary>
Public Class WczytajTesty
    Inherits Wspolne

    ''' <summary>
    ''' With these settings, the Express column becomes the EXPRESS document attribute and
    ''' GRAWER_PEN_PRZOD becomes an item attribute.
    ''' </summary>
    Public Sub New()
        Ustaw("Dodatkowe atrybuty (rozdzielone średnikiem)", "Express")
        Ustaw("Dodatkowe atrybuty pozycji (rozdzielone średnikiem)", "GRAWER_PEN_PRZOD")
    End Sub

    <Fact>
    Public Sub Plik_daje_dokument_na_kazde_zamowienie()
        Dim plik As String = Zapisz_CSV("zamowienia.csv", Naglowek,
                                        Wiersz("1001", "PEN-16", "30.00", "3.00", "1", "12.50", "2.50", express:="TAK", grawer:="Ala"),
                                        Wiersz("1001", "PEN-32", "35.00", "7.00", "2"),
                                        Wiersz("1002", "PUD-01", "20.00", "0", "1"))
        UI(Sub()
               Assert.True(Dekoduj(plik))
               Assert.Equal("Odczytano plik.", Forma.TSL_Status.Text)
               Assert.Equal(2, Dokumenty.Count)
               Dim d = Dokumenty(0)
               ' After decoding, NumerPelny holds the shop's order number. The RO number is only
               ' assigned when the document is saved.
               Assert.Equal("1001", d.NumerPelny)
               ' "03/15/24" reads as 15 March 2024, although the UI thread runs in pl-PL culture.
               Assert.Equal(New Date(2024, 3, 15), d.Data_Wystawienia)
               Assert.Equal("EUR", d.Waluta)
               Assert.Equal("online_cc", d.FormaPlat)
               Assert.Equal("Jan Kowalski", d.Platnik.Nazwa1)
               Assert.Equal("jkowal", d.Odbiorca.Nazwa3)
               ' The quoted field keeps its comma instead of being split into two columns.
               Assert.Equal("Długa 1, m. 2", d.Odbiorca.Adres.Ulica)
               Assert.Equal("EXPRESS", d.Atrybuty.Single.Kod)
               Assert.Contains("EXPRESS:TAK", d.Opis)
               ' Shipping less its discount, then the order's discount of 10 spread over 30 + 70.
               Assert.Equal({"Dostawa", "PEN-16", "PEN-32"}, d.Pozycje.Select(Function(p) p.KodTowaru))
               Assert.Equal({10.0, 27.0, 31.5}, d.Pozycje.Select(Function(p) p.CenaWWD))
               ' Pozycje(0) is Dostawa, so Pozycje(1) is PEN-16, whose grawer is "Ala". PEN-32 had
               ' an empty grawer and gets no attribute.
               Assert.Equal("Ala", d.Pozycje(1).Atrybuty.Atrybuty.Single.Wartosc)
               Assert.Empty(d.Pozycje(2).Atrybuty.Atrybuty)
               ' Order 1002 has shipping of 0, so it has no Dostawa item, only PUD-01.
               Assert.Equal(1, Dokumenty(1).Pozycje.Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub Tryby_rabatu_daja_cene_pozycji()
        ' Two orders, each of 3 × 10.00 with a discount of 6.00.
        Dim plik As String = Zapisz_CSV("rabat.csv", Naglowek, Wiersz("2001", "PEN-16", "10.00", "6.00", "3"), Wiersz("2002", "PEN-16", "10.00", "6.00", "3"))
        UI(Sub()
               Ustaw("Rabat pomniejsza cenę towaru czy wartość towaru czy wartość zamówienia?", "cenę towaru")
               Assert.True(Dekoduj(plik))
               ' Discount on the product price: 10 − 6 = 4 per unit.
               Assert.Equal(4.0, Dokumenty(0).Pozycje(0).CenaWWD)

               Ustaw("Rabat pomniejsza cenę towaru czy wartość towaru czy wartość zamówienia?", "wartość towaru")
               Assert.True(Dekoduj(plik))
               ' Discount on the product value: (3 × 10 − 6) / 3 = 8 per unit.
               Assert.Equal(8.0, Dokumenty(0).Pozycje(0).CenaWWD)

               ' In PLN the order's discount lands in CenaT, for an order followed by another and for the last.
               Ustaw("Rabat pomniejsza cenę towaru czy wartość towaru czy wartość zamówienia?", "wartość zamówienia")
               Ustaw("Waluta dokumentów", "PLN")
               Assert.True(Dekoduj(plik))
               ' Both orders give 8, so the last order in the file is handled as the one before
               ' it.
               Assert.Equal({8.0, 8.0}, Dokumenty.Select(Function(d) d.Pozycje(0).CenaT))
           End Sub)
    End Sub

    <Fact>
    Public Sub Bledy_pliku_nie_zostawiaja_dokumentow()
        Dim sam_naglowek As String = Zapisz_CSV("pusty.csv", Naglowek)
        ' Renaming the Express column to Inna leaves the configured attribute without its column.
        ' Decoding is expected to fail and keep no document.
        Dim bez_kolumny As String = Zapisz_CSV("bez_kolumny.csv", Naglowek.Replace(",Express", ",Inna"), Wiersz("3001", "PEN-16", "10", "0", "1"))
        UI(Sub()
               Assert.False(Dekoduj(sam_naglowek))
               Assert.Equal("Brak danych w pliku!", Forma.TSL_Status.Text)

               Assert.False(Dekoduj(bez_kolumny))
               Assert.Empty(Dokumenty)
               Assert.Contains("Błąd dekodowania danych pliku", Log)

               ' The file dialog closed with no file chosen.
               Forma.Show()
               ' Enabled first, so that the test can see the cancelled dialog disable it.
               Forma.Button_Zapisz.Enabled = True
               ' Queued before the click, this closes whatever modal window is open, meaning the
               ' file dialog, as if the user cancelled it.
               Forma.BeginInvoke(Sub()
                                     For Each okno As Form In Application.OpenForms.Cast(Of Form).ToList
                                         If okno.Modal Then okno.Close()
                                     Next
                                 End Sub)
               Forma.Button_Wczytaj.PerformClick()
               Assert.False(Forma.Button_Zapisz.Enabled)
               Assert.Equal("Nie wybrano pliku do wczytania!", Forma.TSL_Status.Text)
           End Sub)
    End Sub

End Class
