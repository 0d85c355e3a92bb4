Imports System.Net.Sockets

''' <summary>rclone serve webdav su 127.0.0.1, con Basic auth, sopra una cartella di prova.</summary>
Public Class ServerWebDav
    Implements IDisposable

    Public ReadOnly Cartella As String = Path.Combine(Radice, "cloud")
    ''' <summary>
    ''' Every test file gets this write time, so the dates from listing and download can be compared
    ''' exactly.
    ''' </summary>
    Public ReadOnly Modifica As New Date(2026, 11, 30, 10, 20, 30)
    Public ReadOnly Link As String
    Private ReadOnly rclone As Process

    Sub New()
        ' The three files are one at the root, one with a space in its name and one inside sub, so
        ' the tests cover spaces in names and recursion.
        For Each file In {"a.xml", "con spazio.xml", Path.Combine("sub", "b.xml")}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Cartella, file)))
            IO.File.WriteAllText(Path.Combine(Cartella, file), "contenuto di " & file)
            IO.File.SetLastWriteTime(Path.Combine(Cartella, file), Modifica)
        Next
        ' Binding to port 0 lets the system choose a free port, and the listener is stopped so
        ' that rclone can bind to that port.
        Dim libera = New TcpListener(Net.IPAddress.Loopback, 0)
        libera.Start()
        Dim porta = DirectCast(libera.LocalEndpoint, Net.IPEndPoint).Port
        libera.Stop()
        Link = $"http://127.0.0.1:{porta}/cloud"
        ' The user and password given to rclone are the credentials the tests pass to
        ' WebDavClient, so any other token receives a 401.
        rclone = Process.Start(New ProcessStartInfo("rclone", $"serve webdav --addr 127.0.0.1:{porta} --baseurl /cloud --user utente --pass token ""{Cartella}""") With {.UseShellExecute = False})
        ' This waits up to 100 tries of 100 ms, about ten seconds, for rclone to accept
        ' connections. If it never does, the loop ends without error.
        For tentativo = 1 To 100
            Try
                Using prova As New TcpClient("127.0.0.1", porta)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        rclone.Kill()
    End Sub
End Class

''' <summary>WebDavClient contro ServerWebDav.</summary>
Public Class WebDavClientTests
    Implements IClassFixture(Of ServerWebDav)

    Private ReadOnly server As ServerWebDav

    Sub New(server As ServerWebDav)
        Me.server = server
    End Sub

    ''' <summary>
    ''' Sorting the lines keeps the assertions independent of the order in which the server lists
    ''' entries.
    ''' </summary>
    Private Shared Function Righe(voci As List(Of VoceWebDav)) As String()
        Return voci.Select(Function(v) $"{v.Nome}|{v.PercorsoRelativo}|{v.IsCartella}").OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Sub Elenca_la_cartella_e_le_sottocartelle()
        Using dav As New WebDavClient(server.Link, "utente", "token")
            ' An empty path lists the root without recursion: sub appears as a folder, but b.xml
            ' does not. The recursive listing of "/" adds "sub/b.xml" with a forward slash.
            ' "\sub\", with backslashes, gives paths relative to sub.
            Dim voci = dav.ListaContenuto("")
            Assert.Equal({"a.xml|a.xml|False", "con spazio.xml|con spazio.xml|False", "sub|sub|True"}, Righe(voci))
            ' The listed modification time must equal the local time set on the file.
            Assert.Equal(server.Modifica, voci.First(Function(v) v.Nome = "a.xml").UltimaModifica.Value)
            Assert.Equal({"a.xml|a.xml|False", "b.xml|sub/b.xml|False", "con spazio.xml|con spazio.xml|False", "sub|sub|True"}, Righe(dav.ListaContenutoRicorsivo("/")))
            Assert.Equal({"b.xml|b.xml|False"}, Righe(dav.ListaContenuto("\sub\")))
        End Using
    End Sub

    <Fact>
    Sub Scarica_il_file_con_la_data_del_server()
        Dim locale = Path.Combine(Radice, "scaricato.xml")
        ' The link with a trailing slash must behave like the one without.
        Using dav As New WebDavClient(server.Link & "/", "utente", "token")
            ' The third argument becomes the local file's last write time. The later call without
            ' it checks that a name with a space is also downloaded.
            dav.DownloadFile("sub\b.xml", locale, server.Modifica)
            Assert.Equal("contenuto di sub/b.xml", File.ReadAllText(locale))
            Assert.Equal(server.Modifica, File.GetLastWriteTime(locale))
            dav.DownloadFile("con spazio.xml", locale)
            Assert.Equal("contenuto di con spazio.xml", File.ReadAllText(locale))
        End Using
    End Sub

    <Fact>
    Sub Un_token_sbagliato_da_401()
        Using dav As New WebDavClient(server.Link, "utente", "sbagliato")
            ' A 401 appears as an exception whose message gives the status code and reason, both
            ' for a listing and for a download.
            Assert.Equal("Impossibile leggere la cartella WebDAV 'sub' (401 Unauthorized).", Assert.ThrowsAny(Of Exception)(Function() dav.ListaContenuto("sub")).Message)
            Assert.Contains("(401 Unauthorized) per il file 'a.xml'", Assert.ThrowsAny(Of Exception)(Sub() dav.DownloadFile("a.xml", Path.Combine(Radice, "x.xml"))).Message)
        End Using
    End Sub

End Class
