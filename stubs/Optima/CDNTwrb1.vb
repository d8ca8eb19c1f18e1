' Stand-in for the host's COM API (namespace CDNTwrb1: products); the Optima ERP is not rebuilt.
' Only the members that this program calls.
Imports CDNBase

Namespace CDNTwrb1

    Public Class Towary
        Inherits ICollection

        Friend Sub New(sesja As AdoSession)
            MyBase.New(sesja, "Towary", "Twr_", GetType(Towar))
        End Sub
    End Class

    Public Class Towar
        Public Property Kod As String
        Public Property Nazwa As String
    End Class

End Namespace
