Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Gestione del file DB_SOC.csv che archivia le societa' e i corrispondenti dati di
''' sincronizzazione WebDAV.
''' 
''' Il file vive nella cartella Gestione_Allocazioni dei dati applicativi dell'utente.
''' Separatore di campo ';', codifica UTF-8. In testa e' scritta la riga delle
''' intestazioni: se manca il file viene creato.
'''
''' Per ogni versione del programma e' conservata una copia del CSV come si trovava
''' al primo caricamento con quella versione (DB_SOC_prima_versione_x.x.x.csv).
''' </summary>
Public Module ArchivioSocieta

    ''' <summary>Cartella in cui risiedono l'archivio e le relative copie di versione.</summary>
    Public ReadOnly Cartella As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Gestione_Allocazioni")

    ''' <summary>File CSV utilizzato dal programma.</summary>
    Public ReadOnly FileArchivio As String = IO.Path.Combine(Cartella, "DB_SOC.csv")

    ''' <summary>Intestazione del file.</summary>
    Public ReadOnly Colonne() As String = {
        "Soc", "Origine", "Destinazione",
        "UltimaSBG5", "UltimaAGG5", "UltimaSBG1", "UltimaAGG1",
        "Utente_SII", "Token", "Modo", "Link"}

    ' Il Token viene cifrato (DPAPI, utente corrente) al momento della scrittura
    ' del DB_SOC.csv e decifrato alla lettura.
    Private Const PrefissoCifrato As String = "dpapi:"
    ''' <summary>
    ''' The same entropy must be used to encrypt and decrypt. If it changes, tokens already stored
    ''' can no longer be decrypted and load as empty.
    ''' </summary>
    Private ReadOnly Entropia As Byte() = Encoding.UTF8.GetBytes("Gestione Allocazioni SII - token")

    ''' <summary>
    ''' Files are written as UTF-8 without a BOM. The reader in Carica still accepts a file that has
    ''' one.
    ''' </summary>
    Private ReadOnly Utf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)

    ''' <summary>
    ''' Carica l'archivio e lo mappa in un DataTable.
    ''' Le colonne sono quelle della riga delle intestazioni, integrate con quelle del modello.
    ''' Il file viene creato qualora non fosse presente.
    ''' </summary>
    Public Function Carica() As DataTable
        Directory.CreateDirectory(Cartella)
        If Not File.Exists(FileArchivio) Then
            File.WriteAllText(FileArchivio, String.Join(";", Colonne) & vbNewLine, Utf8)
        End If

        ' The copy runs before the rows are read, so it captures the file as found. This includes
        ' a file that was only just created with the header.
        CopiaPrimaDiQuestaVersione()

        Dim dt As New DataTable("Societa")
        Using lettore = New StreamReader(FileArchivio, Encoding.UTF8)
            ' Legge la riga delle intestazioni e la usa per le colonne del DataTable.
            Dim intestazioni = If(lettore.ReadLine(), String.Join(";", Colonne)).Split(";"c)
            For Each colonna In intestazioni
                If colonna <> "" AndAlso Not dt.Columns.Contains(colonna) Then
                    dt.Columns.Add(colonna)
                End If
            Next
            ' Assicura comunque la presenza di tutte le colonne del modello.
            For Each colonna In Colonne
                ' Model columns missing from the header are appended after the header's columns,
                ' and their default value is "".
                If Not dt.Columns.Contains(colonna) Then dt.Columns.Add(colonna).DefaultValue = ""
            Next

            ' Popola il DataTable
            While Not lettore.EndOfStream
                Dim riga = lettore.ReadLine()
                If Not String.IsNullOrWhiteSpace(riga) Then
                    Dim valori = riga.Split(";"c)
                    Dim nuova = dt.NewRow()
                    ' Fields are assigned by position. Extra fields beyond the column count are
                    ' dropped, and the next loop fills any shorter row with "".
                    For indice = 0 To Math.Min(valori.Length, dt.Columns.Count) - 1
                        nuova(indice) = valori(indice)
                    Next
                    For Each colonna As DataColumn In dt.Columns
                        If nuova.IsNull(colonna) Then nuova(colonna) = ""
                    Next
                    ' Runs after the fill, so Token is never null. A token that cannot be
                    ' decrypted, for example under another Windows user, becomes "".
                    nuova.Item("Token") = Decifra(nuova.Item("Token").ToString)
                    dt.Rows.Add(nuova)
                End If
            End While
        End Using

        ' Loaded rows start as Unchanged, so only later edits are tracked as changes.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>Registra la valorizzazione del DataTable su file.</summary>
    Public Sub Salva(dt As DataTable)
        Directory.CreateDirectory(Cartella)

        Dim contenuto As New StringBuilder
        contenuto.AppendLine(String.Join(";", dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each riga As DataRow In dt.Rows
            ' Values of a deleted row cannot be read, so the row is skipped rather than written.
            If riga.RowState = DataRowState.Deleted Then Continue For
            ' The encrypted token skips Pulisci. The prefix plus base64 text never contains ';' or
            ' line breaks.
            Dim campi = dt.Columns.Cast(Of DataColumn)().Select(Function(c) If(c.ColumnName = "Token", Cifra(riga(c).ToString), Pulisci(riga(c).ToString)))
            contenuto.AppendLine(String.Join(";", campi))
        Next

        ' Scrittura atomica: su file temporaneo, poi sostituzione.
        Dim temp = FileArchivio & ".tmp"
        File.WriteAllText(temp, contenuto.ToString, Utf8)
        If File.Exists(FileArchivio) Then
            ' The previous archive survives as DB_SOC.bak. File.Move is only used when no archive
            ' exists yet.
            File.Replace(temp, FileArchivio, Path.Combine(Cartella, "DB_SOC.bak"))
        Else
            File.Move(temp, FileArchivio)
        End If
    End Sub

    ' Mantiene il formato CSV nel caso di caratteri "incompatibili".
    Private Function Pulisci(valore As String) As String
        ' A ';' or line break would shift or split columns on reload. For example, "a;b" + CRLF +
        ' "c" is written as "a,b  c".
        Return valore.Replace(";", ",").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ' Cifra il token per renderlo archiviabile
    Private Function Cifra(token As String) As String
        ' An empty token is stored as "", never encrypted.
        If String.IsNullOrEmpty(token) Then Return ""
        Dim cifrato = ProtectedData.Protect(Encoding.UTF8.GetBytes(token), Entropia,
                                            DataProtectionScope.CurrentUser)
        Return PrefissoCifrato & Convert.ToBase64String(cifrato)
    End Function

    ' Decifra, con i controlli necessari.
    Private Function Decifra(valore As String) As String
        ' A value without the prefix is returned as plain text. It will be encrypted at the next
        ' Salva.
        If Not valore.StartsWith(PrefissoCifrato, StringComparison.Ordinal) Then Return valore
        Try
            Dim cifrato = Convert.FromBase64String(valore.Substring(PrefissoCifrato.Length))
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(cifrato, Entropia,
                                                                   DataProtectionScope.CurrentUser))
        Catch ex As CryptographicException
            ' A token that cannot be decrypted is treated as missing.
            Return ""
        End Try
    End Function

    ' Conserva una copia del file DB_SOC.csv come si trovava al primo
    ' caricamento con questa versione del programma.
    Private Sub CopiaPrimaDiQuestaVersione()
        Try
            Dim copia = Path.Combine(Cartella, $"DB_SOC_prima_versione_{My.Application.Info.Version.ToString(3)}.csv")
            ' An existing copy is never overwritten, so it stays the first snapshot for that
            ' version.
            If File.Exists(FileArchivio) AndAlso Not File.Exists(copia) Then File.Copy(FileArchivio, copia)
        Catch ex As IOException
            ' Se l'archivio non e' leggibile non possiamo conservare alcuna copia del CSV.
        End Try
    End Sub

    ''' <summary>
    ''' Crea una NUOVA riga per il DataTable fornito come parametro, con tutte le
    ''' colonne a testo vuoto, il nome della societa', il giorno precedente come
    ''' data delle ultime elaborazioni e la modalita' "Locale".
    ''' La riga non viene aggiunta al DataTable.
    ''' </summary>
    Public Function NuovaRiga(dt As DataTable, nome As String) As DataRow
        ' Impostazione a testo vuoto
        Dim riga = dt.NewRow
        ' Every column starts as "" and never DBNull, matching the rows produced by Carica.
        For Each c As DataColumn In dt.Columns
            riga(c) = ""
        Next

        ' Valori "suggeriti".
        Dim suggerita As String = Date.Today.AddDays(-1).ToString("dd/MM/yyyy")
        riga.Item("Soc") = nome
        riga.Item("UltimaSBG5") = suggerita
        riga.Item("UltimaAGG5") = suggerita
        riga.Item("UltimaSBG1") = suggerita
        riga.Item("UltimaAGG1") = suggerita
        riga.Item("Modo") = "Locale"

        Return riga
    End Function

End Module
