Public Class frmSocieta

#Region "Dati della finestra"

    ' Tabella delle società su cui la finestra lavora, ricevuta dal chiamante.
    Private ReadOnly tabella As DataTable

    ' Le società mostrate nell'elenco, nello stesso ordine delle voci della lista.
    Private righe As New List(Of DataRow)

    ' La società mostrata al momento nel riquadro dei dettagli: Nothing quando si
    ' sta creando una società nuova.
    Private corrente As DataRow

    ' Vero quando nel riquadro ci sono modifiche non ancora salvate.
    Private modificata As Boolean

    ' Vero mentre il riquadro viene riempito o riordinato a nostra richiesta: in
    ' quel momento gli eventi di modifica non valgono come azioni
    Private caricamento As Boolean

#End Region

    ' Nome della società da mostrare selezionata all'apertura; dopo un salvataggio
    ' riuscito contiene il nome della società salvata.
    Public Property SocietaSelezionata As String

#Region "Costruzione della finestra"

    ''' <summary>
    ''' The table is the caller's own: rows are added, deleted and accepted in it directly.
    ''' </summary>
    Public Sub New(tabella As DataTable, Optional societaIniziale As String = Nothing)
        InitializeComponent()

        Me.tabella = tabella
        Me.SocietaSelezionata = societaIniziale

    End Sub

    Private Sub frmSocieta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Usa la stessa icona della finestra chiamante
        Me.Icon = Owner?.Icon

        ' All'apertura riposiziona l'elenco sulla società indicata dal chiamante.
        ' Se l'elenco è vuoto, predispone una società nuova.
        AggiornaElenco(Me.SocietaSelezionata)
        ' An empty archive opens directly on a new company.
        If Me.righe.Count = 0 Then NuovaSocieta(Nothing)
    End Sub

#End Region

#Region "Lista delle società"

    Private Sub AggiornaElenco(Optional seleziona As String = Nothing)
        ' Ricostruisce la lista, poi riposiziona il puntatore attivo sul "Soc"
        ' indicato: se non lo trova si posiziona sulla prima. Viene chiamata per
        ' aprire la finestra e dopo ogni modifica all'archivio delle società.
        Me.caricamento = True
        ' Rows keeps deleted rows until AcceptChanges, and reading their fields throws, so they
        ' are filtered out here and never enter righe or the list.
        Me.righe = (From r As DataRow In Me.tabella.Rows
                    Where r.RowState <> DataRowState.Deleted).ToList()
        Me.lstSocieta.Items.Clear()
        For Each c As DataRow In Me.righe
            Me.lstSocieta.Items.Add(c("Soc").ToString())
        Next
        ' Matches case-insensitively, like the duplicate check in Salva. No match, or Nothing,
        ' falls back to the first row.
        Dim pos = If(seleziona Is Nothing, -1, Me.righe.FindIndex(Function(r) String.Equals(r("Soc").ToString(), seleziona, StringComparison.OrdinalIgnoreCase)))
        If pos < 0 AndAlso Me.righe.Count > 0 Then pos = 0
        ' Set while caricamento is true so the list handler does not prompt. Mostra is called
        ' explicitly below.
        Me.lstSocieta.SelectedIndex = pos
        Me.caricamento = False
        If pos >= 0 Then Mostra(Me.righe(pos))
    End Sub

    Private Sub Mostra(r As DataRow)
        ' Carica nel riquadro la società indicata, oppure prepara quello vuoto per
        ' una società nuova se r vale Nothing.
        Me.caricamento = True
        Me.corrente = r
        Me.lblTitoloDettaglio.Text = If(r Is Nothing, "Nuova società", "Dati della società")
        Me.txtNome.Text = If(r Is Nothing, "", r("Soc").ToString())
        ' Any stored value other than "WebDAV", including an empty one, is shown as Locale.
        Me.cmbModo.SelectedItem = If(r IsNot Nothing AndAlso r("Modo").ToString().Trim() = "WebDAV", "WebDAV", "Locale")
        Me.txtOrigine.Text = If(r Is Nothing, "", r("Origine").ToString())
        Me.txtDestinazione.Text = If(r Is Nothing, "", r("Destinazione").ToString())
        Me.txtLink.Text = If(r Is Nothing, "", r("Link").ToString())
        Me.txtUtente.Text = If(r Is Nothing, "", r("Utente_SII").ToString())
        Me.txtToken.Text = If(r Is Nothing, "", r("Token").ToString())
        Me.btnDuplica.Enabled = (r IsNot Nothing)
        Me.btnElimina.Enabled = (r IsNot Nothing)
        ' Fields were filled with caricamento true, so Campo_Modificato ignored them. The mode
        ' handler was skipped too, hence the explicit AggiornaCampiModo.
        Me.caricamento = False
        Me.modificata = False
        AggiornaCampiModo()
    End Sub

    Private Sub AggiornaCampiModo()
        ' In modalità Locale si lavora sulle cartelle del PC; in WebDAV il flusso
        ' arriva dal Cloud: si compila il link, l'utente e il token.
        Dim modoWebdav As Boolean = (Me.cmbModo.SelectedItem?.ToString() = "WebDAV")
        Me.txtOrigine.Enabled = Not modoWebdav
        Me.btnOrigine.Enabled = Not modoWebdav
        Me.txtLink.Enabled = modoWebdav
        Me.txtUtente.Enabled = modoWebdav
        Me.txtToken.Enabled = modoWebdav
        Me.chkMostra.Enabled = modoWebdav
    End Sub

    Private Sub Campo_Modificato(sender As Object, e As EventArgs) Handles txtNome.TextChanged,
        txtOrigine.TextChanged, txtDestinazione.TextChanged, txtLink.TextChanged, txtUtente.TextChanged,
        txtToken.TextChanged, cmbModo.SelectedIndexChanged
        If Me.caricamento Then Exit Sub
        Me.modificata = True
        If sender Is Me.cmbModo Then AggiornaCampiModo()
    End Sub

    Private Function ConfermaModifiche() As Boolean
        ' Se nel riquadro ci sono modifiche non salvate, chiede se salvarle.
        ' Ritorna Falso se l'utente ha scelto Annulla o se il salvataggio non è
        ' riuscito (il chiamante deve uscirne).
        If Not Me.modificata Then Return True
        Dim nome = If(Me.txtNome.Text.Trim() = "", "la nuova società", Me.txtNome.Text.Trim())
        Select Case MessageBox.Show(Me, $"Salvare le modifiche a {nome}?", "Gestione società", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            Case DialogResult.Yes
                ' A failed check or write returns False and keeps the user on the current company.
                Return Salva()
            Case DialogResult.No
                ' The caller then overwrites the fields, so clearing the flag discards the edits.
                Me.modificata = False
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub lstSocieta_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSocieta.SelectedIndexChanged
        If Me.caricamento OrElse Me.lstSocieta.SelectedIndex < 0 Then Exit Sub
        Dim r = Me.righe(Me.lstSocieta.SelectedIndex)
        ' Clicking the company already shown must not prompt about its own edits.
        If r Is Me.corrente Then Exit Sub
        If Not ConfermaModifiche() Then
            ' L'utente preferisce non uscirne: ripristina la selezione precedente
            Me.caricamento = True
            ' A new unsaved company has no list entry, so the selection is cleared instead.
            Me.lstSocieta.SelectedIndex = If(Me.corrente Is Nothing, -1, Me.righe.IndexOf(Me.corrente))
            Me.caricamento = False
            Exit Sub
        End If
        ' A save rebuilds the list on the saved company, so the clicked one is selected again.
        Me.caricamento = True
        Me.lstSocieta.SelectedIndex = Me.righe.IndexOf(r)
        Me.caricamento = False
        Mostra(r)
    End Sub

#End Region

#Region "Pulsanti e azioni"

    Private Sub btnNuova_Click(sender As Object, e As EventArgs) Handles btnNuova.Click
        If ConfermaModifiche() Then NuovaSocieta(Nothing)
    End Sub

    Private Sub btnDuplica_Click(sender As Object, e As EventArgs) Handles btnDuplica.Click
        If Me.corrente Is Nothing OrElse Not ConfermaModifiche() Then Exit Sub
        NuovaSocieta(Me.corrente)
    End Sub

    Private Sub NuovaSocieta(modello As DataRow)
        ' Predispone nel riquadro una società nuova (partendo, se indicato, dai
        ' dati di una esistente); il salvataggio avverrà solo con Salva.
        Me.caricamento = True
        ' Clearing the selection under caricamento avoids a second prompt; callers have already
        ' confirmed. Mostra(Nothing) then leaves corrente as Nothing, so Salva creates a row.
        Me.lstSocieta.SelectedIndex = -1
        Me.caricamento = False
        Mostra(Nothing)
        If modello IsNot Nothing Then
            ' Come nuova società propone la copia di un'altra (col suffisso)
            Me.txtNome.Text = $"{modello("Soc").ToString()} (copia)"
            Me.cmbModo.SelectedItem = If(modello("Modo").ToString().Trim() = "WebDAV", "WebDAV", "Locale")
            Me.txtOrigine.Text = modello("Origine").ToString()
            Me.txtDestinazione.Text = modello("Destinazione").ToString()
            Me.txtLink.Text = modello("Link").ToString()
            Me.txtUtente.Text = modello("Utente_SII").ToString()
            Me.txtToken.Text = modello("Token").ToString()
        End If
        ' Even a blank new company counts as modified, so leaving it asks whether to save.
        Me.modificata = True
        Me.txtNome.Focus()
        Me.txtNome.SelectAll()
    End Sub

    Private Sub btnElimina_Click(sender As Object, e As EventArgs) Handles btnElimina.Click
        If Me.corrente Is Nothing Then Exit Sub
        Dim nome = Me.corrente("Soc").ToString()
        If MessageBox.Show(Me, $"Eliminare la società {nome} dall'elenco?" & vbNewLine & vbNewLine _
            & "Le sue cartelle e i suoi file non vengono toccati. " _
            & "Una copia dell'archivio precedente resta comunque in DB_SOC.bak.",
            "Elimina società", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Exit Sub

        ' Prima società dopo quella eliminata tra quelle residue da selezionare
        Dim pos = Me.righe.IndexOf(Me.corrente)
        Dim daSelezionare As String = Nothing
        ' Selects the next company, or the previous one when the deleted row is last. With three
        ' rows, deleting index 0 selects index 1 and deleting index 2 selects index 1. With only
        ' one row, daSelezionare stays Nothing and the empty list leads to NuovaSocieta.
        If Me.righe.Count > 1 Then daSelezionare = Me.righe(If(pos + 1 < Me.righe.Count, pos + 1, pos - 1))("Soc").ToString()

        Me.corrente.Delete()
        ' RejectChanges brings the deleted row back as it was, because SalvaArchivio accepts after
        ' every good write and this delete is the only pending change. The list is then rebuilt on
        ' the same company.
        If Not SalvaArchivio() Then Me.tabella.RejectChanges() : AggiornaElenco(nome) : Exit Sub
        Me.modificata = False
        AggiornaElenco(daSelezionare)
        If Me.righe.Count = 0 Then NuovaSocieta(Nothing)
    End Sub

    Private Sub btnSalva_Click(sender As Object, e As EventArgs) Handles btnSalva.Click
        Salva()
    End Sub

    Private Function Salva() As Boolean
        ' Controlla e salva i dati della società nell'archivio delle società, poi
        ' aggiorna l'elenco evidenziando quella salvata. Ritorna Falso se non si riesce.
        Dim nome = Me.txtNome.Text.Trim()
        If nome = "" Then
            MessageBox.Show(Me, "Indicare il nome della società.", "Gestione società", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.txtNome.Focus()
            Return False
        End If
        ' The current row is excluded so a company can be saved under its own name. The comparison
        ' ignores case and surrounding spaces, so "Alfa" and " alfa " clash.
        If Me.righe.Any(Function(x) x IsNot Me.corrente AndAlso String.Equals(x("Soc").ToString().Trim(), nome, StringComparison.OrdinalIgnoreCase)) Then
            MessageBox.Show(Me, $"Esiste già una società chiamata {nome}: scegliere un altro nome.",
            "Gestione società", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.txtNome.Focus()
            Return False
        End If

        Dim modoWebdav As Boolean = (Me.cmbModo.SelectedItem?.ToString() = "WebDAV")
        If modoWebdav Then
            ' Il link si legge come valore assoluto; utente e token vanno indicati
            Dim link As Uri = Nothing
            ' Only absolute links with the http or https scheme pass.
            If Not Uri.TryCreate(Me.txtLink.Text.Trim(), UriKind.Absolute, link) _
                OrElse (link.Scheme <> Uri.UriSchemeHttps AndAlso link.Scheme <> Uri.UriSchemeHttp) Then
                MessageBox.Show(Me, "In modalità WebDAV indicare il link completo del Cloud (inizia con https://).",
                "Gestione società", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.txtLink.Focus()
                Return False
            End If
            If Me.txtUtente.Text.Trim() = "" OrElse Me.txtToken.Text.Trim() = "" Then
                MessageBox.Show(Me, "In modalità WebDAV indicare utente e token del Cloud.",
                "Gestione società", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
        End If

        ' Required in both modes, while the origin folder is never checked.
        If Me.txtDestinazione.Text.Trim() = "" Then
            MessageBox.Show(Me, "Indicare la cartella di destinazione delle allocazioni.",
            "Gestione società", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.txtDestinazione.Focus()
            Return False
        End If

        ' La riga in modifica oppure, se la società è nuova, quella appena predisposta
        Dim r As DataRow = If(Me.corrente, ArchivioSocieta.NuovaRiga(Me.tabella, nome))
        ' Reached only after every check passes. An existing row is written in place, so a failed
        ' write must be undone with RejectChanges, which also drops a new row still in the Added
        ' state.
        r("Soc") = nome
        r("Modo") = If(modoWebdav, "WebDAV", "Locale")
        r("Origine") = Me.txtOrigine.Text.Trim()
        r("Destinazione") = Me.txtDestinazione.Text.Trim()
        r("Link") = Me.txtLink.Text.Trim()
        r("Utente_SII") = Me.txtUtente.Text.Trim()
        r("Token") = Me.txtToken.Text.Trim()
        ' A new row joins the table only after its fields are set. An existing row is already in
        ' it.
        If Me.corrente Is Nothing Then Me.tabella.Rows.Add(r)

        ' Scrive l'archivio e tiene Me.SocietaSelezionata se l'archivio è salvato bene, altrimenti ripristina
        ' la tabella e lascia nel riquadro i dati scritti dall'utente
        If Not SalvaArchivio() Then Me.tabella.RejectChanges() : Return False

        ' Aggiorna l'elenco evidenziando la società appena salvata
        Me.modificata = False
        ' Updated only after a successful write, so it names a company present in the archive.
        Me.SocietaSelezionata = nome
        AggiornaElenco(nome)
        Return True
    End Function

    Private Function SalvaArchivio() As Boolean
        ' Scrive l'archivio delle società e conferma lo stato della tabella in memoria.
        ' Ritorna Falso e avvisa se la scrittura non è riuscita: la tabella in
        ' memoria resta modificata e il chiamante la ripristina con RejectChanges
        Try
            ArchivioSocieta.Salva(Me.tabella)
            ' AcceptChanges runs only after the write succeeds, so on failure the table still
            ' holds the pending change for the caller's RejectChanges.
            Me.tabella.AcceptChanges()
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, "Salvataggio dell'archivio delle società non riuscito: " & ex.Message,
            "Gestione società", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

#End Region

#Region "Scelta delle cartelle"

    Private Sub ScegliCartella(campo As TextBox, descrizione As String)
        ' Propone la cartella già presente nel campo e scrive la nuova nel campo
        Using sel As New FolderBrowserDialog With {.Description = descrizione, .SelectedPath = campo.Text}
            ' Cancelling the dialog leaves the field unchanged.
            If sel.ShowDialog(Me) = DialogResult.OK Then campo.Text = sel.SelectedPath
        End Using
    End Sub

    Private Sub btnOrigine_Click(sender As Object, e As EventArgs) Handles btnOrigine.Click
        ScegliCartella(Me.txtOrigine, "Cartella in cui sono sincronizzati i flussi del Cloud SII (cartella di origine):")
    End Sub

    Private Sub btnDestinazione_Click(sender As Object, e As EventArgs) Handles btnDestinazione.Click
        ScegliCartella(Me.txtDestinazione, "Cartella in cui organizzare le allocazioni (cartella di destinazione):")
    End Sub

    Private Sub chkMostra_CheckedChanged(sender As Object, e As EventArgs) Handles chkMostra.CheckedChanged
        ' Checked shows the token in clear.
        Me.txtToken.UseSystemPasswordChar = Not Me.chkMostra.Checked
    End Sub

#End Region

#Region "Chiusura della finestra"

    Private Sub btnChiudi_Click(sender As Object, e As EventArgs) Handles btnChiudi.Click
        Me.Close()
    End Sub

    Private Sub frmSocieta_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Prima di chiudere verifica se ci sono modifiche non salvate
        If Not ConfermaModifiche() Then e.Cancel = True
    End Sub

#End Region

#Region "Aspetto del riquadro"

    Private Sub pnlDettaglio_Paint(sender As Object, e As PaintEventArgs) Handles pnlDettaglio.Paint
        ' Traccia il bordo attorno al riquadro dei dettagli
        Using p As New Pen(Color.FromArgb(213, 220, 228))
            ' One pixel less, because DrawRectangle covers width + 1 pixels and the right and
            ' bottom edges would fall outside the panel.
            e.Graphics.DrawRectangle(p, 0, 0, pnlDettaglio.Width - 1, pnlDettaglio.Height - 1)
        End Using
    End Sub

#End Region

End Class
