' Working replacement of the outside library JK_Bibliotekax_4: the documents read from a file
' before they are written to the ERP.
Public Class JK_Struktury

    Public Class Dokumenty_HA_Class
        Public ReadOnly Dokumenty_HA As New List(Of Dokument_HA_Class)

        Public Sub AddNew(dokument As Dokument_HA_Class)
            Dokumenty_HA.Add(dokument)
        End Sub
    End Class

    Public Class Dokument_HA_Class
        Public NumerPelny As String
        Public Data_Dokumentu As Date
        Public Data_Operacji As Date
        Public Data_Wystawienia As Date
        Public Waluta As String
        Public FormaPlat As String
        Public Opis As String
        Public ReadOnly Pozycje As New List(Of Pozycja_HA)
        Public ReadOnly Atrybuty As New List(Of Atrybuty_Class.Atrybut)
        Public ReadOnly Platnik As New Kontrahent_HA
        Public ReadOnly Odbiorca As New Kontrahent_HA

        Public Structure Pozycja_HA
            Public KodTowaru As String
            Public Ilosc As Double
            Public CenaT As Double
            Public CenaWWD As Double
            Public Opis As String
            Public Atrybuty As Atrybuty_Class

            Public Sub Inicjuj_Wartosci()
                Atrybuty = New Atrybuty_Class
            End Sub
        End Structure

        Public Sub DodajPozycje(pozycja As Pozycja_HA)
            Pozycje.Add(pozycja)
        End Sub

        Public Sub Atrybuty_AddNew(atrybut As Atrybuty_Class.Atrybut)
            Atrybuty.Add(atrybut)
        End Sub
    End Class

    Public Class Kontrahent_HA
        Public Const Dlugosc_Nazwy As Integer = 50
        Public Nazwa As String = ""
        Public Nazwa1 As String = ""
        Public Nazwa2 As String = ""
        Public Nazwa3 As String = ""
        Public Nip As String
        Public Nip_Kraj As String
        Public ReadOnly Adres As New Adres_HA

        ''' <summary>
        ''' Keeps the trimmed text in Nazwa and splits it at spaces over Nazwa1..Nazwa3, each of at most
        ''' Dlugosc_Nazwy characters where the words allow; Nazwa3 takes the rest.
        ''' </summary>
        Public Sub Nazwa_rozbij_na_123(tekst As String)
            Nazwa = tekst.Trim
            Dim czesci As String() = {"", "", ""}
            Dim n As Integer = 0
            For Each slowo As String In Nazwa.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If n < 2 AndAlso czesci(n) <> "" AndAlso (czesci(n) & " " & slowo).Length > Dlugosc_Nazwy Then n += 1
                czesci(n) = (czesci(n) & " " & slowo).Trim
            Next
            Nazwa1 = czesci(0)
            Nazwa2 = czesci(1)
            Nazwa3 = czesci(2)
        End Sub
    End Class

    Public Class Adres_HA
        Public Ulica As String
        Public Miasto As String
        Public KodPocztowy As String
        Public Kraj As String
        Public Telefon As String
        Public Email As String
    End Class

    Public Class Atrybuty_Class
        Public ReadOnly Atrybuty As New List(Of Atrybut)

        Public Class Atrybut
            Public Typ As Integer
            Public Kod As String
            Public Wartosc As String
        End Class

        Public Sub DodajAtrybut(atrybut As Atrybut)
            Atrybuty.Add(atrybut)
        End Sub
    End Class

End Class
