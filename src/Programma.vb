''' <summary>
''' Avvio del programma: propone l'aggiornamento se ne è pubblicato uno, poi carica l'archivio
''' delle società e apre su di esso la finestra "Gestione società".
''' </summary>
Module Programma

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        ' Installing replaces the program: it closes so that the installer can start.
        If Aggiorna() Then Return
        Application.Run(New frmSocieta(ArchivioSocieta.Carica()))
    End Sub

    ''' <summary>
    ''' Cerca una versione più recente e, se l'utente la vuole, la scarica, la verifica e ne avvia
    ''' l'installazione. Ogni errore è mostrato con il suo motivo e il programma prosegue.
    ''' </summary>
    ''' <returns>Vero se l'installazione è stata avviata.</returns>
    Private Function Aggiorna() As Boolean
        Try
            Dim info = Aggiornamenti.VerificaAsync(TimeSpan.FromSeconds(5)).GetAwaiter().GetResult()
            If info Is Nothing Then Return False
            Dim domanda = $"È disponibile la versione {info.Versione} del {info.Data}." & vbNewLine & vbNewLine &
                String.Join(vbNewLine, info.Novita.Select(Function(n) "- " & n)) & vbNewLine & vbNewLine &
                "Installarla ora?"
            If MessageBox.Show(domanda, "Aggiornamento", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
            Dim msi = Aggiornamenti.ScaricaEVerificaAsync(info).GetAwaiter().GetResult()
            Aggiornamenti.AvviaInstallazione(msi, info.Versione)
            Return True
        Catch ex As Exception
            MessageBox.Show("Aggiornamento non riuscito: " & ex.Message, "Aggiornamento", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

End Module
