' Working replacement of the outside library JK_Bibliotekax_4: reading a CSV file.
Imports System.IO
Imports System.Text

Public Module JK_Funkcje_Plikow

    ''' <summary>
    ''' Rows of a UTF-8 CSV file (comma separated; a double-quoted field may hold commas, doubled
    ''' quotes and line breaks) as String(); row 0 is the header. With tylko_naglowek only the header.
    ''' </summary>
    Public Function JK_Plik_CSV_to_array(plik As String, Optional a As Object = Nothing, Optional b As Object = Nothing,
                                         Optional c As Object = Nothing, Optional d As Object = Nothing, Optional e As Object = Nothing,
                                         Optional f As Object = Nothing, Optional tylko_naglowek As Boolean = False) As ArrayList
        Dim tekst As String = File.ReadAllText(plik, Encoding.UTF8)
        Dim wiersze As New ArrayList
        Dim wiersz As New List(Of String)
        Dim pole As New StringBuilder
        Dim w_cudzyslowie As Boolean = False
        Dim i As Integer = 0
        While i < tekst.Length
            Dim znak As Char = tekst(i)
            If w_cudzyslowie Then
                If znak = """"c AndAlso i + 1 < tekst.Length AndAlso tekst(i + 1) = """"c Then
                    pole.Append(""""c)
                    i += 1
                ElseIf znak = """"c Then
                    w_cudzyslowie = False
                Else
                    pole.Append(znak)
                End If
            ElseIf znak = """"c Then
                w_cudzyslowie = True
            ElseIf znak = ","c Then
                wiersz.Add(pole.ToString)
                pole.Clear()
            ElseIf znak = ControlChars.Cr OrElse znak = ControlChars.Lf Then
                If znak = ControlChars.Cr AndAlso i + 1 < tekst.Length AndAlso tekst(i + 1) = ControlChars.Lf Then i += 1
                wiersz.Add(pole.ToString)
                pole.Clear()
                wiersze.Add(wiersz.ToArray)
                wiersz.Clear()
                If tylko_naglowek Then Return wiersze
            Else
                pole.Append(znak)
            End If
            i += 1
        End While
        If pole.Length > 0 OrElse wiersz.Count > 0 Then
            wiersz.Add(pole.ToString)
            wiersze.Add(wiersz.ToArray)
        End If
        Return wiersze
    End Function

End Module
