''' <summary>Le regole di DB_SOC.csv in ArchivioSocieta.</summary>
Public Class ArchivioSocietaTests
    Inherits ConArchivio

    <Fact>
    Sub Crea_il_file_con_l_intestazione_e_conserva_la_prima_copia_della_versione()
        ' With no rows, Archivio leaves the folder without DB_SOC.csv, so Carica has to create the
        ' file.
        Archivio()
        Assert.Equal(0, ArchivioSocieta.Carica().Rows.Count)
        Assert.Equal(Intestazione & vbNewLine, File.ReadAllText(ArchivioSocieta.FileArchivio))
        ' Carica also writes a copy of the file named after the running version, and Single
        ' requires that there is exactly one.
        Dim copia = Directory.GetFiles(ArchivioSocieta.Cartella, "DB_SOC_prima_versione_*.csv").Single()
        Assert.Equal($"DB_SOC_prima_versione_{Aggiornamenti.VersioneCorrente()}.csv", Path.GetFileName(copia))
        ' The row is added after the copy exists. Because the copy still holds only the header, a
        ' later Carica does not overwrite an existing copy for the same version.
        File.AppendAllText(ArchivioSocieta.FileArchivio, "Alfa;;/d" & vbNewLine)
        Assert.Equal(1, ArchivioSocieta.Carica().Rows.Count)
        Assert.Equal(Intestazione & vbNewLine, File.ReadAllText(copia))
    End Sub

    <Fact>
    Sub Salva_sostituisce_punto_e_virgola_e_a_capo()
        Archivio()
        Dim tabella = ArchivioSocieta.Carica()
        Dim riga = ArchivioSocieta.NuovaRiga(tabella, "Alfa")
        ' On saving, ";" becomes "," and CR LF becomes two spaces in Origine, which reads back as
        ' "a,b  c", while the token "x;y" comes back unchanged.
        riga("Origine") = "a;b" & vbCrLf & "c"
        riga("Token") = "x;y"
        tabella.Rows.Add(riga)
        ArchivioSocieta.Salva(tabella)
        Dim letta = ArchivioSocieta.Carica().Rows.Cast(Of DataRow).Single()
        ' A row from NuovaRiga defaults to Modo "Locale" and to UltimaAGG1 set to yesterday in
        ' dd/MM/yyyy.
        Assert.Equal({"Alfa", "a,b  c", "x;y", "Locale"}, {letta("Soc"), letta("Origine"), letta("Token"), letta("Modo")})
        Assert.Equal(Date.Today.AddDays(-1).ToString("dd/MM/yyyy"), letta("UltimaAGG1"))
    End Sub

    <Fact>
    Sub Le_righe_corte_e_le_colonne_mancanti_valgono_testo_vuoto()
        Archivio()
        ' The header holds an unknown "Extra" column and lacks most known ones. "Alfa" has a
        ' single field, and "Beta" has four fields against three headers.
        File.WriteAllLines(ArchivioSocieta.FileArchivio, {"Soc;Origine;Extra", "Alfa", "Beta;/o;e;oltre"})
        Dim tabella = ArchivioSocieta.Carica()
        ' The file's columns keep their order, and the known Colonne missing from it are appended.
        ' Skip(2) drops Soc and Origine, which the file already has.
        Assert.Equal({"Soc", "Origine", "Extra"}.Concat(ArchivioSocieta.Colonne.Skip(2)), tabella.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"Alfa", "", "", "", ""}, {tabella.Rows(0)("Soc"), tabella.Rows(0)("Origine"), tabella.Rows(0)("Extra"), tabella.Rows(0)("Token"), tabella.Rows(0)("Link")})
        ' The fourth field, "oltre", lands in Destinazione, the first appended column.
        Assert.Equal({"Beta", "/o", "e", "oltre"}, {tabella.Rows(1)("Soc"), tabella.Rows(1)("Origine"), tabella.Rows(1)("Extra"), tabella.Rows(1)("Destinazione")})
    End Sub

    <Fact>
    Sub Un_token_che_non_si_decifra_vale_vuoto()
        ' The value carries the dpapi: prefix but its 64 bytes cannot be decrypted, so Carica
        ' gives an empty token instead of failing.
        Archivio("Alfa;;/d;;;;;u;dpapi:" & Convert.ToBase64String(Enumerable.Range(1, 64).Select(Function(i) CByte(i)).ToArray()) & ";WebDAV;https://x/")
        Assert.Equal("", ArchivioSocieta.Carica().Rows(0)("Token"))
    End Sub

End Class
