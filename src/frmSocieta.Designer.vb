<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSocieta
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblElenco = New System.Windows.Forms.Label()
        Me.lstSocieta = New System.Windows.Forms.ListBox()
        Me.btnNuova = New System.Windows.Forms.Button()
        Me.btnDuplica = New System.Windows.Forms.Button()
        Me.btnElimina = New System.Windows.Forms.Button()
        Me.pnlDettaglio = New System.Windows.Forms.Panel()
        Me.lblTitoloDettaglio = New System.Windows.Forms.Label()
        Me.lblNome = New System.Windows.Forms.Label()
        Me.txtNome = New System.Windows.Forms.TextBox()
        Me.lblModo = New System.Windows.Forms.Label()
        Me.cmbModo = New System.Windows.Forms.ComboBox()
        Me.lblOrigine = New System.Windows.Forms.Label()
        Me.txtOrigine = New System.Windows.Forms.TextBox()
        Me.btnOrigine = New System.Windows.Forms.Button()
        Me.lblDestinazione = New System.Windows.Forms.Label()
        Me.txtDestinazione = New System.Windows.Forms.TextBox()
        Me.btnDestinazione = New System.Windows.Forms.Button()
        Me.lblWebDav = New System.Windows.Forms.Label()
        Me.lblLink = New System.Windows.Forms.Label()
        Me.txtLink = New System.Windows.Forms.TextBox()
        Me.lblUtente = New System.Windows.Forms.Label()
        Me.txtUtente = New System.Windows.Forms.TextBox()
        Me.lblToken = New System.Windows.Forms.Label()
        Me.txtToken = New System.Windows.Forms.TextBox()
        Me.chkMostra = New System.Windows.Forms.CheckBox()
        Me.lblNota = New System.Windows.Forms.Label()
        Me.btnSalva = New System.Windows.Forms.Button()
        Me.btnChiudi = New System.Windows.Forms.Button()
        Me.pnlDettaglio.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblElenco
        '
        Me.lblElenco.AutoSize = True
        Me.lblElenco.Font = New System.Drawing.Font("Segoe UI Semibold", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblElenco.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(95, Byte), Integer))
        Me.lblElenco.Location = New System.Drawing.Point(14, 14)
        Me.lblElenco.Name = "lblElenco"
        Me.lblElenco.Size = New System.Drawing.Size(110, 19)
        Me.lblElenco.TabIndex = 0
        Me.lblElenco.Text = "Società gestite"
        '
        'lstSocieta
        '
        Me.lstSocieta.FormattingEnabled = True
        Me.lstSocieta.IntegralHeight = False
        Me.lstSocieta.ItemHeight = 15
        Me.lstSocieta.Location = New System.Drawing.Point(16, 42)
        Me.lstSocieta.Name = "lstSocieta"
        Me.lstSocieta.Size = New System.Drawing.Size(222, 330)
        Me.lstSocieta.TabIndex = 1
        '
        'btnNuova
        '
        Me.btnNuova.BackColor = System.Drawing.Color.White
        Me.btnNuova.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(196, Byte), Integer), CType(CType(208, Byte), Integer))
        Me.btnNuova.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnNuova.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNuova.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(95, Byte), Integer))
        Me.btnNuova.Location = New System.Drawing.Point(16, 382)
        Me.btnNuova.Name = "btnNuova"
        Me.btnNuova.Size = New System.Drawing.Size(70, 30)
        Me.btnNuova.TabIndex = 2
        Me.btnNuova.Text = "Nuova"
        Me.ToolTip1.SetToolTip(Me.btnNuova, "Aggiunge una nuova società")
        Me.btnNuova.UseVisualStyleBackColor = False
        '
        'btnDuplica
        '
        Me.btnDuplica.BackColor = System.Drawing.Color.White
        Me.btnDuplica.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(196, Byte), Integer), CType(CType(208, Byte), Integer))
        Me.btnDuplica.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnDuplica.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDuplica.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(95, Byte), Integer))
        Me.btnDuplica.Location = New System.Drawing.Point(92, 382)
        Me.btnDuplica.Name = "btnDuplica"
        Me.btnDuplica.Size = New System.Drawing.Size(70, 30)
        Me.btnDuplica.TabIndex = 3
        Me.btnDuplica.Text = "Duplica"
        Me.ToolTip1.SetToolTip(Me.btnDuplica, "Crea una nuova società partendo dai dati di quella selezionata")
        Me.btnDuplica.UseVisualStyleBackColor = False
        '
        'btnElimina
        '
        Me.btnElimina.BackColor = System.Drawing.Color.White
        Me.btnElimina.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(162, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.btnElimina.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.btnElimina.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnElimina.ForeColor = System.Drawing.Color.FromArgb(CType(CType(179, Byte), Integer), CType(CType(38, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.btnElimina.Location = New System.Drawing.Point(168, 382)
        Me.btnElimina.Name = "btnElimina"
        Me.btnElimina.Size = New System.Drawing.Size(70, 30)
        Me.btnElimina.TabIndex = 4
        Me.btnElimina.Text = "Elimina"
        Me.ToolTip1.SetToolTip(Me.btnElimina, "Toglie la società dall'elenco (le sue cartelle e i suoi file non vengono toccati)")
        Me.btnElimina.UseVisualStyleBackColor = False
        '
        'pnlDettaglio
        '
        Me.pnlDettaglio.BackColor = System.Drawing.Color.White
        Me.pnlDettaglio.Controls.Add(Me.lblTitoloDettaglio)
        Me.pnlDettaglio.Controls.Add(Me.lblNome)
        Me.pnlDettaglio.Controls.Add(Me.txtNome)
        Me.pnlDettaglio.Controls.Add(Me.lblModo)
        Me.pnlDettaglio.Controls.Add(Me.cmbModo)
        Me.pnlDettaglio.Controls.Add(Me.lblOrigine)
        Me.pnlDettaglio.Controls.Add(Me.txtOrigine)
        Me.pnlDettaglio.Controls.Add(Me.btnOrigine)
        Me.pnlDettaglio.Controls.Add(Me.lblDestinazione)
        Me.pnlDettaglio.Controls.Add(Me.txtDestinazione)
        Me.pnlDettaglio.Controls.Add(Me.btnDestinazione)
        Me.pnlDettaglio.Controls.Add(Me.lblWebDav)
        Me.pnlDettaglio.Controls.Add(Me.lblLink)
        Me.pnlDettaglio.Controls.Add(Me.txtLink)
        Me.pnlDettaglio.Controls.Add(Me.lblUtente)
        Me.pnlDettaglio.Controls.Add(Me.txtUtente)
        Me.pnlDettaglio.Controls.Add(Me.lblToken)
        Me.pnlDettaglio.Controls.Add(Me.txtToken)
        Me.pnlDettaglio.Controls.Add(Me.chkMostra)
        Me.pnlDettaglio.Controls.Add(Me.lblNota)
        Me.pnlDettaglio.Location = New System.Drawing.Point(254, 14)
        Me.pnlDettaglio.Name = "pnlDettaglio"
        Me.pnlDettaglio.Size = New System.Drawing.Size(500, 398)
        Me.pnlDettaglio.TabIndex = 5
        '
        'lblTitoloDettaglio
        '
        Me.lblTitoloDettaglio.AutoSize = True
        Me.lblTitoloDettaglio.Font = New System.Drawing.Font("Segoe UI Semibold", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitoloDettaglio.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(95, Byte), Integer))
        Me.lblTitoloDettaglio.Location = New System.Drawing.Point(14, 10)
        Me.lblTitoloDettaglio.Name = "lblTitoloDettaglio"
        Me.lblTitoloDettaglio.Size = New System.Drawing.Size(126, 19)
        Me.lblTitoloDettaglio.TabIndex = 0
        Me.lblTitoloDettaglio.Text = "Dati della società"
        '
        'lblNome
        '
        Me.lblNome.AutoSize = True
        Me.lblNome.Location = New System.Drawing.Point(16, 48)
        Me.lblNome.Name = "lblNome"
        Me.lblNome.Size = New System.Drawing.Size(40, 15)
        Me.lblNome.TabIndex = 1
        Me.lblNome.Text = "Nome"
        '
        'txtNome
        '
        Me.txtNome.Location = New System.Drawing.Point(150, 44)
        Me.txtNome.MaxLength = 60
        Me.txtNome.Name = "txtNome"
        Me.txtNome.Size = New System.Drawing.Size(334, 23)
        Me.txtNome.TabIndex = 2
        '
        'lblModo
        '
        Me.lblModo.AutoSize = True
        Me.lblModo.Location = New System.Drawing.Point(16, 82)
        Me.lblModo.Name = "lblModo"
        Me.lblModo.Size = New System.Drawing.Size(55, 15)
        Me.lblModo.TabIndex = 3
        Me.lblModo.Text = "Modalità"
        '
        'cmbModo
        '
        Me.cmbModo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModo.FormattingEnabled = True
        Me.cmbModo.Items.AddRange(New Object() {"Locale", "WebDAV"})
        Me.cmbModo.Location = New System.Drawing.Point(150, 78)
        Me.cmbModo.Name = "cmbModo"
        Me.cmbModo.Size = New System.Drawing.Size(150, 23)
        Me.cmbModo.TabIndex = 4
        '
        'lblOrigine
        '
        Me.lblOrigine.AutoSize = True
        Me.lblOrigine.Location = New System.Drawing.Point(16, 116)
        Me.lblOrigine.Name = "lblOrigine"
        Me.lblOrigine.Size = New System.Drawing.Size(110, 15)
        Me.lblOrigine.TabIndex = 5
        Me.lblOrigine.Text = "Cartella di origine"
        '
        'txtOrigine
        '
        Me.txtOrigine.Location = New System.Drawing.Point(150, 112)
        Me.txtOrigine.Name = "txtOrigine"
        Me.txtOrigine.Size = New System.Drawing.Size(296, 23)
        Me.txtOrigine.TabIndex = 6
        '
        'btnOrigine
        '
        Me.btnOrigine.BackColor = System.Drawing.Color.White
        Me.btnOrigine.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(196, Byte), Integer), CType(CType(208, Byte), Integer))
        Me.btnOrigine.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOrigine.Location = New System.Drawing.Point(452, 111)
        Me.btnOrigine.Name = "btnOrigine"
        Me.btnOrigine.Size = New System.Drawing.Size(32, 25)
        Me.btnOrigine.TabIndex = 7
        Me.btnOrigine.Text = "..."
        Me.ToolTip1.SetToolTip(Me.btnOrigine, "Scegli la cartella")
        Me.btnOrigine.UseVisualStyleBackColor = False
        '
        'lblDestinazione
        '
        Me.lblDestinazione.AutoSize = True
        Me.lblDestinazione.Location = New System.Drawing.Point(16, 150)
        Me.lblDestinazione.Name = "lblDestinazione"
        Me.lblDestinazione.Size = New System.Drawing.Size(129, 15)
        Me.lblDestinazione.TabIndex = 8
        Me.lblDestinazione.Text = "Cartella di destinazione"
        '
        'txtDestinazione
        '
        Me.txtDestinazione.Location = New System.Drawing.Point(150, 146)
        Me.txtDestinazione.Name = "txtDestinazione"
        Me.txtDestinazione.Size = New System.Drawing.Size(296, 23)
        Me.txtDestinazione.TabIndex = 9
        '
        'btnDestinazione
        '
        Me.btnDestinazione.BackColor = System.Drawing.Color.White
        Me.btnDestinazione.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(196, Byte), Integer), CType(CType(208, Byte), Integer))
        Me.btnDestinazione.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDestinazione.Location = New System.Drawing.Point(452, 145)
        Me.btnDestinazione.Name = "btnDestinazione"
        Me.btnDestinazione.Size = New System.Drawing.Size(32, 25)
        Me.btnDestinazione.TabIndex = 10
        Me.btnDestinazione.Text = "..."
        Me.ToolTip1.SetToolTip(Me.btnDestinazione, "Scegli la cartella")
        Me.btnDestinazione.UseVisualStyleBackColor = False
        '
        'lblWebDav
        '
        Me.lblWebDav.AutoSize = True
        Me.lblWebDav.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWebDav.ForeColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(164, Byte), Integer))
        Me.lblWebDav.Location = New System.Drawing.Point(14, 190)
        Me.lblWebDav.Name = "lblWebDav"
        Me.lblWebDav.Size = New System.Drawing.Size(197, 15)
        Me.lblWebDav.TabIndex = 11
        Me.lblWebDav.Text = "Connessione WebDAV al Cloud SII"
        '
        'lblLink
        '
        Me.lblLink.AutoSize = True
        Me.lblLink.Location = New System.Drawing.Point(16, 222)
        Me.lblLink.Name = "lblLink"
        Me.lblLink.Size = New System.Drawing.Size(76, 15)
        Me.lblLink.TabIndex = 12
        Me.lblLink.Text = "Link WebDAV"
        '
        'txtLink
        '
        Me.txtLink.Location = New System.Drawing.Point(150, 218)
        Me.txtLink.Name = "txtLink"
        Me.txtLink.Size = New System.Drawing.Size(334, 23)
        Me.txtLink.TabIndex = 13
        '
        'lblUtente
        '
        Me.lblUtente.AutoSize = True
        Me.lblUtente.Location = New System.Drawing.Point(16, 256)
        Me.lblUtente.Name = "lblUtente"
        Me.lblUtente.Size = New System.Drawing.Size(43, 15)
        Me.lblUtente.TabIndex = 14
        Me.lblUtente.Text = "Utente"
        '
        'txtUtente
        '
        Me.txtUtente.Location = New System.Drawing.Point(150, 252)
        Me.txtUtente.Name = "txtUtente"
        Me.txtUtente.Size = New System.Drawing.Size(220, 23)
        Me.txtUtente.TabIndex = 15
        '
        'lblToken
        '
        Me.lblToken.AutoSize = True
        Me.lblToken.Location = New System.Drawing.Point(16, 290)
        Me.lblToken.Name = "lblToken"
        Me.lblToken.Size = New System.Drawing.Size(97, 15)
        Me.lblToken.TabIndex = 16
        Me.lblToken.Text = "Token/Password"
        '
        'txtToken
        '
        Me.txtToken.Location = New System.Drawing.Point(150, 286)
        Me.txtToken.Name = "txtToken"
        Me.txtToken.Size = New System.Drawing.Size(220, 23)
        Me.txtToken.TabIndex = 17
        Me.txtToken.UseSystemPasswordChar = True
        '
        'chkMostra
        '
        Me.chkMostra.AutoSize = True
        Me.chkMostra.Location = New System.Drawing.Point(380, 288)
        Me.chkMostra.Name = "chkMostra"
        Me.chkMostra.Size = New System.Drawing.Size(63, 19)
        Me.chkMostra.TabIndex = 18
        Me.chkMostra.Text = "Mostra"
        Me.chkMostra.UseVisualStyleBackColor = True
        '
        'lblNota
        '
        Me.lblNota.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNota.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(107, Byte), Integer), CType(CType(122, Byte), Integer))
        Me.lblNota.Location = New System.Drawing.Point(16, 330)
        Me.lblNota.Name = "lblNota"
        Me.lblNota.Size = New System.Drawing.Size(468, 56)
        Me.lblNota.TabIndex = 19
        Me.lblNota.Text = "In modalità Locale i flussi vengono letti dalla cartella di origine; in modalità W" &
    "ebDAV vengono scaricati dal Cloud con link, utente e token. Il token è salvato c" &
    "ifrato, leggibile solo da questo utente Windows. Questa finestra non modifica né" &
    " cancella cartelle o file."
        '
        'btnSalva
        '
        Me.btnSalva.BackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(164, Byte), Integer))
        Me.btnSalva.FlatAppearance.BorderSize = 0
        Me.btnSalva.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(88, Byte), Integer), CType(CType(140, Byte), Integer))
        Me.btnSalva.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSalva.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSalva.ForeColor = System.Drawing.Color.White
        Me.btnSalva.Location = New System.Drawing.Point(532, 424)
        Me.btnSalva.Name = "btnSalva"
        Me.btnSalva.Size = New System.Drawing.Size(108, 34)
        Me.btnSalva.TabIndex = 6
        Me.btnSalva.Text = "Salva"
        Me.btnSalva.UseVisualStyleBackColor = False
        '
        'btnChiudi
        '
        Me.btnChiudi.BackColor = System.Drawing.Color.White
        Me.btnChiudi.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(196, Byte), Integer), CType(CType(208, Byte), Integer))
        Me.btnChiudi.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnChiudi.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnChiudi.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(95, Byte), Integer))
        Me.btnChiudi.Location = New System.Drawing.Point(646, 424)
        Me.btnChiudi.Name = "btnChiudi"
        Me.btnChiudi.Size = New System.Drawing.Size(108, 34)
        Me.btnChiudi.TabIndex = 7
        Me.btnChiudi.Text = "Chiudi"
        Me.btnChiudi.UseVisualStyleBackColor = False
        '
        'frmSocieta
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(770, 472)
        Me.Controls.Add(Me.lblElenco)
        Me.Controls.Add(Me.lstSocieta)
        Me.Controls.Add(Me.btnNuova)
        Me.Controls.Add(Me.btnDuplica)
        Me.Controls.Add(Me.btnElimina)
        Me.Controls.Add(Me.pnlDettaglio)
        Me.Controls.Add(Me.btnSalva)
        Me.Controls.Add(Me.btnChiudi)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(26, Byte), Integer), CType(CType(26, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSocieta"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Gestione società"
        Me.pnlDettaglio.ResumeLayout(False)
        Me.pnlDettaglio.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents lblElenco As Label
    Friend WithEvents lstSocieta As ListBox
    Friend WithEvents btnNuova As Button
    Friend WithEvents btnDuplica As Button
    Friend WithEvents btnElimina As Button
    Friend WithEvents pnlDettaglio As Panel
    Friend WithEvents lblTitoloDettaglio As Label
    Friend WithEvents lblNome As Label
    Friend WithEvents txtNome As TextBox
    Friend WithEvents lblModo As Label
    Friend WithEvents cmbModo As ComboBox
    Friend WithEvents lblOrigine As Label
    Friend WithEvents txtOrigine As TextBox
    Friend WithEvents btnOrigine As Button
    Friend WithEvents lblDestinazione As Label
    Friend WithEvents txtDestinazione As TextBox
    Friend WithEvents btnDestinazione As Button
    Friend WithEvents lblWebDav As Label
    Friend WithEvents lblLink As Label
    Friend WithEvents txtLink As TextBox
    Friend WithEvents lblUtente As Label
    Friend WithEvents txtUtente As TextBox
    Friend WithEvents lblToken As Label
    Friend WithEvents txtToken As TextBox
    Friend WithEvents chkMostra As CheckBox
    Friend WithEvents lblNota As Label
    Friend WithEvents btnSalva As Button
    Friend WithEvents btnChiudi As Button
End Class
