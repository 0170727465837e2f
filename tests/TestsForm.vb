Imports System.IO.Compression
Imports System.Windows.Forms

''' <summary>
''' The jobs of the main window, through Form1 shown as the program shows it.
''' </summary>
Public Class TestsForm
    Implements IDisposable
    ''' <summary>
    ''' The window under test. Ouvre creates it, so each test calls Ouvre before it uses Noms, Coche
    ''' or any control of F. Dispose frees the window only when a test created it.
    ''' </summary>
    Private F As Form1

    ''' <summary>
    ''' No work folder nor mail program is registered, and the temp folder holds no mail file.
    ''' </summary>
    Public Sub New()
        ' Clearing the three EXPOPC keys and Bravitor starts each test with no work folder and no
        ' mail program registered. The False argument keeps DeleteSubKeyTree from throwing when a
        ' key is absent.
        For Each Cle In {"EXPOPC4.6", "EXPOPC4.5", "EXPOPC4", "Bravitor"}
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\" + Cle, False)
        Next
        ' Earlier runs leave Mail and SendMail files in Temp, and the list would show them. The
        ' send test's Assert.Single on Mail*.XML also relies on this clean-up. Names are compared
        ' in upper case, so "Mail4.XML" is caught too.
        For Each Fichier In Directory.GetFiles(Temp)
            Dim Nom As String = Path.GetFileName(Fichier).ToUpper()
            If Nom.StartsWith("MAIL") OrElse Nom.StartsWith("SENDMAIL") Then File.Delete(Fichier)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If F IsNot Nothing Then F.Dispose()
    End Sub

    ''' <summary>
    ''' Registers Dossier under Cle and shows the window.
    ''' </summary>
    Private Sub Ouvre(Dossier As String, Optional Cle As String = "EXPOPC4.6")
        ' The folder is registered before Form1 is built because the tests expect the list to be
        ' filled when the window opens.
        Registre(Cle, "DossierJob", Dossier)
        F = New Form1()
        F.Show()
    End Sub

    ''' <summary>
    ''' Item texts in the list's current order, which the sorting and deletion tests check.
    ''' </summary>
    Private Function Noms() As String()
        Return F.LstV1.Items.Cast(Of ListViewItem).Select(Function(Item) Item.Text).ToArray()
    End Function

    ''' <summary>
    ''' Sets every row, and unchecks the rows not named, so no earlier check carries over.
    ''' </summary>
    Private Sub Coche(ParamArray NomsCoches() As String)
        For Each Item As ListViewItem In F.LstV1.Items
            Item.Checked = NomsCoches.Contains(Item.Text)
        Next
    End Sub

    <Fact>
    Public Sub Demarrage_ListeDossierJobEtTemp()
        ' notes.txt sits in the work folder but must not be listed. It also serves as the
        ' registered mail program: an existing file is enough for the tests to expect Send to be
        ' enabled.
        Dim Dossier As String = NouveauDossier("LOG1.TXT", "MAIL2.XML", "SENDMAIL3.XML", "notes.txt")
        File.WriteAllText(Path.Combine(Temp, "Mail4.XML"), "t")
        File.WriteAllText(Path.Combine(Temp, "SENDMAIL5.XML"), "t")
        Registre("Bravitor\SendMailV3", "Programme", Path.Combine(Dossier, "notes.txt"))
        Registre("Bravitor\SendMailV3", "UserName", "moi@exemple.fr")
        Ouvre(Dossier)

        Dim Lignes = F.LstV1.Items.Cast(Of ListViewItem).ToDictionary(Function(Item) Item.Text)
        ' The rows cover the LOG, MAIL and SENDMAIL files of the work folder plus the Mail and
        ' SendMail files of Temp. The keys are sorted, so the list's own order does not matter
        ' here.
        Assert.Equal({"LOG1.TXT", "MAIL2.XML", "Mail4.XML", "SENDMAIL3.XML", "SENDMAIL5.XML"}, Lignes.Keys.OrderBy(Function(Nom) Nom))
        For Each Nom In {"LOG1.TXT", "MAIL2.XML", "SENDMAIL3.XML"}
            Dim Info As New FileInfo(Path.Combine(Dossier, Nom))
            ' A work-folder row has four columns: the name, the last write time as CStr renders
            ' it, the length in bytes, and "E". Rows from Temp carry "T" in the fourth column
            ' instead.
            Assert.Equal({Nom, CStr(Info.LastWriteTime), CStr(Info.Length), "E"}, Lignes(Nom).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(S) S.Text))
        Next
        Assert.Equal("T", Lignes("Mail4.XML").SubItems(3).Text)
        Assert.Equal("T", Lignes("SENDMAIL5.XML").SubItems(3).Text)
        Assert.True(F.BtnSend.Enabled)
        Assert.Equal("moi@exemple.fr", F.TxtExpediteur.Text)
    End Sub

    <Theory>
    <InlineData("EXPOPC4.5")>
    <InlineData("EXPOPC4")>
    Public Sub Demarrage_CleAncienne_SansProgrammeMail(Cle As String)
        ' Under an older key the work folder is still listed. Because the registered program file
        ' does not exist, Send stays disabled and the sender box shows "AUCUN".
        Registre("Bravitor\SendMailV3", "Programme", Path.Combine(Temp, "absent.exe"))
        Ouvre(NouveauDossier("LOG1.TXT"), Cle)

        Assert.Equal({"LOG1.TXT"}, Noms())
        Assert.False(F.BtnSend.Enabled)
        Assert.Equal("AUCUN", F.TxtExpediteur.Text)
    End Sub

    <Fact>
    Public Sub Supprimer_EffaceLesFichiersCoches()
        Dim Dossier As String = NouveauDossier("LOG1.TXT", "LOG2.TXT", "MAIL3.XML")
        Ouvre(Dossier)
        Coche("LOG1.TXT", "MAIL3.XML")

        ' Delete removes the checked files from disk and their rows from the list. Unchecked files
        ' stay in both.
        F.BtnDelete.PerformClick()

        Assert.Equal({"LOG2.TXT"}, Directory.GetFiles(Dossier).Select(Function(C) Path.GetFileName(C)))
        Assert.Equal({"LOG2.TXT"}, Noms())
    End Sub

    <Fact>
    Public Sub Supprimer_FichierDisparu_EcritLeJournal()
        Dim Dossier As String = NouveauDossier("LOG1.TXT")
        Ouvre(Dossier)
        Coche("LOG1.TXT")
        ' The file vanishes before the click, so the deletion fails. The test expects a line
        ' naming its path in a .log file under Temp, and the row still leaves the list.
        File.Delete(Path.Combine(Dossier, "LOG1.TXT"))

        F.BtnDelete.PerformClick()

        Dim Journal As String = String.Join("", Directory.GetFiles(Temp, "*.log").Select(Function(C) File.ReadAllText(C)))
        Assert.Contains("Erreur suppression fichier " + Path.Combine(Dossier, "LOG1.TXT"), Journal)
        Assert.Empty(Noms())
    End Sub

    <Fact>
    Public Sub Tous_CocheEtDecocheChaqueLigne()
        Ouvre(NouveauDossier("LOG1.TXT", "LOG2.TXT", "MAIL3.XML"))

        ' Checking or unchecking ChkTous gives every row that same state.
        F.ChkTous.Checked = True
        Assert.All(F.LstV1.Items.Cast(Of ListViewItem), Sub(Item) Assert.True(Item.Checked))
        F.ChkTous.Checked = False
        Assert.All(F.LstV1.Items.Cast(Of ListViewItem), Sub(Item) Assert.False(Item.Checked))
    End Sub

    <Fact>
    Public Sub Vieux_CocheLesFichiersDe365JoursEtPlus()
        Dim Dossier As String = NouveauDossier("LOG1.TXT", "LOG2.TXT", "LOG3.TXT")
        ' Ages of 365 and 364 days mark the edge: only LOG1.TXT is old enough to be checked by
        ' ChkVieux. Unchecking ChkVieux then drops only that check, and the manual check on
        ' LOG3.TXT survives.
        File.SetLastWriteTime(Path.Combine(Dossier, "LOG1.TXT"), Now.AddDays(-365))
        File.SetLastWriteTime(Path.Combine(Dossier, "LOG2.TXT"), Now.AddDays(-364))
        Ouvre(Dossier)
        Coche("LOG3.TXT")

        F.ChkVieux.Checked = True
        Assert.Equal({"LOG1.TXT", "LOG3.TXT"}, F.LstV1.CheckedItems.Cast(Of ListViewItem).Select(Function(Item) Item.Text).OrderBy(Function(Nom) Nom))
        F.ChkVieux.Checked = False
        Assert.Equal({"LOG3.TXT"}, F.LstV1.CheckedItems.Cast(Of ListViewItem).Select(Function(Item) Item.Text))
    End Sub

    <Fact>
    Public Sub TriColonne_OrdonneParLeTexteDeLaColonne()
        Dim Dossier As String = NouveauDossier()
        ' The contents are 2, 1 and 3 bytes long, so ordering by size puts c, b, a: the reverse of
        ' ordering by name.
        File.WriteAllText(Path.Combine(Dossier, "LOG_b.TXT"), "22")
        File.WriteAllText(Path.Combine(Dossier, "LOG_c.TXT"), "1")
        File.WriteAllText(Path.Combine(Dossier, "LOG_a.TXT"), "333")
        Ouvre(Dossier)
        ' OnColumnClick is protected, so reflection calls it to raise ColumnClick the way a header
        ' click would.
        Dim ClicColonne = Sub(Colonne As Integer) GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(F.LstV1, {New ColumnClickEventArgs(Colonne)})

        ClicColonne(0)
        Assert.Equal({"LOG_a.TXT", "LOG_b.TXT", "LOG_c.TXT"}, Noms())
        ClicColonne(2)
        Assert.Equal({"LOG_c.TXT", "LOG_b.TXT", "LOG_a.TXT"}, Noms())
    End Sub

    <Fact>
    Public Sub Ouvrir_PasseChaqueFichierCocheAXdgOpen()
        Dim Dossier As String = NouveauDossier("LOG1.TXT", "LOG2.TXT", "MAIL3.XML")
        Dim Bin As String = NouveauDossier()
        ' A recording script named xdg-open is put first on PATH. Open then hands its paths to the
        ' script instead of opening them. Finally restores PATH even if an assertion fails.
        ScriptEnregistreur(Path.Combine(Bin, "xdg-open"), Path.Combine(Bin, "trace"))
        Dim PathAvant As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Bin + ":" + PathAvant)
        Try
            Ouvre(Dossier)
            Coche("LOG1.TXT", "MAIL3.XML")
            F.BtnOpen.PerformClick()

            ' The lines may arrive in any order, so they are sorted. LignesTrace waits up to 10
            ' seconds for both.
            Assert.Equal({"LOG1.TXT", "MAIL3.XML"}.Select(Function(Nom) Path.Combine(Dossier, Nom)), LignesTrace(Path.Combine(Bin, "trace"), 2).OrderBy(Function(L) L))
        Finally
            Environment.SetEnvironmentVariable("PATH", PathAvant)
        End Try
    End Sub

    <Fact>
    Public Sub EnvoiMail_ZippeEtLanceLeProgrammeMail()
        Dim Dossier As String = NouveauDossier("LOG1.TXT", "MAIL2.XML", "SENDMAIL3.XML")
        Dim Programme As String = Path.Combine(Dossier, "envoi.sh")
        ' envoi.sh only records its arguments and stands in for the registered mail program.
        ScriptEnregistreur(Programme, Path.Combine(Dossier, "trace"))
        Registre("Bravitor\SendMailV3", "Programme", Programme)
        Ouvre(Dossier)
        Coche("LOG1.TXT", "SENDMAIL3.XML")
        F.TxtExpediteur.Text = "moi@exemple.fr"

        F.BtnSend.PerformClick()

        ' The checked files are zipped into Fichiers.Zip in Temp, and that zip is the one
        ' attachment.
        Dim Zip As String = Path.Combine(Temp, "Fichiers.Zip")
        Using Archive = ZipFile.OpenRead(Zip)
            Assert.Equal({"LOG1.TXT", "SENDMAIL3.XML"}, Archive.Entries.Select(Function(E) E.FullName).OrderBy(Function(Nom) Nom))
        End Using
        Dim Lot As String = Assert.Single(Directory.GetFiles(Temp, "Mail*.XML"))
        Dim Racine = Xml.Linq.XElement.Load(Lot)
        Assert.Equal("moi@exemple.fr", Racine.@Expediteur)
        ' DeletePJ is "True", so the mail program is asked to delete the attachment once it has
        ' written the mails.
        Assert.Equal("True", Racine.@DeletePJ)
        Dim Mail = Assert.Single(Racine.Elements("Mail"))
        Assert.Equal("Fichier de travail ExpoPC", Mail.@Objet)
        Assert.Equal(Split(GestionFichier.ModGestionFichier.InfoBase(), vbCrLf).Select(Function(L) L.Trim()), Mail.Element("Texte").Elements("Ligne").Select(Function(L) L.Value.Trim()))
        Assert.Equal(Zip, Assert.Single(Mail.Element("PiecesJointes").Elements("PJ")).Value)
        ' The program's only argument joins Temp and the batch name with a backslash rather than
        ' with Path.Combine.
        Assert.Equal({Temp + "\" + Path.GetFileName(Lot)}, LignesTrace(Path.Combine(Dossier, "trace"), 1))
    End Sub
End Class
