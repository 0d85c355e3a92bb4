Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Ambiente comune dei test: l'archivio vive in una cartella temporanea (XDG_CONFIG_HOME, letta da
''' Mono per i dati applicativi), mai in quella dell'utente.
''' </summary>
Public Module Ambiente

    Public ReadOnly Radice As String = Path.Combine(Path.GetTempPath(), "GestioneAllocazioniTest_" & Process.GetCurrentProcess().Id)
    Public Const Intestazione As String = "Soc;Origine;Destinazione;UltimaSBG5;UltimaAGG5;UltimaSBG1;UltimaAGG1;Utente_SII;Token;Modo;Link"

    ''' <summary>Svuota la cartella dell'archivio e, se sono indicate righe, scrive DB_SOC.csv con esse.</summary>
    Public Sub Archivio(ParamArray righe() As String)
        If Not ArchivioSocieta.Cartella.StartsWith(Radice) Then Throw New InvalidOperationException("Archivio fuori dalla cartella dei test: " & ArchivioSocieta.Cartella)
        If Directory.Exists(ArchivioSocieta.Cartella) Then Directory.Delete(ArchivioSocieta.Cartella, True)
        Directory.CreateDirectory(ArchivioSocieta.Cartella)
        If righe.Length > 0 Then File.WriteAllLines(ArchivioSocieta.FileArchivio, {Intestazione}.Concat(righe))
    End Sub

    ''' <summary>Apre la finestra come fa il programma: sulla tabella letta dall'archivio.</summary>
    Public Function Apri() As frmSocieta
        Dim f As New frmSocieta(ArchivioSocieta.Carica())
        f.Show()
        Return f
    End Function

    Public Function Ctl(Of T As Control)(f As Form, nome As String) As T
        Return DirectCast(f.Controls.Find(nome, True).Single(), T)
    End Function

    Public Function Discendenti(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Discendenti(x)))
    End Function

    ''' <summary>
    ''' Esegue azione e risponde alla prima finestra modale che apre: prima riceve la finestra, poi
    ''' si preme il pulsante indicato. Restituisce il testo del MessageBox, Nothing se non ne è
    ''' comparso nessuno.
    ''' </summary>
    Public Function Rispondi(pulsante As String, azione As Action, Optional prima As Action(Of Form) = Nothing) As String
        Dim testo As String = Nothing
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick,
                Sub()
                    Dim modale = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                    If modale Is Nothing Then Exit Sub
                    t.Stop()
                    testo = If(modale.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(modale), "")
                    prima?.Invoke(modale)
                    Discendenti(modale).OfType(Of Button).First(Function(b) b.Text = pulsante).PerformClick()
                End Sub
            t.Start()
            azione()
        End Using
        Return testo
    End Function

End Module

''' <summary>
''' Base dei test che usano l'archivio: il costruttore gira prima che il metodo di test sia compilato
''' e quindi prima che ArchivioSocieta legga la cartella dei dati applicativi.
''' </summary>
Public MustInherit Class ConArchivio
    Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Radice)
    End Sub
End Class
