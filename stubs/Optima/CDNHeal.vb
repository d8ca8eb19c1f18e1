' Stand-in for the host's COM API (namespace CDNHeal: contractors); the Optima ERP is not rebuilt.
' Only the members that this program calls.
Imports CDNBase

Namespace CDNHeal

    Public Class IKontrahent
        <Kolumna("Knt_Kod")>
        Public Property Akronim As String
        Public Property Nazwa1 As String
        Public Property Nazwa2 As String
        Public Property Nazwa3 As String
        Public Property Nip As String
        Public Property NipKraj As String
        Public Property Ulica As String
        Public Property Miasto As String
        Public Property KodPocztowy As String
        Public Property Kraj As String
        Public Property Telefon As String
        Public Property Email As String
        Public Property Export As Integer
    End Class

    Public Class Kontrahent
        Inherits IKontrahent
    End Class

    Public Class Adres
        Public Property Ulica As String
        Public Property Miasto As String
        Public Property KodPocztowy As String
        Public Property Kraj As String
    End Class

    Public Class NumerNIP
        Public Property NIPKraj As String
    End Class

End Namespace
