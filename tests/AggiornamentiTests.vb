Imports System.Security.Cryptography

''' <summary>Serve su 127.0.0.1:8751 (la CartellaDownload di App.config) i file di Cartella.</summary>
Public Class ServerDownload
    Implements IDisposable

    Public ReadOnly Cartella As String = Path.Combine(Radice, "server")
    Private ReadOnly ascolto As New Net.HttpListener

    Sub New()
        Directory.CreateDirectory(Path.Combine(Cartella, "download"))
        ascolto.Prefixes.Add("http://127.0.0.1:8751/")
        ascolto.Start()
        ' The loop runs on a pool thread and serves one request at a time: the URL path without
        ' its leading slash is joined to Cartella, so "/download/p.msi" maps to
        ' Cartella\download\p.msi, and a missing file gets an empty 404.
        Task.Run(
            Sub()
                While ascolto.IsListening
                    ' GetContext blocks until a request arrives, so the loop checks IsListening
                    ' only between requests.
                    Dim richiesta = ascolto.GetContext()
                    Dim file = Path.Combine(Cartella, richiesta.Request.Url.AbsolutePath.TrimStart("/"c))
                    If IO.File.Exists(file) Then
                        Dim dati = IO.File.ReadAllBytes(file)
                        richiesta.Response.OutputStream.Write(dati, 0, dati.Length)
                    Else
                        richiesta.Response.StatusCode = 404
                    End If
                    ' Closing the response is what sends it, together with its status and body, to
                    ' the waiting client.
                    richiesta.Response.Close()
                End While
            End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ascolto.Close()
    End Sub
End Class

''' <summary>Verifica e scaricamento degli aggiornamenti contro ServerDownload.</summary>
Public Class AggiornamentiTests
    Implements IClassFixture(Of ServerDownload)

    ''' <summary>
    ''' This must match the prefix that ServerDownload serves plus "download/"; the cases below use
    ''' "download2/" and "altro/" to fall outside it.
    ''' </summary>
    Const Cartella As String = "http://127.0.0.1:8751/download/"
    Private ReadOnly server As ServerDownload
    ''' <summary>
    ''' This is the folder where ScaricaEVerificaAsync leaves the package. Each attempt deletes it
    ''' first, so a file left by an earlier attempt cannot satisfy the checks on its contents.
    ''' </summary>
    Private ReadOnly scaricati As String = Path.Combine(Path.GetTempPath(), "Gestione_Allocazioni_aggiornamento")

    Sub New(server As ServerDownload)
        Me.server = server
    End Sub

    ''' <summary>
    ''' The file is overwritten, so each test publishes its own latest.json and does not depend on
    ''' the order in which tests run.
    ''' </summary>
    Private Sub Pubblica(nome As String, contenuto As String)
        File.WriteAllText(Path.Combine(server.Cartella, "download", nome), contenuto)
    End Sub

    ''' <summary>
    ''' The result is the running version shifted by passi major steps, with the revision dropped.
    ''' With 1.4.2, passi 1 gives "2.4.2", 0 gives "1.4.2" and -1 gives "0.4.2". For -1 the major
    ''' must be at least 1, because Version rejects negative parts.
    ''' </summary>
    Private Shared Function Versione(passi As Integer) As String
        Dim v = Aggiornamenti.VersioneCorrente()
        Return New Version(v.Major + passi, v.Minor, v.Build).ToString()
    End Function

    <Fact>
    Sub VerificaAsync_offre_solo_una_versione_piu_recente()
        ' The keys map to InfoAggiornamento as follows: version to Versione, date to Data, url to
        ' Url, sha256 to Sha256, size to Dimensione, and notes to Novita. Size is published as the
        ' string "12" and must come back as the number 12.
        Pubblica("latest.json", $"{{""version"":""{Versione(1)}"",""date"":""2026-12-01"",""url"":""{Cartella}p.msi"",""sha256"":""AB"",""size"":""12"",""notes"":[""uno"",""due""]}}")
        Dim info = Aggiornamenti.VerificaAsync(TimeSpan.FromSeconds(10)).Result
        Assert.Equal({Versione(1), "2026-12-01", Cartella & "p.msi", "AB"}, {info.Versione, info.Data, info.Url, info.Sha256})
        Assert.Equal(12, info.Dimensione)
        Assert.Equal({"uno", "due"}, info.Novita)
        ' A version equal to the running one, or one major step lower, must give Nothing, so only
        ' a strictly higher version is offered. These entries carry only version and url.
        For Each passi In {0, -1}
            Pubblica("latest.json", $"{{""version"":""{Versione(passi)}"",""url"":""{Cartella}p.msi""}}")
            Assert.Null(Aggiornamenti.VerificaAsync(TimeSpan.FromSeconds(10)).Result)
        Next
    End Sub

    ''' <summary>
    ''' The three cases are an array instead of an object, a version that does not parse, and a URL
    ''' outside "download/". Each must give an InvalidDataException with exactly the given message.
    ''' </summary>
    <Theory>
    <InlineData("[""9.9.9""]", "latest.json non valido")>
    <InlineData("{""version"":""9.x"",""url"":""" & Cartella & "p.msi""}", "versione '9.x' non valida")>
    <InlineData("{""version"":""9.9.9"",""url"":""http://127.0.0.1:8751/download2/p.msi""}", "indirizzo di download non ammesso")>
    Sub VerificaAsync_rifiuta_un_latest_json_malformato(json As String, motivo As String)
        Pubblica("latest.json", json)
        ' Result wraps the failure in an AggregateException. The check therefore unwraps
        ' InnerException, and IsType requires exactly InvalidDataException, not a subclass of it.
        Dim errore = Assert.Throws(Of AggregateException)(Function() Aggiornamenti.VerificaAsync(TimeSpan.FromSeconds(10)).Result)
        Assert.Equal(motivo, Assert.IsType(Of InvalidDataException)(errore.InnerException).Message)
    End Sub

    <Fact>
    Sub ScaricaEVerificaAsync_scarta_indirizzo_dimensione_e_impronta_sbagliati()
        Pubblica("p.msi", "pacchetto")
        ' The expected digest is the lowercase hex, without dashes, of the 9 UTF-8 bytes of
        ' "pacchetto", which is the file just published.
        Dim impronta = BitConverter.ToString(SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("pacchetto"))).Replace("-", "").ToLowerInvariant()
        ' ThrowsAny accepts whatever the task throws, and InnerException takes the real failure
        ' out of the AggregateException raised by Result.
        Dim prova = Function(url As String, dimensione As Long, sha As String) As Exception
                        If Directory.Exists(scaricati) Then Directory.Delete(scaricati, True)
                        Dim info = New InfoAggiornamento With {.Url = url, .Dimensione = dimensione, .Sha256 = sha}
                        Return Assert.ThrowsAny(Of Exception)(Function() Aggiornamenti.ScaricaEVerificaAsync(info).Result).InnerException
                    End Function
        Dim errore = prova("http://127.0.0.1:8751/altro/p.msi", 9, impronta)
        Assert.Equal("indirizzo di download non ammesso", Assert.IsType(Of InvalidDataException)(errore).Message)
        ' The served file is 9 bytes, so declaring 10 fails the size check, and the message gives
        ' the actual size before the declared one.
        errore = prova(Cartella & "p.msi", 10, impronta)
        Assert.Equal("Aggiornamento scartato: dimensione 9 byte invece di 10.", Assert.IsType(Of InvalidDataException)(errore).Message)
        ' A package rejected for its size must not be left in the download folder.
        Assert.False(File.Exists(Path.Combine(scaricati, "p.msi")))
        ' The size matches here, so this attempt reaches the digest comparison with an altered
        ' digest, and the file must again be removed.
        errore = prova(Cartella & "p.msi", 9, impronta.Replace("a", "b"))
        Assert.Equal("Aggiornamento scartato: impronta SHA-256 diversa da quella pubblicata.", Assert.IsType(Of InvalidDataException)(errore).Message)
        Assert.False(File.Exists(Path.Combine(scaricati, "p.msi")))
        ' Dimensione e impronta giuste, anche senza dimensione pubblicata: si arriva alla firma, che
        ' WINTRUST.dll verifica solo su Windows.
        errore = prova(Cartella & "p.msi", 0, impronta)
        ' A DllNotFoundException shows that size and digest were both accepted and the signature
        ' step was reached. A size of 0 means no size is enforced.
        Assert.IsType(Of DllNotFoundException)(errore)
        ' When the failure comes from the signature step, the downloaded package is still on disk
        ' with its served contents.
        Assert.Equal("pacchetto", File.ReadAllText(Path.Combine(scaricati, "p.msi")))
    End Sub

End Class
