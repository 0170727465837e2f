Imports System.IO.Compression
Imports GestionFichier

''' <summary>
''' The modules' rules that the jobs rest on: zip and unzip, the mail batch, the mail program's
''' set-up.
''' </summary>
Public Class TestsModules

    <Fact>
    Public Sub ZipListeFichier_PuisUnZip_RemplaceLesFichiers()
        Dim Source As String = NouveauDossier("LOG1.TXT", "MAIL2.XML")
        Dim Zip As String = Path.Combine(NouveauDossier(), "essai.zip")
        ' The tab-separated list mixes two real files with "court", a missing path and an empty
        ' last entry. Only the two existing files are stored, each under its bare file name.
        Dim Liste As String = String.Join(vbTab, {Path.Combine(Source, "LOG1.TXT"), "court", Path.Combine(Source, "absent.txt"), Path.Combine(Source, "MAIL2.XML"), ""})

        Assert.True(ModZip.ZipListeFichier(Liste, Zip))
        Using Archive = ZipFile.OpenRead(Zip)
            Assert.Equal({"LOG1.TXT", "MAIL2.XML"}, Archive.Entries.Select(Function(E) E.FullName))
        End Using
        ' A list with no existing file gives False.
        Assert.False(ModZip.ZipListeFichier("court" + vbTab + Path.Combine(Source, "absent.txt"), Zip))
        File.WriteAllText(Path.Combine(Temp, "LOG_TEMP.TXT"), "garde")
        ' Zipping into a folder that does not exist gives False and leaves the source file
        ' unchanged.
        Assert.False(ModZip.ZipListeFichier(Path.Combine(Temp, "LOG_TEMP.TXT"), Path.Combine(Source, "absent", "essai.zip")))
        Assert.Equal("garde", File.ReadAllText(Path.Combine(Temp, "LOG_TEMP.TXT")))

        Dim Cible As String = NouveauDossier("LOG1.TXT")
        File.WriteAllText(Path.Combine(Cible, "LOG1.TXT"), "ancien")
        ' UnZip overwrites the "ancien" text with the archived content and leaves an UnZip_*.XML
        ' in Temp.
        Assert.True(ModZip.UnZip(Zip, Cible + Path.DirectorySeparatorChar))
        Assert.Equal("LOG1.TXT", File.ReadAllText(Path.Combine(Cible, "LOG1.TXT")))
        Assert.Equal("MAIL2.XML", File.ReadAllText(Path.Combine(Cible, "MAIL2.XML")))
        Assert.NotEmpty(Directory.GetFiles(Temp, "UnZip_*.XML"))
    End Sub

    <Fact>
    Public Sub AddMail_DestinatairesCopieTexte_EtLotDeDeuxMail()
        ' RetourMail splits at tabs: the first field is the address, the second the name, and
        ' later fields are dropped.
        Assert.Equal({"Nom A", "a@x.fr"}, {ModSendMailV2.RetourMail("a@x.fr" + vbTab + "Nom A" + vbTab + "reste").Nom, ModSendMailV2.RetourMail("a@x.fr" + vbTab + "Nom A").Mail})
        ModSendMailV2.DocExiste = False
        Assert.True(ModSendMailV2.AddMail("moi@x.fr", "a@x.fr" + vbTab + "Nom A" + vbCrLf + "b@x.fr", "Un", "", DestinataireCC:="c@x.fr" + vbTab + "C"))
        Assert.True(ModSendMailV2.AddMail("autre@x.fr", "d@x.fr", "Deux", "l1" + vbCrLf + "l2"))
        Assert.Equal("c@x.fr" + vbTab + "C", ModSendMailV2.XmlDoc.SelectSingleNode("//DestinataireCC/@Adresse").Value)
        ' "true" is the shell command that exits at once, so CallSendMail launches something that
        ' does no work.
        ModSendMailV2.PgmSendMail = "true"
        ModSendMailV2.ShellDirect = True
        Assert.True(ModSendMailV2.CallSendMail())

        Dim Racine = Xml.Linq.XElement.Load(ModSendMailV2.NomFileMail)
        Assert.Equal("moi@x.fr", Racine.@Expediteur)
        Dim Mails = Racine.Elements("Mail").ToArray()
        Assert.Equal({"Un", "Deux"}, Mails.Select(Function(M) M.@Objet))
        Assert.Equal({"Nom A|a@x.fr", "|b@x.fr"}, Mails(0).Element("Destinataires").Elements("Destinataire").Select(Function(D) D.@Nom + "|" + D.@Adresse))
        Assert.Equal("", Assert.Single(Mails(0).Element("DestinataireCCs").Elements("DestinataireCC")).@Nom)
        ' An empty text still yields one empty Ligne.
        Assert.Equal("", Assert.Single(Mails(0).Element("Texte").Elements("Ligne")).Value.Trim())
        Assert.Equal({"l1", "l2"}, Mails(1).Element("Texte").Elements("Ligne").Select(Function(L) L.Value))
        ' Removing the batch keeps it out of Temp, where other tests expect to find a single Mail
        ' file.
        File.Delete(ModSendMailV2.NomFileMail)
    End Sub

    <Fact>
    Public Sub InitPgmMail_VraiSeulementSiLeProgrammeExiste()
        ' InitPgmMail is False with no key and False for a path that does not exist. It is True
        ' only once the registered program file exists.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Bravitor", False)
        Assert.False(ModSendMailV2.InitPgmMail())
        Dim Programme As String = Path.Combine(NouveauDossier("envoi.exe"), "envoi.exe")
        Registre("Bravitor\SendMailV3", "Programme", Programme + ".absent")
        Assert.False(ModSendMailV2.InitPgmMail())
        Registre("Bravitor\SendMailV3", "Programme", Programme)
        Assert.True(ModSendMailV2.InitPgmMail())
    End Sub
End Class
