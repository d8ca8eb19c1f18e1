' Stand-in for the host's COM API (namespace CDNHlmn: trade and warehouse documents); the Optima
' ERP is not rebuilt. Only the members that this program calls.
Imports System.Data
Imports CDNBase

Namespace CDNHlmn

    Public Class DokumentyHaMag
        Inherits ICollection

        Friend Sub New(sesja As AdoSession)
            MyBase.New(sesja, "Dokumenty", "TrN_", GetType(IDokumentHaMag))
        End Sub

        Protected Overrides Function Wczytaj(wiersz As DataRow) As Object
            Dim dokument As IDokumentHaMag = MyBase.Wczytaj(wiersz)
            dokument.Numerator.DefinicjaDokumentu = New DefinicjaDokumentu With {.Symbol = wiersz("TrN_Symbol").ToString}
            Return dokument
        End Function
    End Class

    Public Class IDokumentHaMag
        Public Property Id As String
        Public Property Rodzaj As Integer
        Public Property TypDokumentu As Integer
        Public Property NumerObcy As String
        Public Property NumerPelny As String
        Public Property DataSprzedazy As Date
        Public Property DataWys As Date
        Public Property Export As Integer
        Public Property RozliczamPodatekWOSS As Integer
        Public Property PodNazwa1 As String
        Public Property PodNazwa2 As String
        Public Property PodNazwa3 As String
        Public Property PodNipKraj As String
        Public Property OdbNazwa1 As String
        Public Property OdbNazwa2 As String
        Public Property OdbNazwa3 As String
        Public Property OdbNipE As String
        Public Property OdbNipKraj As String
        Public Property OdbTelefon As String
        Public Property OdbEmail As String
        Public Property TypNB As Integer
        Public Property Uwagi As String
        Public Property Bufor As Integer
        Public Property Numerator As New Numerator
        Public Property PodAdres As New CDNHeal.Adres
        Public Property OdbAdres As New CDNHeal.Adres
        Public Property PodNumerNIP As New CDNHeal.NumerNIP
        Public Property Podmiot As CDNHeal.IKontrahent
        Public Property Odbiorca As CDNHeal.IKontrahent
        Public Property Waluta As Waluta
        Public Property FormaPlatnosci As FormaPlatnosci
        Public Property Elementy As New Kolekcja(Of IElementHaMag)
        Public Property Atrybuty As New Kolekcja(Of Atrybut)

        ''' <summary>Numbers the document after those of its symbol and writes it with its elements and attributes.</summary>
        Friend Sub Zapisz(baza As DataSet)
            Dim dokumenty As DataTable = Tabela(baza, "Dokumenty")
            Dim symbol As String = Numerator.DefinicjaDokumentu.Symbol
            Dim numer As Integer = 1
            If Not dokumenty.Columns.Contains("TrN_Symbol") Then dokumenty.Columns.Add("TrN_Symbol")
            For Each r As DataRow In dokumenty.Rows
                If r("TrN_Symbol").ToString = symbol Then numer += 1
            Next
            Id = Guid.NewGuid.ToString
            ' The number here is only the symbol and a count, one more than the saved rows with
            ' that symbol, so with one FS document already saved the next one gets FS/2. Optima's
            ' numerator instead builds the number from the document definition's numbering scheme.
            NumerPelny = symbol & "/" & numer
            Dim wiersz As DataRow = dokumenty.Rows.Add()
            Ustaw(wiersz, "TrN_Symbol", symbol)
            Zapisz_Obiekt(wiersz, "TrN_", Me)
            Zapisz_Obiekt(wiersz, "TrN_PodAdres_", PodAdres)
            Zapisz_Obiekt(wiersz, "TrN_OdbAdres_", OdbAdres)
            Zapisz_Obiekt(wiersz, "TrN_PodNumerNIP_", PodNumerNIP)
            Ustaw(wiersz, "TrN_Podmiot", Podmiot?.Akronim)
            Ustaw(wiersz, "TrN_Odbiorca", Odbiorca?.Akronim)
            Ustaw(wiersz, "TrN_Waluta", Waluta?.Symbol)
            Ustaw(wiersz, "TrN_FormaPlatnosci", FormaPlatnosci?.Nazwa)
            Zapisz_Atrybuty(baza, 0, Atrybuty)
            For lp As Integer = 1 To Elementy.Count
                Dim element As DataRow = Tabela(baza, "Elementy").Rows.Add()
                Ustaw(element, "TrE_TrNId", Id)
                Ustaw(element, "TrE_Lp", lp)
                Ustaw(element, "TrE_TwrKod", Elementy(lp - 1).Towar.Kod)
                Zapisz_Obiekt(element, "TrE_", Elementy(lp - 1))
                Zapisz_Atrybuty(baza, lp, Elementy(lp - 1).Atrybuty)
            Next
        End Sub

        Private Sub Zapisz_Atrybuty(baza As DataSet, lp As Integer, atrybuty As Kolekcja(Of Atrybut))
            For Each atrybut As Atrybut In atrybuty
                Dim wiersz As DataRow = Tabela(baza, "Atrybuty").Rows.Add()
                Ustaw(wiersz, "DAt_TrNId", Id)
                Ustaw(wiersz, "DAt_TrELp", lp)
                Zapisz_Obiekt(wiersz, "DAt_", atrybut)
            Next
        End Sub
    End Class

    Public Class IElementHaMag
        Public Property Towar As CDNTwrb1.Towar
        Public Property Ilosc As Double
        Public Property CenaT As Double
        Public Property CenaWWD As Double
        Public Property Atrybuty As New Kolekcja(Of Atrybut)
    End Class

    Public Class Numerator
        Public Property DefinicjaDokumentu As DefinicjaDokumentu
    End Class

    Public Class DefinicjaDokumentu
        Public Property Symbol As String
    End Class

    Public Class FormaPlatnosci
        Public Property Nazwa As String
    End Class

    Public Class Waluta
        Public Property Symbol As String
    End Class

End Namespace
