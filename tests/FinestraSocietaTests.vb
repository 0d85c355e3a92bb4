''' <summary>I lavori della finestra "Gestione società", guidati dai suoi controlli.</summary>
Public Class FinestraSocietaTests
    Inherits ConArchivio

    ''' <summary>
    ''' The fields follow Intestazione: four empty date fields, then Utente_SII, Token in plain text
    ''' without the dpapi: prefix, Modo and Link. Beta and Gamma are Locale, with no user or token.
    ''' </summary>
    Const Alfa As String = "Alfa;/o;/d;;;;;u;tok;WebDAV;https://cloud.example/dav"
    Const Beta As String = "Beta;/o2;/d2;;;;;;;Locale;"
    Const Gamma As String = "Gamma;/o3;/d3;;;;;;;Locale;"

    Private Shared Function Testo(f As Form, nome As String) As TextBox
        Return Ctl(Of TextBox)(f, nome)
    End Function

    Private Shared Sub Premi(f As Form, nome As String)
        Ctl(Of Button)(f, nome).PerformClick()
    End Sub

    ''' <summary>Compila il riquadro come farebbe l'utente.</summary>
    Private Shared Sub Compila(f As Form, nome As String, modo As String, link As String, utente As String, token As String, destinazione As String)
        Testo(f, "txtNome").Text = nome
        ' Modo is set before the other fields because the mode decides which fields are enabled.
        ' Text can still be assigned to a disabled TextBox.
        Ctl(Of ComboBox)(f, "cmbModo").SelectedItem = modo
        Testo(f, "txtLink").Text = link
        Testo(f, "txtUtente").Text = utente
        Testo(f, "txtToken").Text = token
        Testo(f, "txtDestinazione").Text = destinazione
    End Sub

    ''' <summary>
    ''' The names are read back from the file, not from the window, so the assertions see what was
    ''' actually saved.
    ''' </summary>
    Private Shared Function Societa() As String()
        Return ArchivioSocieta.Carica().Rows.Cast(Of DataRow).Select(Function(r) r("Soc").ToString()).ToArray()
    End Function

    <Fact>
    Sub Apre_sull_archivio_e_su_una_societa_nuova_se_e_vuoto()
        ' With rows present, the window opens on the first company and shows its token as stored
        ' in the file.
        Archivio(Alfa, Beta)
        Using f = Apri()
            Assert.Equal({"Alfa", "Beta"}, Ctl(Of ListBox)(f, "lstSocieta").Items.Cast(Of String)())
            Assert.Equal("Gestione società", f.Text)
            Assert.Equal("Alfa", Testo(f, "txtNome").Text)
            Assert.Equal("tok", Testo(f, "txtToken").Text)
        End Using
        ' An empty archive opens on a new company, with Elimina disabled because there is nothing
        ' to delete.
        Archivio()
        Using f = Apri()
            Assert.Equal("Nuova società", Ctl(Of Label)(f, "lblTitoloDettaglio").Text)
            Assert.False(Ctl(Of Button)(f, "btnElimina").Enabled)
        End Using
    End Sub

    <Fact>
    Sub Un_clic_mostra_la_societa_e_la_modalita_sceglie_i_campi()
        Archivio(Alfa, Beta)
        Using f = Apri()
            ' Alfa is WebDAV, so Origine is disabled. Selecting Beta, which is Locale, enables
            ' Origine and disables Link, and changing the mode in the combo swaps them without
            ' saving anything.
            Assert.False(Testo(f, "txtOrigine").Enabled)
            Ctl(Of ListBox)(f, "lstSocieta").SelectedIndex = 1
            Assert.Equal("/d2", Testo(f, "txtDestinazione").Text)
            Assert.Equal("Locale", Ctl(Of ComboBox)(f, "cmbModo").SelectedItem)
            Assert.True(Testo(f, "txtOrigine").Enabled)
            Assert.False(Testo(f, "txtLink").Enabled)
            Ctl(Of ComboBox)(f, "cmbModo").SelectedItem = "WebDAV"
            Assert.False(Testo(f, "txtOrigine").Enabled)
            Assert.True(Testo(f, "txtLink").Enabled And Testo(f, "txtToken").Enabled And Ctl(Of CheckBox)(f, "chkMostra").Enabled)
        End Using
    End Sub

    <Fact>
    Sub Nuova_e_Salva_scrivono_la_societa_col_token_cifrato()
        Archivio(Alfa)
        Using f = Apri()
            Premi(f, "btnNuova")
            Compila(f, " Gamma ", "WebDAV", "http://cloud.example/dav", "utente", "segreto", "/d3")
            ' Rispondi returns Nothing when no message box appeared, so a successful save shows
            ' none.
            Assert.Null(Rispondi("OK", Sub() Premi(f, "btnSalva")))
            Assert.Equal("Gamma", Ctl(Of ListBox)(f, "lstSocieta").SelectedItem)
            Assert.Equal("Gamma", f.SocietaSelezionata)
        End Using
        Dim testoFile = File.ReadAllText(ArchivioSocieta.FileArchivio)
        ' The token is not written in clear text: the file holds a dpapi: value, and Carica turns
        ' it back into "segreto".
        Assert.DoesNotContain("segreto", testoFile)
        Assert.Contains(";dpapi:", testoFile)
        Dim gamma = ArchivioSocieta.Carica().Select("Soc = 'Gamma'").Single()
        Assert.Equal({"segreto", "WebDAV", "utente", "/d3"}, {gamma("Token"), gamma("Modo"), gamma("Utente_SII"), gamma("Destinazione")})
    End Sub

    ''' <summary>
    ''' Each case has one missing or invalid value. A name matches an existing one regardless of
    ''' case and surrounding spaces, and the message quotes the trimmed name. A token or destination
    ''' made only of spaces counts as empty.
    ''' </summary>
    <Theory>
    <InlineData(" ", "Locale", "", "", "", "/d", "Indicare il nome della società.")>
    <InlineData(" alfa ", "Locale", "", "", "", "/d", "Esiste già una società chiamata alfa: scegliere un altro nome.")>
    <InlineData("Gamma", "WebDAV", "ftp://cloud.example/dav", "u", "t", "/d", "In modalità WebDAV indicare il link completo del Cloud (inizia con https://).")>
    <InlineData("Gamma", "WebDAV", "https://cloud.example/dav", "u", " ", "/d", "In modalità WebDAV indicare utente e token del Cloud.")>
    <InlineData("Gamma", "WebDAV", "https://cloud.example/dav", "", "t", "/d", "In modalità WebDAV indicare utente e token del Cloud.")>
    <InlineData("Gamma", "Locale", "", "", "", " ", "Indicare la cartella di destinazione delle allocazioni.")>
    Sub Salva_rifiuta_i_dati_incompleti_e_lascia_l_archivio_com_era(nome As String, modo As String, link As String, utente As String, token As String, destinazione As String, messaggio As String)
        Archivio(Alfa)
        Dim prima = File.ReadAllText(ArchivioSocieta.FileArchivio)
        Using f = Apri()
            Premi(f, "btnNuova")
            Compila(f, nome, modo, link, utente, token, destinazione)
            Assert.Equal(messaggio, Rispondi("OK", Sub() Premi(f, "btnSalva")))
            Assert.Equal({"Alfa"}, Ctl(Of ListBox)(f, "lstSocieta").Items.Cast(Of String)())
        End Using
        ' On refusal, neither the list nor the file changes: the file is compared in full with its
        ' earlier text.
        Assert.Equal(prima, File.ReadAllText(ArchivioSocieta.FileArchivio))
    End Sub

    <Fact>
    Sub Modifica_e_Salva_aggiornano_la_societa_e_tengono_la_copia_bak()
        Archivio(Alfa, Beta)
        Dim prima = File.ReadAllText(ArchivioSocieta.FileArchivio)
        Using f = Apri()
            Testo(f, "txtDestinazione").Text = "/nuova"
            ' A directory occupying DB_SOC.csv.tmp makes the save fail. Afterwards the file is
            ' unchanged and the edit is still in the field.
            Directory.CreateDirectory(ArchivioSocieta.FileArchivio & ".tmp")
            Assert.StartsWith("Salvataggio dell'archivio delle società non riuscito", Rispondi("OK", Sub() Premi(f, "btnSalva")))
            Assert.Equal("/nuova", Testo(f, "txtDestinazione").Text)
            Assert.Equal(prima, File.ReadAllText(ArchivioSocieta.FileArchivio))
            Directory.Delete(ArchivioSocieta.FileArchivio & ".tmp")
            ' Once the directory is removed, the same save succeeds without any message.
            Assert.Null(Rispondi("OK", Sub() Premi(f, "btnSalva")))
        End Using
        Assert.Equal({"Alfa", "Beta"}, Societa())
        Assert.Equal("/nuova", ArchivioSocieta.Carica().Rows(0)("Destinazione"))
        ' DB_SOC.bak holds the file as it was before the successful save.
        Assert.Equal(prima, File.ReadAllText(Path.Combine(ArchivioSocieta.Cartella, "DB_SOC.bak")))
    End Sub

    <Fact>
    Sub Duplica_propone_la_copia_della_societa()
        Archivio(Alfa, Beta)
        Using f = Apri()
            Premi(f, "btnDuplica")
            Assert.Equal("Alfa (copia)", Testo(f, "txtNome").Text)
            Assert.Equal("https://cloud.example/dav", Testo(f, "txtLink").Text)
            ' The save is pressed without Rispondi because a valid save shows no message box. The
            ' duplicate keeps Alfa's mode, user, token and destination.
            Premi(f, "btnSalva")
        End Using
        Dim copia = ArchivioSocieta.Carica().Select("Soc = 'Alfa (copia)'").Single()
        Assert.Equal({"WebDAV", "u", "tok", "/d"}, {copia("Modo"), copia("Utente_SII"), copia("Token"), copia("Destinazione")})
    End Sub

    <Fact>
    Sub Elimina_chiede_conferma_e_poi_mostra_la_societa_seguente()
        Archivio(Alfa, Beta, Gamma)
        Using f = Apri()
            ' Cancel on the confirmation keeps all three companies.
            Assert.StartsWith("Eliminare la società Alfa dall'elenco?", Rispondi("Cancel", Sub() Premi(f, "btnElimina")))
            Assert.Equal({"Alfa", "Beta", "Gamma"}, Societa())
            Ctl(Of ListBox)(f, "lstSocieta").SelectedIndex = 1
            ' Deleting the middle company shows the one after it. Deleting the last company falls
            ' back to the one before it, and deleting the only one left returns to the new-company
            ' state.
            Rispondi("OK", Sub() Premi(f, "btnElimina"))
            Assert.Equal({"Alfa", "Gamma"}, Societa())
            Assert.Equal("Gamma", Testo(f, "txtNome").Text)
            Rispondi("OK", Sub() Premi(f, "btnElimina"))
            Assert.Equal("Alfa", Testo(f, "txtNome").Text)
            Rispondi("OK", Sub() Premi(f, "btnElimina"))
            Assert.Empty(Societa())
            Assert.Equal("Nuova società", Ctl(Of Label)(f, "lblTitoloDettaglio").Text)
        End Using
    End Sub

    <Fact>
    Sub Le_modifiche_non_salvate_chiedono_Si_No_Annulla()
        Archivio(Alfa, Beta)
        Dim prima = File.ReadAllText(ArchivioSocieta.FileArchivio)
        ' The form is not in a Using block because the test closes it itself and checks at the end
        ' that it was disposed.
        Dim f = Apri()
        Dim elenco = Ctl(Of ListBox)(f, "lstSocieta")
        Testo(f, "txtDestinazione").Text = "/x"
        ' Changing the selection with an unsaved edit asks first. Cancel puts the selection back
        ' on index 0 and keeps the edit.
        Assert.Equal("Salvare le modifiche a Alfa?", Rispondi("Cancel", Sub() elenco.SelectedIndex = 1))
        Assert.Equal({0, "/x"}, {elenco.SelectedIndex, Testo(f, "txtDestinazione").Text})
        ' No discards the edit and moves to Beta, leaving the file untouched.
        Rispondi("No", Sub() elenco.SelectedIndex = 1)
        Assert.Equal("Beta", Testo(f, "txtNome").Text)
        Assert.Equal(prima, File.ReadAllText(ArchivioSocieta.FileArchivio))
        Testo(f, "txtDestinazione").Text = "/y"
        ' Yes saves Beta's edit, as row 1 shows "/y", before moving to Alfa.
        Rispondi("Yes", Sub() elenco.SelectedIndex = 0)
        Assert.Equal({"Alfa", "Alfa"}, {elenco.SelectedItem, Testo(f, "txtNome").Text})
        Assert.Equal("/y", ArchivioSocieta.Carica().Rows(1)("Destinazione"))
        Testo(f, "txtDestinazione").Text = "/z"
        ' Nuova asks in the same way, and Yes saves Alfa's "/z" before clearing the panel.
        Rispondi("Yes", Sub() Premi(f, "btnNuova"))
        Assert.Equal("/z", ArchivioSocieta.Carica().Rows(0)("Destinazione"))
        Assert.Equal("", Testo(f, "txtNome").Text)
        ' Closing with the blank new company still asks, naming it "la nuova società". Cancel
        ' keeps the form open, and No closes and disposes it.
        Assert.Equal("Salvare le modifiche a la nuova società?", Rispondi("Cancel", AddressOf f.Close))
        Assert.True(f.Visible)
        Rispondi("No", AddressOf f.Close)
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Sub Sceglie_le_cartelle_e_mostra_il_token()
        Archivio(Alfa)
        Using f = Apri()
            ' The folder dialog is answered by selecting "Personal" among the children of the
            ' first root node of its TreeView.
            Dim scegliPersonale = Sub(d As Form)
                                      Dim albero = Discendenti(d).OfType(Of TreeView).Single()
                                      albero.SelectedNode = albero.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Personal")
                                  End Sub
            ' Cancel leaves the destination as it was, while OK writes the chosen folder's path.
            Rispondi("Cancel", Sub() Premi(f, "btnDestinazione"), scegliPersonale)
            Assert.Equal("/d", Testo(f, "txtDestinazione").Text)
            Rispondi("OK", Sub() Premi(f, "btnDestinazione"), scegliPersonale)
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Testo(f, "txtDestinazione").Text)
            ' Origine is switched to Locale first because it is disabled while Alfa is in WebDAV
            ' mode.
            Ctl(Of ComboBox)(f, "cmbModo").SelectedItem = "Locale"
            Rispondi("OK", Sub() Premi(f, "btnOrigine"), scegliPersonale)
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Testo(f, "txtOrigine").Text)
            ' The token starts masked, and chkMostra removes the mask.
            Assert.True(Testo(f, "txtToken").UseSystemPasswordChar)
            Ctl(Of CheckBox)(f, "chkMostra").Checked = True
            Assert.False(Testo(f, "txtToken").UseSystemPasswordChar)
        End Using
    End Sub

End Class
