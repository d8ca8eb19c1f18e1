' Stand-in for the host's COM API (namespace CDNBase); the Optima ERP is not rebuilt. Only the
' members that this program calls. Its data is a DataSet kept in an XML file: the one that the
' environment variable CDN_BAZA names, else Optima_Baza.xml beside the program.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Reflection

Namespace CDNBase

    ''' <summary>Column of a property where it is not the table's prefix and the property's name.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class KolumnaAttribute
        Inherits Attribute
        Public ReadOnly Nazwa As String
        Public Sub New(nazwa As String)
            Me.Nazwa = nazwa
        End Sub
    End Class

    Public Class ApplicationClass
        ''' <summary>Logs in to the data file; throws when there is none.</summary>
        Public Function Login(Optional moduly As String = "") As ILogin
            Dim plik As String = Environment.GetEnvironmentVariable("CDN_BAZA")
            If String.IsNullOrEmpty(plik) Then
                plik = Path.Combine(Path.GetDirectoryName(GetType(ApplicationClass).Assembly.Location), "Optima_Baza.xml")
            End If
            If Not File.Exists(plik) Then Throw New FileNotFoundException("Brak bazy danych Optimy", plik)
            Return New ILogin(plik)
        End Function
    End Class

    Public Class ILogin
        Friend ReadOnly Plik As String

        Friend Sub New(plik As String)
            Me.Plik = plik
        End Sub

        Public Function CreateSession() As AdoSession
            Return New AdoSession(Plik)
        End Function
    End Class

    Public Class AdoSession
        Friend ReadOnly Plik As String
        Friend ReadOnly Dane As New DataSet
        ' Objects added in this session since its last Save, each with its table and prefix.
        Friend ReadOnly Nowe As New List(Of Nowy)

        Friend Class Nowy
            Public Obiekt As Object, Tabela As String, Prefiks As String, Wiersz As DataRow
        End Class

        Friend Sub New(plik As String)
            Me.Plik = plik
            Dane.ReadXml(plik)
        End Sub

        Public Function CreateObject(nazwa As String, Optional x As Object = Nothing) As Object
            Select Case nazwa
                Case "CDN.Kontrahenci" : Return New ICollection(Me, "Kontrahenci", "Knt_", GetType(CDNHeal.Kontrahent))
                Case "CDN.DokumentyHaMag" : Return New CDNHlmn.DokumentyHaMag(Me)
                Case "CDN.DefinicjeDokumentow" : Return New ICollection(Me, "DefinicjeDokumentow", "DDf_", GetType(CDNHlmn.DefinicjaDokumentu))
                Case "CDN.FormyPlatnosci" : Return New ICollection(Me, "FormyPlatnosci", "FPl_", GetType(CDNHlmn.FormaPlatnosci))
                Case "CDN.Waluty" : Return New ICollection(Me, "Waluty", "WNa_", GetType(CDNHlmn.Waluta))
                Case "CDN.Towary" : Return New CDNTwrb1.Towary(Me)
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & nazwa)
        End Function

        ''' <summary>Writes the records added in this session into its own tables, so filters find them.</summary>
        Friend Sub Synchronizuj()
            For Each n As Nowy In Nowe
                If TypeOf n.Obiekt Is CDNHlmn.IDokumentHaMag Then Continue For
                If n.Wiersz Is Nothing Then n.Wiersz = Tabela(Dane, n.Tabela).Rows.Add()
                Zapisz_Obiekt(n.Wiersz, n.Prefiks, n.Obiekt)
            Next
        End Sub

        ''' <summary>Stores what is new since the last Save into the file, numbering the documents.</summary>
        Public Sub Save()
            Dim baza As New DataSet
            baza.ReadXml(Plik)
            For Each n As Nowy In Nowe
                If TypeOf n.Obiekt Is CDNHlmn.IDokumentHaMag Then
                    CType(n.Obiekt, CDNHlmn.IDokumentHaMag).Zapisz(baza)
                Else
                    Zapisz_Obiekt(Tabela(baza, n.Tabela).Rows.Add(), n.Prefiks, n.Obiekt)
                End If
            Next
            baza.WriteXml(Plik)
            Synchronizuj()
            Nowe.Clear()
        End Sub
    End Class

    ''' <summary>A table of the data file seen as a collection of objects of one type.</summary>
    Public Class ICollection
        Implements IEnumerable

        Friend ReadOnly Sesja As AdoSession, Nazwa As String, Prefiks As String, Typ As Type

        Friend Sub New(sesja As AdoSession, nazwa As String, prefiks As String, typ As Type)
            Me.Sesja = sesja
            Me.Nazwa = nazwa
            Me.Prefiks = prefiks
            Me.Typ = typ
        End Sub

        ''' <summary>The first record that the filter selects; throws when none does.</summary>
        Public Function Item(filtr As String) As Object
            Sesja.Synchronizuj()
            Dim wiersze As DataRow() = Tabela(Sesja.Dane, Nazwa).Select(filtr)
            If wiersze.Length = 0 Then Throw New KeyNotFoundException("Nie znaleziono obiektu: " & filtr)
            Return Wczytaj(wiersze(0))
        End Function

        Public Function AddNew() As Object
            Dim obiekt As Object = Activator.CreateInstance(Typ)
            Sesja.Nowe.Add(New AdoSession.Nowy With {.Obiekt = obiekt, .Tabela = Nazwa, .Prefiks = Prefiks})
            Return obiekt
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Sesja.Synchronizuj()
            Dim lista As New List(Of Object)
            For Each wiersz As DataRow In Tabela(Sesja.Dane, Nazwa).Rows
                lista.Add(Wczytaj(wiersz))
            Next
            Return lista.GetEnumerator()
        End Function

        Protected Overridable Function Wczytaj(wiersz As DataRow) As Object
            Return Wczytaj_Obiekt(wiersz, Prefiks, Typ)
        End Function
    End Class

    ''' <summary>Elements and attributes: a list that adds new items with AddNew.</summary>
    Public Class Kolekcja(Of T As New)
        Inherits List(Of T)

        Public Function AddNew() As T
            Dim obiekt As New T
            Add(obiekt)
            Return obiekt
        End Function
    End Class

    Public Class Atrybut
        Public Property Kod As String
        Public Property Wartosc As String
    End Class

    ''' <summary>Maps objects to rows: a property of a plain type is the column prefix &amp; name.</summary>
    Friend Module Baza
        Friend Function Tabela(dane As DataSet, nazwa As String) As DataTable
            If Not dane.Tables.Contains(nazwa) Then dane.Tables.Add(nazwa)
            Return dane.Tables(nazwa)
        End Function

        Friend Sub Ustaw(wiersz As DataRow, kolumna As String, wartosc As Object)
            If Not wiersz.Table.Columns.Contains(kolumna) Then wiersz.Table.Columns.Add(kolumna, GetType(String))
            If wartosc Is Nothing Then
                wiersz(kolumna) = DBNull.Value
            ElseIf TypeOf wartosc Is Date Then
                wiersz(kolumna) = CDate(wartosc).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            ElseIf TypeOf wartosc Is IFormattable Then
                wiersz(kolumna) = CType(wartosc, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Else
                wiersz(kolumna) = wartosc.ToString
            End If
        End Sub

        Private Iterator Function Pola(typ As Type, prefiks As String) As IEnumerable(Of KeyValuePair(Of PropertyInfo, String))
            For Each p As PropertyInfo In typ.GetProperties()
                If p.CanWrite AndAlso (p.PropertyType Is GetType(String) OrElse p.PropertyType.IsPrimitive OrElse p.PropertyType Is GetType(Date)) Then
                    Dim atrybut As KolumnaAttribute = p.GetCustomAttribute(Of KolumnaAttribute)()
                    Yield New KeyValuePair(Of PropertyInfo, String)(p, If(atrybut Is Nothing, prefiks & p.Name, atrybut.Nazwa))
                End If
            Next
        End Function

        Friend Sub Zapisz_Obiekt(wiersz As DataRow, prefiks As String, obiekt As Object)
            For Each pole In Pola(obiekt.GetType, prefiks)
                Ustaw(wiersz, pole.Value, pole.Key.GetValue(obiekt))
            Next
        End Sub

        Friend Function Wczytaj_Obiekt(wiersz As DataRow, prefiks As String, typ As Type) As Object
            Dim obiekt As Object = Activator.CreateInstance(typ)
            For Each pole In Pola(typ, prefiks)
                If wiersz.Table.Columns.Contains(pole.Value) AndAlso Not wiersz.IsNull(pole.Value) Then
                    pole.Key.SetValue(obiekt, Convert.ChangeType(wiersz(pole.Value), pole.Key.PropertyType, CultureInfo.InvariantCulture))
                End If
            Next
            Return obiekt
        End Function
    End Module

End Namespace
