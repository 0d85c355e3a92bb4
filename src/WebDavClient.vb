' Wraps an HttpClient that carries Basic credentials and a base URL, and uses it to list and
' download resources on a WebDAV server. ListaContenuto and ListaContenutoRicorsivo both go
' through EseguiPropfind, which sends a PROPFIND asking for resource type and last-modified date.
' EstraiVoci then turns each response element into a VoceWebDav whose path is relative to the
' requested folder. DownloadFile streams a GET body to a local file and can stamp it with the
' remote modification time. Each call blocks on the async HttpClient methods, and Dispose releases
' the client the instance owns.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

''' <summary>Singola voce restituita dalla lettura di un elemento WebDAV.</summary>
Public Class VoceWebDav
    Public Property Nome As String
    ''' <summary>
    ''' Uses forward slashes and has no leading slash. In a recursive listing it can include
    ''' subfolders, such as "sub/x.xml".
    ''' </summary>
    Public Property PercorsoRelativo As String
    Public Property IsCartella As Boolean
    ''' <summary>
    ''' Stays Nothing when the response lacks getlastmodified or its text does not parse.
    ''' </summary>
    Public Property UltimaModifica As Date?
End Class

''' <summary>
''' Client WebDAV minimale per leggere la cartella di registri e messaggi
''' SBG e AGG usando i metodi GET e PROPFIND e le credenziali indicate
''' nell'associazione societa'.
''' L'autenticazione avviene con la tecnica BASIC, utente e token in base64.
''' </summary>
Public Class WebDavClient
    Implements IDisposable

    Private ReadOnly client As HttpClient
    Private ReadOnly baseUri As Uri

    Public Sub New(baseUrl As String, utente As String, token As String)
        Dim urlNormalizzata = baseUrl.Trim
        If Not urlNormalizzata.EndsWith("/") Then urlNormalizzata &= "/"
        baseUri = New Uri(urlNormalizzata)

        client = New HttpClient With {.Timeout = TimeSpan.FromMinutes(10)}
        ' The Basic credential is the base64 of the UTF-8 bytes of "user:token".
        Dim intestazione = Convert.ToBase64String(Encoding.UTF8.GetBytes(utente & ":" & token))
        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", intestazione)
    End Sub

    ' Compone la URL (assoluta) della risorsa indicata con percorso relativo all'indirizzo base.
    Private Function CombinaUrl(percorsoRelativo As String) As Uri
        ' Empty segments are dropped and each segment is escaped on its own, so "\reg\\a b.csv"
        ' becomes "reg/a%20b.csv". With no leading slash, the result resolves under the base path
        ' rather than the host root, and any trailing slash is lost.
        Dim segmenti = percorsoRelativo.Replace("\", "/").Split("/"c).
            Where(Function(s) s <> "").Select(Function(s) Uri.EscapeDataString(s))
        Return New Uri(baseUri, String.Join("/", segmenti))
    End Function

    ''' <summary>Restituisce le voci contenute direttamente nella cartella indicata.</summary>
    Public Function ListaContenuto(percorsoRelativo As String) As List(Of VoceWebDav)
        Return EseguiPropfind(percorsoRelativo, depth:="1")
    End Function

    ''' <summary>Restituisce tutte le voci contenute nella cartella e sottocartelle.</summary>
    Public Function ListaContenutoRicorsivo(percorsoRelativo As String) As List(Of VoceWebDav)
        Return EseguiPropfind(percorsoRelativo, depth:="infinity")
    End Function

    Private Function EseguiPropfind(percorsoRelativo As String, depth As String) As List(Of VoceWebDav)
        Dim percorso = percorsoRelativo.Replace("\", "/").Trim("/"c)
        ' The trailing slash is added back so the request targets the collection itself. An empty
        ' path targets the base URL.
        Dim uriCartella = CombinaUrl(If(percorso = "", "", percorso & "/"))

        Dim corpoRichiesta = "<?xml version=""1.0"" encoding=""utf-8"" ?>" &
            "<d:propfind xmlns:d=""DAV:""><d:prop><d:resourcetype/><d:getlastmodified/></d:prop></d:propfind>"
        Using richiesta = New HttpRequestMessage(New HttpMethod("PROPFIND"), uriCartella)
            richiesta.Headers.Add("Depth", depth)
            richiesta.Content = New StringContent(corpoRichiesta, Encoding.UTF8, "application/xml")
            Using risposta = client.SendAsync(richiesta).ConfigureAwait(False).GetAwaiter().GetResult()
                ' A 207 Multi-Status reply counts as success. Any other non-2xx status throws with
                ' its number and name, e.g. "(404 NotFound)".
                If Not risposta.IsSuccessStatusCode Then
                    Throw New Exception($"Impossibile leggere la cartella WebDAV '{percorsoRelativo}' ({CInt(risposta.StatusCode)} {risposta.StatusCode}).")
                End If
                Dim xml = risposta.Content.ReadAsStringAsync().ConfigureAwait(False).GetAwaiter().GetResult()
                Return EstraiVoci(xml, uriCartella)
            End Using
        End Using
    End Function

    Private Function EstraiVoci(xml As String, uriCartella As Uri) As List(Of VoceWebDav)
        Dim voci = New List(Of VoceWebDav)
        Dim documento = XDocument.Parse(xml)
        ' The folder is decoded and trimmed the same way as each href below, so the two compare as
        ' plain strings.
        Dim cartella = Uri.UnescapeDataString(uriCartella.AbsolutePath).TrimEnd("/"c)

        For Each response In documento.Descendants().Where(Function(e) e.Name.LocalName = "response")
            Dim href = response.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "href")
            If href Is Nothing Then Continue For
            ' Resolving against the folder URL accepts both absolute and server-relative hrefs.
            ' After decoding and trimming, the folder's own entry equals cartella and is skipped.
            Dim risorsa = Uri.UnescapeDataString(New Uri(uriCartella, href.Value).AbsolutePath).TrimEnd("/"c)
            If risorsa = cartella Then Continue For

            Dim isCartella = response.Descendants().Any(Function(e) e.Name.LocalName = "collection")
            Dim nome = risorsa.Substring(risorsa.LastIndexOf("/"c) + 1)
            ' The folder prefix is cut off, so cartella "/dav/reg" and risorsa
            ' "/dav/reg/sub/x.xml" give "sub/x.xml".
            Dim relativo = risorsa.Substring(cartella.Length).TrimStart("/"c)
            Dim modifica As Date? = Nothing
            Dim dataModifica = response.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "getlastmodified")
            Dim dataParsata As Date
            ' The HTTP date is read with the invariant culture. A value carrying the GMT
            ' designator comes back converted to local time, which is the form
            ' File.SetLastWriteTime expects.
            If dataModifica IsNot Nothing AndAlso Date.TryParse(dataModifica.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, dataParsata) Then
                modifica = dataParsata
            End If

            voci.Add(New VoceWebDav With {
                .Nome = nome,
                .PercorsoRelativo = relativo,
                .IsCartella = isCartella,
                .UltimaModifica = modifica
            })
        Next
        Return voci
    End Function

    ''' <summary>Scarica il file indicato dalla cartella WebDAV nel percorso locale indicato.</summary>
    Public Sub DownloadFile(percorsoRelativoRemoto As String, percorsoLocale As String, Optional ultimaModificaRemota As Date? = Nothing)
        Dim indirizzo = CombinaUrl(percorsoRelativoRemoto)
        ' ResponseHeadersRead returns as soon as the headers arrive, so the body is copied to disk
        ' as a stream instead of being buffered whole in memory.
        Using risposta = client.GetAsync(indirizzo, HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(False).GetAwaiter().GetResult()
            If Not risposta.IsSuccessStatusCode Then
                Throw New Exception($"Download WebDAV fallito ({CInt(risposta.StatusCode)} {risposta.StatusCode}) per il file '{percorsoRelativoRemoto}'.")
            End If
            Using flusso = risposta.Content.ReadAsStreamAsync().ConfigureAwait(False).GetAwaiter().GetResult()
                ' FileMode.Create overwrites any existing local file.
                Using destinazione = New FileStream(percorsoLocale, FileMode.Create, FileAccess.Write)
                    flusso.CopyTo(destinazione)
                End Using
            End Using
        End Using
        ' Allinea la data di ultima modifica al server: serve per il confronto
        ' tra versioni nella strategia con prevalenza della versione piu' recente.
        If ultimaModificaRemota.HasValue Then File.SetLastWriteTime(percorsoLocale, ultimaModificaRemota.Value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        client.Dispose()
    End Sub

End Class
