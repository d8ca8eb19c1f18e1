Imports System.Collections.Concurrent
Imports System.Data
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Microsoft.Win32
Imports JK_Import_RO_ETSY

''' <summary>
''' Base of the tests: each runs on the one UI thread, on its own copy of the ERP stand-in's data
''' (CDN_BAZA), with no stored settings, in Polish culture, and on a new main form.
''' </summary>
Public MustInherit Class Wspolne
    Implements IDisposable

    Private Shared ReadOnly Kolejka As New BlockingCollection(Of Action)
    Private Shared ReadOnly Watek As Thread = Uruchom_Watek()

    Protected ReadOnly Katalog As String = Path.Combine(Path.GetTempPath(), "jkro_" & Guid.NewGuid.ToString("N"))
    Protected ReadOnly Baza As String = Path.Combine(Katalog, "Optima_Baza.xml")

    Public Const Naglowek As String = "Identyfikator zamówienia,Data sprzedaży,Typ płatności,Wysyłka zamówień,Rabat na wysyłkę,Nazwa wysyłki,Kupujący,Miejscowość wysyłki,Kod pocztowy wysyłki,Adres wysyłki 1,Adres wysyłki 2,Kraj wysyłki,SKU,Cena,Kwota rabatu,Liczba,Express,GRAWER_PEN_PRZOD"

    Private Shared Function Uruchom_Watek() As Thread
        Dim w As New Thread(Sub()
                                Thread.CurrentThread.CurrentCulture = New CultureInfo("pl-PL")
                                For Each akcja As Action In Kolejka.GetConsumingEnumerable()
                                    akcja()
                                Next
                            End Sub)
        w.SetApartmentState(ApartmentState.STA)
        w.IsBackground = True
        w.Start()
        Return w
    End Function

    ''' <summary>Runs the action on the UI thread and waits for it.</summary>
    Protected Shared Sub UI(akcja As Action)
        Dim blad As Exception = Nothing
        Using gotowe As New ManualResetEventSlim
            Kolejka.Add(Sub()
                            Try
                                akcja()
                            Catch ex As Exception
                                blad = ex
                            Finally
                                gotowe.Set()
                            End Try
                        End Sub)
            gotowe.Wait()
        End Using
        If blad IsNot Nothing Then ExceptionDispatchInfo.Capture(blad).Throw()
    End Sub

    ''' <summary>Pumps the UI thread's messages until the condition holds or the seconds run out.</summary>
    Protected Shared Function Czekaj(warunek As Func(Of Boolean), Optional sekundy As Integer = 10) As Boolean
        Dim koniec As Date = Now.AddSeconds(sekundy)
        While Not warunek() AndAlso Now < koniec
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return warunek()
    End Function

    Protected Sub New()
        Directory.CreateDirectory(Katalog)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Optima_Baza.xml"), Baza)
        Environment.SetEnvironmentVariable("CDN_BAZA", Baza)
        Registry.CurrentUser.DeleteSubKeyTree("Software\JK_Bibliotekax_4", False)
        UI(Sub() JK_Bibliotekax_4.Module_Form_Status._Form_Status?.Opis.Clear())
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        UI(Sub() JK_Import_RO_ETSY.My.MyProject.Forms.Form1 = Nothing)
        Directory.Delete(Katalog, True)
    End Sub

    ''' <summary>The main form as the program's start creates it (My.Forms.Form1).</summary>
    Protected Shared ReadOnly Property Forma As Form1
        Get
            Return JK_Import_RO_ETSY.My.MyProject.Forms.Form1
        End Get
    End Property

    Protected Shared Function Log() As String
        Return JK_Bibliotekax_4.Module_Form_Status._Form_Status.Opis.Text
    End Function

    Protected Shared Sub Ustaw(nazwa As String, wartosc As String)
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz(nazwa, wartosc)
    End Sub

    ''' <summary>A row under Naglowek: order number, SKU, price, discount, quantity and the rest.</summary>
    Protected Shared Function Wiersz(nr As String, sku As String, cena As String, rabat As String, ilosc As String,
                                     Optional wysylka As String = "0", Optional rabat_wysylki As String = "0",
                                     Optional kraj As String = "Poland", Optional express As String = "", Optional grawer As String = "") As String
        Return String.Join(",", {nr, "03/15/24", "online_cc", wysylka, rabat_wysylki, """Jan Kowalski""", "jkowal", "Kraków",
                                 "30-001", """Długa 1, m. 2""", "", kraj, sku, cena, rabat, ilosc, express, grawer})
    End Function

    Protected Function Zapisz_CSV(nazwa As String, ParamArray wiersze As String()) As String
        Dim plik As String = Path.Combine(Katalog, nazwa)
        File.WriteAllText(plik, String.Join(vbCrLf, wiersze) & vbCrLf, Text.Encoding.UTF8)
        Return plik
    End Function

    ''' <summary>Form1's own decoding of a file (the step behind the file dialog).</summary>
    Protected Shared Function Dekoduj(plik As String) As Boolean
        Return GetType(Form1).GetMethod("Wczytaj_plik_CSV_ETSY_dekoduj_dane", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Forma, {plik})
    End Function

    Protected Shared Function Dokumenty() As List(Of JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class)
        Return JK_Import_RO_ETSY.GenerujDokumenty_RO._Dokumenty_HA.Dokumenty_HA
    End Function

    ''' <summary>A table of the stand-in's data file as it is saved.</summary>
    Protected Function Tabela(nazwa As String) As DataTable
        Dim dane As New DataSet
        dane.ReadXml(Baza)
        Return If(dane.Tables(nazwa), New DataTable)
    End Function

End Class
