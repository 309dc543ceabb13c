Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Takes the fiscal printer's part on 127.0.0.1: keeps what every connection sends, one string a
''' connection, and answers ENQ with the status byte set in Stan.
''' </summary>
Public Class Drukarka
    Implements IDisposable
    Public ReadOnly Ramki As New List(Of String)
    Public Stan As Byte = &H68
    Private ReadOnly sluchacz As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        sluchacz.Start()
        sluchacz.BeginAcceptTcpClient(AddressOf Przyjmij, Nothing)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(sluchacz.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Przyjmij(ByVal wynik As IAsyncResult)
        Dim klient As TcpClient
        Try
            klient = sluchacz.EndAcceptTcpClient(wynik)
            sluchacz.BeginAcceptTcpClient(AddressOf Przyjmij, Nothing)
        Catch
            Return
        End Try
        Using klient
            Dim strumien As NetworkStream = klient.GetStream()
            Dim bufor(4095) As Byte, dane As New Text.StringBuilder, n As Integer
            Do
                n = strumien.Read(bufor, 0, bufor.Length)
                dane.Append(Text.Encoding.GetEncoding(28591).GetString(bufor, 0, n))
                If dane.ToString() = Chr(5) Then strumien.Write({Stan}, 0, 1)
            Loop While n > 0
            SyncLock Ramki
                Ramki.Add(dane.ToString())
            End SyncLock
        End Using
    End Sub

    Public Function Kopia() As List(Of String)
        SyncLock Ramki
            Return New List(Of String)(Ramki)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        sluchacz.Stop()
    End Sub
End Class

''' <summary>
''' Starts the program's main window as the program does, in the folder it runs from (under the test
''' host that is Application.StartupPath), with the settings shipped in src/ and a printer in the test.
''' </summary>
Public Module Pomocnik
    Private ReadOnly Zrodlo As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Runs test on a window started in mode tryb ("df_txt", "paragony" or "") after przed, then
    ''' stops its polling loop and closes it.
    ''' </summary>
    Public Sub W_oknie(ByVal tryb As String, ByVal test As Action(Of glowna, Drukarka), Optional ByVal przed As Action = Nothing)
        Using drukarka As New Drukarka
            Przygotuj(tryb, drukarka)
            If przed IsNot Nothing Then przed()
            Dim okno As New glowna
            Try
                okno.Show()
                Assert.True(Czekaj(Function() okno.Label10.Text <> ""), "the window did not start")
                test(okno, drukarka)
            Finally
                okno.zastopuj_petle = True
                Czekaj(Function() Not okno.BackgroundWorker1.IsBusy)
                okno.Close()
                okno.Dispose()
            End Try
        End Using
    End Sub

    Private Sub Przygotuj(ByVal tryb As String, ByVal drukarka As Drukarka)
        Environment.CurrentDirectory = Application.StartupPath
        For Each katalog As String In {"df_txt", "paragony"}
            If IO.Directory.Exists(katalog) Then IO.Directory.Delete(katalog, True)
        Next
        For Each plik As String In {"multi_sd.dll", "SD_NIP.TXT"}
            IO.File.Delete(plik)
        Next
        If tryb = "df_txt" Then IO.Directory.CreateDirectory("df_txt")
        If tryb = "paragony" Then IO.File.WriteAllText("multi_sd.dll", "")
        IO.File.Copy(IO.Path.Combine(Zrodlo, "config.ini"), "config.ini", True)
        IO.File.Copy(IO.Path.Combine(Zrodlo, "param.ini"), "param.ini", True)
        Ustaw("fiskalna_port", drukarka.Port)
    End Sub

    ''' <summary>Sets a key of param.ini.</summary>
    Public Sub Ustaw(ByVal klucz As String, ByVal wartosc As String)
        IO.File.WriteAllText("param.ini", Regex.Replace(IO.File.ReadAllText("param.ini"), "(?m)^" & klucz & "=.*$", klucz & "=" & wartosc))
    End Sub

    ''' <summary>Lets the window work until warunek holds; False after 15 seconds.</summary>
    Public Function Czekaj(ByVal warunek As Func(Of Boolean)) As Boolean
        Dim koniec As Date = Now.AddSeconds(15)
        Do Until warunek()
            If Now > koniec Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>The frame without its checksum and its end, once the checksum is found right.</summary>
    Public Function Tresc(ByVal ramka As String) As String
        Dim posnet As Boolean = ramka.StartsWith(Chr(2))
        Dim wynik As String = ramka.Substring(0, ramka.Length - If(posnet, 5, 4))
        Assert.Equal(If(posnet, drukarka_fiskalna.Checksum_posnet(wynik) & Chr(3), drukarka_fiskalna.Checksum(wynik) & Chr(27) & "\"), ramka.Substring(wynik.Length))
        Return wynik
    End Function

    ''' <summary>Waits until the printer has taken n connections and returns what they sent.</summary>
    Public Function Ramki(ByVal drukarka As Drukarka, ByVal n As Integer) As List(Of String)
        Assert.True(Czekaj(Function() drukarka.Kopia().Count >= n), "the printer got " & drukarka.Kopia().Count & " of " & n)
        Return drukarka.Kopia()
    End Function

    ''' <summary>A line of spaces with each text put at its 1-based column: kolumna, tekst, kolumna, tekst ...</summary>
    Public Function Linia(ParamArray pola() As Object) As String
        Dim wynik As New Text.StringBuilder(New String(" "c, 230))
        For k As Integer = 0 To pola.Length - 1 Step 2
            wynik.Remove(pola(k) - 1, Len(pola(k + 1))).Insert(pola(k) - 1, pola(k + 1))
        Next
        Return wynik.ToString().TrimEnd()
    End Function
End Module
