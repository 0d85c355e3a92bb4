Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Contenuto di latest.json: la versione pubblicata e il pacchetto che la
''' installa.
''' </summary>
Public Class InfoAggiornamento
    Public Property Versione As String = ""
    Public Property Data As String = ""
    Public Property Url As String = ""
    Public Property Sha256 As String = ""
    Public Property Dimensione As Long
    Public Property Novita As New List(Of String)
End Class

''' <summary>
''' Verifica, scaricamento e installazione degli aggiornamenti del
''' programma. Il pacchetto scaricato viene accettato solo se indirizzo,
''' dimensione, impronta SHA-256 e firma digitale tornano.
''' </summary>
Public Module Aggiornamenti
    ' Editore atteso nella firma digitale del pacchetto di aggiornamento.
    Private Const Editore As String = "EDITORE ESEMPIO"
    ' La cartella di download dell'editore (CartellaDownload in App.config), scritta prima di
    ' UrlLatest che la usa.
    Private ReadOnly PrefissoAmmesso As String = ConfigurationManager.AppSettings("CartellaDownload")
    ' latest.json viene letto dal server senza usarne copie in cache.
    Public ReadOnly UrlLatest As String = PrefissoAmmesso & "latest.json"
    ' WINTRUST_ACTION_GENERIC_VERIFY_V2: criterio standard di validazione
    ' della firma Authenticode.
    Private ReadOnly GenericVerifyV2 As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")

    ' WINTRUST.dll: la libreria di Windows che verifica le firme digitali.
    ' La richiamiamo per controllare quella del pacchetto appena scaricato,
    ' prima di passarlo all'installatore.
    <DllImport("wintrust.dll", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Function WinVerifyTrust(hwnd As IntPtr,
                                    <MarshalAs(UnmanagedType.LPStruct)> pgActionID As Guid,
                                    pWVTData As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' La versione di questo programma.
    ''' </summary>
    ''' <returns>MAJOR.MINOR.BUILD dall'AssemblyVersion.</returns>
    Public Function VersioneCorrente() As Version
        Dim v = My.Application.Info.Version
        Return New Version(v.Major, v.Minor, Math.Max(v.Build, 0))
    End Function

    ''' <summary>La catena si ferma alla prima verifica che non torna.</summary>
    Private Sub Scarta(percorso As String, motivo As String)
        Try
            File.Delete(percorso)
        Catch exIo As IOException
        End Try

        ' The throw always runs, even when the delete fails, so a caller never gets past a failed
        ' check.
        Throw New InvalidDataException($"Aggiornamento scartato: {motivo}.")
    End Sub

    ''' <summary>
    ''' Verifica la firma digitale del file.
    ''' </summary>
    ''' <returns>Nothing se il file è firmato dall'editore atteso con un certificato emesso da Microsoft, altrimenti il motivo.</returns>
    Public Function VerificaFirma(file As String) As String
        Dim esito = WinVerifyTrustFile(file)
        If esito <> 0 Then
            Return $"firma digitale non valida (codice 0x{esito:X8})"
        End If

        ' The certificate is read only after WinVerifyTrust returned 0 for the same file.
        Using certificato = New X509Certificate2(X509Certificate.CreateFromSignedFile(file))
            Dim nomeEditore = certificato.GetNameInfo(X509NameType.SimpleName, False)
            ' This is an ordinal, case-sensitive comparison with the subject's simple name.
            If Not String.Equals(nomeEditore, Editore, StringComparison.Ordinal) Then
                Return $"editore '{nomeEditore}' invece di '{Editore}'"
            End If

            If Not certificato.Issuer.Contains("Microsoft") Then
                Return $"certificato emesso da '{certificato.Issuer}'"
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Lancia l'installazione della versione scaricata e poi riapre il
    ''' programma aggiornato. msiexec non puo sostituire i file del programma
    ''' mentre e in esecuzione: lo script avviato qui aspetta che questo
    ''' programma termini e solo allora installa. L'esito - anche un riavvio
    ''' chiesto da msiexec o la mancata installazione per permessi
    ''' insufficienti - va nel registro.
    ''' </summary>
    ''' <param name="msi">Il pacchetto MSI appena scaricato e verificato,</param>
    ''' <param name="versione">la versione che verra installata, per il registro.</param>
    Public Sub AvviaInstallazione(msi As String, versione As String)
        Dim app = Application.ExecutablePath
        ' The script adds exactly one trailing backslash to this folder before passing it as
        ' TARGETDIR.
        Dim dir = Path.GetDirectoryName(app)
        Dim log = Path.Combine(Path.GetDirectoryName(msi), "aggiornamento.log")
        Dim ps = Path.Combine(Path.GetDirectoryName(msi), "installa_aggiornamento.ps1")

        ' UTF8Encoding(True): con byte order mark, cosi PowerShell legge lo
        ' script come UTF-8.
        File.WriteAllText(ps,
                          "param([int]$WaitPid, [string]$Msi, [string]$App, [string]$Dir, [string]$Log, [string]$Version)
function Write-Log($m) { Add-Content -Path $Log -Value (""{0:yyyy-MM-dd HH:mm:ss} {1}"" -f (Get-Date), $m) -Encoding UTF8 }
try { Wait-Process -Id $WaitPid -Timeout 60 -ErrorAction SilentlyContinue } catch { }
Write-Log ""Installazione della versione $Version avviata: $Msi""
$dirArg = $Dir.TrimEnd('\') + '\'
try {
    $p = Start-Process msiexec.exe -ArgumentList ""/i `""$Msi`"" /passive /norestart TARGETDIR=`""$dirArg`"""" -Wait -PassThru
    $code = $p.ExitCode
} catch { $code = 1603 }
switch ($code) {
    0 { Write-Log ""Versione $Version installata correttamente"" }
    3010 { Write-Log ""Versione $Version installata: Windows chiede un riavvio del PC"" }
    1602 { Write-Log ""Installazione annullata dall'utente"" }
    1625 { Write-Log ""Installazione bloccata dai criteri di Windows (servono i diritti di amministratore)"" }
    default { Write-Log ""Installazione non riuscita (codice $code)"" }
}
Start-Process $App
",
                          New UTF8Encoding(True))

        ' The current process id is passed so the script waits up to 60 seconds for it to exit, so
        ' the caller should close the program right after this call. Paths are quoted, but
        ' versione is not, so a value with spaces would split into separate arguments.
        Dim psi = New ProcessStartInfo("powershell.exe",
                                       $"-NoProfile -ExecutionPolicy Bypass -WindowStyle Hidden -File ""{ps}"" -WaitPid {Process.GetCurrentProcess().Id} -Msi ""{msi}"" -App ""{app}"" -Dir ""{dir}"" -Log ""{log}"" -Version {versione}")
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        Process.Start(psi)
    End Sub

    ' Interpella WINTRUST.dll sul file: restituisce 0 se la firma e a posto.
    Private Function WinVerifyTrustFile(file As String) As Integer
        ' WinVerifyTrust reads cbStruct to recognise the structure's layout, so it must hold the
        ' marshalled size.
        Dim fileInfo As New WinTrustFileInfo With {
            .cbStruct = CUInt(Marshal.SizeOf(GetType(WinTrustFileInfo))),
            .pcwszFilePath = file
        }

        ' These are unmanaged blocks, released in the Finally on every path, including exceptions.
        Dim fileInfoPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WinTrustFileInfo)))
        Dim trustDataPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WinTrustData)))
        Try
            ' fDeleteOld is False because a freshly allocated block holds nothing to release.
            Marshal.StructureToPtr(fileInfo, fileInfoPtr, False)

            ' WTD_UI_NONE (2): nessuna finestra per l'utente; WTD_STATEACTION_VERIFY (1).
            Marshal.StructureToPtr(New WinTrustData With {
                                   .cbStruct = CUInt(Marshal.SizeOf(GetType(WinTrustData))),
                                   .dwUIChoice = 2,
                                   .fdwRevocationChecks = 0,
                                   .dwUnionChoice = 1,
                                   .pFile = fileInfoPtr,
                                   .dwStateAction = 1
                                   }, trustDataPtr, False)

            ' This result is kept. The closing call below only frees state, and its return value
            ' is ignored.
            Dim esito = WinVerifyTrust(IntPtr.Zero, GenericVerifyV2, trustDataPtr)

            ' WTD_STATEACTION_CLOSE (2): libera lo stato della verifica.
            Dim trustData = Marshal.PtrToStructure(Of WinTrustData)(trustDataPtr)
            trustData.dwStateAction = 2
            Marshal.StructureToPtr(trustData, trustDataPtr, True)
            WinVerifyTrust(IntPtr.Zero, GenericVerifyV2, trustDataPtr)

            Return esito
        Finally
            ' DestroyStructure frees the unmanaged copy of the path string made by StructureToPtr.
            ' FreeHGlobal alone would not.
            Marshal.DestroyStructure(fileInfoPtr, GetType(WinTrustFileInfo))
            Marshal.FreeHGlobal(trustDataPtr)
            Marshal.FreeHGlobal(fileInfoPtr)
        End Try
    End Function

    ''' <summary>
    ''' Scarica latest.json e dice se c'è qualcosa di più recente di questo
    ''' programma. Vengono controllati la struttura del contenuto letto, il
    ''' numero di versione e l'indirizzo di download.
    ''' </summary>
    ''' <returns>Le informazioni della nuova versione, altrimenti Nothing.</returns>
    Public Async Function VerificaAsync(timeout As TimeSpan) As Task(Of InfoAggiornamento)

        ' Il sito richiede TLS 1.2, che .NET Framework non abilita sempre
        ' di default.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

        Dim raw As String
        Using http As New HttpClient With {.Timeout = timeout}
            ' Nessuna risposta dalla cache, ne del programma ne intermedia:
            ' la versione letta deve essere quella pubblicata ora.
            http.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue With {
                .NoCache = True
            }
            ' Il parametro t rende unico l'indirizzo, cosi nessun intermediario
            ' puo rispondere con una copia in cache.
            raw = Await http.GetStringAsync(UrlLatest & "?t=" & DateTime.UtcNow.Ticks).ConfigureAwait(False)
        End Using

        ' La struttura di latest.json viene controllata prima di qualsiasi
        ' altro passo.
        Dim json = TryCast(New JavaScriptSerializer().DeserializeObject(raw),
                           Dictionary(Of String, Object))
        ' TryCast gives Nothing when the top level is not a JSON object, for example an array or a
        ' bare string.
        If json Is Nothing Then
            Throw New InvalidDataException("latest.json non valido")
        End If

        ' Missing keys and keys set to null both read as an empty string, so the checks below
        ' reject them instead of throwing NullReferenceException.
        Dim dato = Function(nome As String) As String
                       Return If(json.ContainsKey(nome) AndAlso json(nome) IsNot Nothing,
                                 json(nome).ToString(), "")
                   End Function

        Dim info As New InfoAggiornamento With {
            .Versione = dato("version"),
            .Data = dato("date"),
            .Url = dato("url"),
            .Sha256 = dato("sha256")
        }

        ' A missing or non-numeric size leaves Dimensione at 0, and 0 turns off the size check in
        ' ScaricaEVerificaAsync.
        Long.TryParse(dato("size"), info.Dimensione)

        ' JavaScriptSerializer returns JSON arrays as Object(). Notes in any other shape are
        ' ignored.
        If json.ContainsKey("notes") AndAlso TypeOf json("notes") Is Object() Then
            info.Novita.AddRange(DirectCast(json("notes"), Object()).Select(Function(n) n.ToString()))
        End If

        ' Stabiliamo se la versione pubblicata è più recente della nostra
        Dim versione As Version = Nothing
        ' The version and the URL are validated before the comparison, so a malformed manifest
        ' throws even when it is not newer.
        If Not Version.TryParse(info.Versione, versione) Then
            Throw New InvalidDataException($"versione '{info.Versione}' non valida")
        End If

        ' The trailing slash in the prefix stops a longer host name or a sibling path from
        ' matching.
        If Not info.Url.StartsWith(PrefissoAmmesso, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("indirizzo di download non ammesso")
        End If

        Return If(versione > VersioneCorrente(), info, Nothing)
    End Function

    ''' <summary>
    ''' Scarica il pacchetto di aggiornamento e lo sottopone a tutti i
    ''' controlli che ne certificano la provenienza e l'integrità.
    ''' </summary>
    ''' <param name="info">La versione pubblicata,</param>
    ''' <returns>Il percorso del pacchetto pronto da essere installato.</returns>
    Public Async Function ScaricaEVerificaAsync(info As InfoAggiornamento) As Task(Of String)

        ' Si scarica solo dall'indirizzo ammesso
        If Not info.Url.StartsWith(PrefissoAmmesso, StringComparison.OrdinalIgnoreCase) Then
            ' The check is repeated because info can be built or changed by the caller between the
            ' two calls.
            Throw New InvalidDataException("indirizzo di download non ammesso")
        End If

        ' Cartella temporanea di destinazione del pacchetto msi
        Dim dir = Path.Combine(Path.GetTempPath(), "Gestione_Allocazioni_aggiornamento")
        Directory.CreateDirectory(dir)
        ' LocalPath leaves out the query string. Every download lands under the same folder, and
        ' File.Create overwrites a file with the same name.
        Dim destinazione = Path.Combine(dir, Path.GetFileName(New Uri(info.Url).LocalPath))

        ' Il download puo durare: si concedono fino a 10 minuti.
        Using http As New HttpClient With {.Timeout = TimeSpan.FromMinutes(10)}
            ' ResponseHeadersRead streams the body to disk instead of buffering the whole
            ' installer in memory.
            Using risposta = Await http.GetAsync(info.Url, HttpCompletionOption.ResponseHeadersRead) _
                    .ConfigureAwait(False)

                ' An HTTP error throws here, before any file is created.
                risposta.EnsureSuccessStatusCode()

                ' Ora scriviamo il file msi in streaming
                Using flusso = Await risposta.Content.ReadAsStreamAsync().ConfigureAwait(False)
                    Using out = File.Create(destinazione)
                        Await flusso.CopyToAsync(out).ConfigureAwait(False)
                    End Using
                End Using
            End Using
        End Using

        ' Confrontiamo la dimensione del file scaricato con quella pubblicata
        Dim dimensione = New FileInfo(destinazione).Length
        ' Size comes first because it is the cheapest check. A size of 0 or less skips it.
        If info.Dimensione > 0 AndAlso dimensione <> info.Dimensione Then
            Scarta(destinazione, $"dimensione {dimensione} byte invece di {info.Dimensione}")
        End If

        ' L'impronta SHA-256 del file deve essere quella pubblicata sul
        ' server: dice che il file non e stato alterato.
        Dim impronta As String
        Using flusso = File.OpenRead(destinazione)
            Using hasher = SHA256.Create()
                ' BitConverter produces uppercase pairs like "A1-B2". With the dashes removed and
                ' a case-insensitive comparison, a lowercase published hash still matches.
                impronta = BitConverter.ToString(hasher.ComputeHash(flusso)).Replace("-", "")
            End Using
        End Using
        If Not impronta.Equals(info.Sha256, StringComparison.OrdinalIgnoreCase) Then
            Scarta(destinazione, "impronta SHA-256 diversa da quella pubblicata")
        End If

        ' Infine la firma digitale.
        Dim motivo = VerificaFirma(destinazione)
        ' This runs only after size and hash have passed. Scarta throws, so the Return is reached
        ' only when every check succeeded.
        If motivo IsNot Nothing Then
            Scarta(destinazione, motivo)
        End If

        Return destinazione
    End Function

    ''' <summary>
    ''' The field order and types must match the native WINTRUST_FILE_INFO. CharSet.Unicode marshals
    ''' the path as the wide string that pcwszFilePath expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WinTrustFileInfo
        Public cbStruct As UInteger
        Public pcwszFilePath As String
        Public hFile As IntPtr
        Public pgKnownSubject As IntPtr
    End Structure

    ''' <summary>
    ''' The field order and types must match the native WINTRUST_DATA. Reordering fields would shift
    ''' every offset WinVerifyTrust reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WinTrustData
        Public cbStruct As UInteger
        Public pPolicyCallbackData As IntPtr
        Public pSIPClientData As IntPtr
        Public dwUIChoice As UInteger
        Public fdwRevocationChecks As UInteger
        Public dwUnionChoice As UInteger
        Public pFile As IntPtr
        Public dwStateAction As UInteger
        Public hWVTStateData As IntPtr
        Public pwszURLReference As IntPtr
        Public dwProvFlags As UInteger
        Public dwUIContext As UInteger
        Public pSignatureSettings As IntPtr
    End Structure
End Module
