Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports JK_Import_RO_ETSY

''' <summary>Job: the automat imports CSV files from an FTP server (here pyftpdlib on loopback).</summary>
Public Class AutomatTesty
    Inherits Wspolne

    ''' <summary>
    ''' Root folder that pyftpdlib serves. Its Wczytane subfolder is where the automat is expected
    ''' to archive the files it has imported.
    ''' </summary>
    Private ReadOnly Serwer_Katalog As String = Path.Combine(Katalog, "ftp")
    Private ReadOnly Lokalny As String = Path.Combine(Katalog, "lokalny")
    Private ReadOnly Port As Integer
    Private Serwer As Process
    ''' <summary>
    ''' Counts the automat's WykonajAkcje events. Jedna_Runda compares the count before and after to
    ''' know that one more action has run.
    ''' </summary>
    Private Rundy As Integer

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Serwer_Katalog, "Wczytane"))
        Directory.CreateDirectory(Lokalny)
        ' Binding to port 0 lets the system choose a free loopback port. The listener is stopped
        ' at once so that the FTP server can take that port.
        Dim wolny As New TcpListener(IPAddress.Loopback, 0)
        wolny.Start()
        Port = CType(wolny.LocalEndpoint, IPEndPoint).Port
        wolny.Stop()
        ' The address carries the chosen port. The user and password match the -u and -P arguments
        ' that Uruchom_Serwer passes to pyftpdlib.
        Ustaw("Adres FTP", "ftp://127.0.0.1:" & Port & "/")
        Ustaw("Użytkownik FTP", "etsy")
        Ustaw("Hasło FTP", "tajne")
        Ustaw("FTP Timeout (ms)", "10000")
        Ustaw("Katalog plików na dysku", Lokalny)
        ' With 5 days, the first test expects stary.csv (dated 2024-03-15) to be removed from
        ' Wczytane and mlody.csv (written just now) to stay.
        Ustaw("Kasuj zaimportowane pliki starsze niż ilość dni:", "5")
        Ustaw("Dodatkowe atrybuty (rozdzielone średnikiem)", "Express")
        Ustaw("Dodatkowe atrybuty pozycji (rozdzielone średnikiem)", "GRAWER_PEN_PRZOD")
    End Sub

    Private Sub Uruchom_Serwer()
        ' The -w flag grants write access, which the test needs because it expects files moved
        ' into Wczytane and deleted from the root. Stderr is redirected and read asynchronously so
        ' the server's log output has somewhere to go.
        Serwer = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -w -u etsy -P tajne -d " & Serwer_Katalog) With {
                               .UseShellExecute = False, .RedirectStandardError = True})
        Serwer.BeginErrorReadLine()
        ' Polls with a plain TCP connect until the server accepts, so the automat never starts
        ' against a port that is not yet listening. Czekaj's default limit of 10 seconds applies.
        Assert.True(Czekaj(Function()
                               Try
                                   Using klient As New TcpClient("127.0.0.1", Port)
                                       Return True
                                   End Using
                               Catch ex As SocketException
                                   Return False
                               End Try
                           End Function))
    End Sub

    Public Overrides Sub Dispose()
        ' The HasExited check matters because the second test kills the server itself before
        ' Dispose runs.
        If Serwer IsNot Nothing AndAlso Not Serwer.HasExited Then Serwer.Kill()
        MyBase.Dispose()
    End Sub

    ''' <summary>Shows the form, switches the automat on at one second and waits for its next action.</summary>
    Private Sub Jedna_Runda()
        ' Czekaj runs on this same UI thread and pumps messages with Application.DoEvents, which
        ' lets the automat's timer fire while the test waits.
        UI(Sub()
               ' The handler and the one-second interval are set only on the first round. A later
               ' round reuses the running automat, and adding the handler again would count each
               ' action twice.
               If Not Forma.Visible Then
                   Forma.Show()
                   AddHandler Forma.JK_Automat1.WykonajAkcje, Sub() Rundy += 1
                   Forma.JK_Automat1.NumericUpDown_Interwal.Value = 1
                   Forma.JK_Automat1.CheckBox_Wlacz.Checked = True
               End If
               Dim przed As Integer = Rundy
               Assert.True(Czekaj(Function() Rundy > przed, 60))
               ' The automat must still report itself switched on after the round. The second test
               ' relies on this once the server is gone.
               Assert.StartsWith("automat włączony", Forma.JK_Automat1.Label_Stan.Text)
           End Sub)
    End Sub

    <Fact>
    Public Sub Automat_importuje_pliki_z_FTP_i_archiwizuje_je()
        ' Two orders of one row each. a.csv sits in the server's root and is expected to end up in
        ' Wczytane.
        File.WriteAllText(Path.Combine(Serwer_Katalog, "a.csv"), String.Join(vbCrLf, Naglowek,
                          Wiersz("1001", "PEN-16", "30.00", "3.00", "1"), Wiersz("1002", "PUD-01", "20.00", "0", "1")) & vbCrLf)
        Dim stary As String = Path.Combine(Serwer_Katalog, "Wczytane", "stary.csv")
        File.WriteAllText(stary, "x")
        File.SetLastWriteTime(stary, New Date(2024, 3, 15))
        File.WriteAllText(Path.Combine(Serwer_Katalog, "Wczytane", "mlody.csv"), "x")
        Uruchom_Serwer()

        Jedna_Runda()
        ' Both orders were saved, in file order.
        Assert.Equal({"1001", "1002"}, Tabela("Dokumenty").Select().Select(Function(r) r("TrN_NumerObcy").ToString))
        Assert.True(File.Exists(Path.Combine(Lokalny, "a.csv")))
        ' After the round, a.csv has been archived next to mlody.csv, and stary.csv has been
        ' removed as older than 5 days.
        Assert.Equal({"a.csv", "mlody.csv"}, Directory.GetFiles(Path.Combine(Serwer_Katalog, "Wczytane")).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(p) p))
        Assert.False(File.Exists(Path.Combine(Serwer_Katalog, "a.csv")))
    End Sub

    <Fact>
    Public Sub Pusty_plik_zostaje_a_brak_serwera_nie_zatrzymuje_automatu()
        ' A file of whitespace only is expected to stay in the root and not be archived.
        File.WriteAllText(Path.Combine(Serwer_Katalog, "pusty.csv"), "  ")
        Uruchom_Serwer()
        Jedna_Runda()
        Assert.True(File.Exists(Path.Combine(Serwer_Katalog, "pusty.csv")))
        Assert.Empty(Directory.GetFiles(Path.Combine(Serwer_Katalog, "Wczytane")))

        ' WaitForExit makes sure the port is closed before the next round. That round must still
        ' finish, and the automat must stay on, as Jedna_Runda checks.
        Serwer.Kill()
        Serwer.WaitForExit()
        Jedna_Runda()
        ' Neither the empty file nor the round without a server saved a document.
        Assert.Empty(Tabela("Dokumenty").Rows)
    End Sub

End Class
