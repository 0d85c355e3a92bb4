''' <summary>
''' Avvio del programma: carica l'archivio delle società e apre su di esso la
''' finestra "Gestione società".
''' </summary>
Module Programma

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New frmSocieta(ArchivioSocieta.Carica()))
    End Sub

End Module
