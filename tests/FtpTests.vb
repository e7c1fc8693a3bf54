' Drives RenvoriaFTP and the COGS transfer against an SFTP server whose upload folder is also
' reachable locally as DossierFTP, so tests check remote files by reading them from disk. Preparer
' resets LicenseCheckSkippedByTests to False, so tests that expect success set it to True
' afterwards, and the last test relies on that reset to see transfers refused.
Imports EnterpriseDT.Net.Ftp

Public Class FtpTests

    ''' <summary>
    ''' Writes a source file in the temp folder and returns its full path.
    ''' </summary>
    Private Function Local(nom As String, contenu As String) As String
        Dim chemin = Temp(nom)
        File.WriteAllText(chemin, contenu)
        Return chemin
    End Function

    <Fact>
    Public Sub Upload_remplace_les_fichiers_et_Download_les_rapporte()
        Preparer()
        SecureFTPConnection.LicenseCheckSkippedByTests = True
        ' a.csv already exists remotely, so the upload must overwrite it.
        File.WriteAllText(Path.Combine(DossierFTP, "Cogs", "a.csv"), "ancien")
        Dim result = ""

        Assert.True(RenvoriaFTP.Upload(New List(Of String) From {Local("a.csv", "nouveau a"), Local("b.csv", "b")}, "Cogs", result), result)
        ' result gets one line per file, each ending with vbCrLf.
        Assert.Equal("Transfert de a.csv: OK" & vbCrLf & "Transfert de b.csv: OK" & vbCrLf, result)
        Assert.Equal("nouveau a", File.ReadAllText(Path.Combine(DossierFTP, "Cogs", "a.csv")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(DossierFTP, "Cogs", "b.csv")))

        Dim recu = Local("recu.csv", "à remplacer")
        result = ""
        ' The local file already exists and is replaced by the downloaded content.
        Assert.True(RenvoriaFTP.Download("upload/Cogs/b.csv", recu, result), result)
        Assert.Equal("b", File.ReadAllText(recu))
        Assert.Equal(String.Format("Fichier {0} reçu", recu) & vbCrLf, result)

        def.gConfig.FTPPassword = "faux"
        Assert.False(RenvoriaFTP.Upload(Local("c.csv", "c"), "Cogs", result))
        ' The message begins with the error and has an empty file name between "de" and "-", so
        ' the earlier text in result is not kept.
        Assert.StartsWith("Transfert de  - Erreur : ", result)

        ' une clé d'hôte que le fichier known_hosts ne porte pas : ni envoi ni réception
        def.gConfig = New cConfig With {.FTPKnownHostsFile = Local("known_hosts", "[127.0.0.1]:2222 ssh-ed25519 " & Convert.ToBase64String(New Byte(50) {}))}
        Assert.False(RenvoriaFTP.Upload(Local("e.csv", "e"), "Cogs", result), result)
        Assert.False(RenvoriaFTP.Download("upload/Cogs/b.csv", recu, result), result)
    End Sub

    <Fact>
    Public Sub GenerateCOGS_transfere_le_fichier_dans_Cogs()
        Preparer()
        SecureFTPConnection.LicenseCheckSkippedByTests = True
        Dim result = ""
        ' Without the last argument the expected message says transferred. With no till or stats
        ' in the database, the transferred file holds only the header line.
        Assert.True(New SageGenerateCOGS().GenerateCOGS(result, Jour), result)
        Assert.Equal("Le fichier " & Path.GetTempPath() & "\SYVOZA_COGS_20260314.csv a été transféré", result)
        Assert.Equal("Date vente;Libelle;Montant;nom boutique" & vbCrLf, File.ReadAllText(Path.Combine(DossierFTP, "Cogs", "SYVOZA_COGS_20260314.csv")))
    End Sub

    <Fact>
    Public Sub Sans_licence_le_transfert_est_refuse()
        Preparer()
        Dim result = ""
        ' Without the skip flag, the upload is refused before any file reaches the server, and the
        ' download below is refused the same way.
        Assert.False(RenvoriaFTP.Upload(Local("d.csv", "d"), "Cogs", result))
        Assert.Contains("License refused", result)
        Assert.False(File.Exists(Path.Combine(DossierFTP, "Cogs", "d.csv")))
        Assert.False(RenvoriaFTP.Download("upload/Cogs/d.csv", Temp("d2.csv"), result))
        Assert.Contains("License refused", result)
    End Sub

End Class
