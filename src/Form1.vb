' Lists work files in a checkable ListView and acts on the checked rows. Load tries three registry
' keys in turn to find the job folder, takes the user's temp folder as the second folder, and
' fills the list. The Delete, Open and Send buttons each pass one action to LectureListe. The Type
' column ("E" or "T") records which folder a row came from, so LectureListe can rebuild the full
' path. Send gathers the paths into ListePJ, zips them, and hands the archive to the mail
' routines.
Imports Microsoft.VisualBasic.FileIO
Public Class Form1
    ''' <summary>
    ''' Holds "AUCUN" when the registry value is absent, and Load treats that as folder not found.
    ''' </summary>
    Private DossierJob As String
    Private DossierTemp As String
    ''' <summary>
    ''' Tab-separated full paths, each followed by a tab. Only LectureListe("SEND") fills it, so
    ''' BtnSend_Click must empty it first.
    ''' </summary>
    Private ListePJ As String

    ''' <summary>
    ''' Like matches the whole name, so "SENDMAIL1.XML" fits only the SENDMAIL*.XML pattern and not
    ''' MAIL*.XML, and no file is listed twice.
    ''' </summary>
    Private Sub ChargeListe()
        LstV1.Items.Clear()
        AddLigne(DossierJob, "LOG*.TXT", "E")
        AddLigne(DossierJob, "MAIL*.XML", "E")
        AddLigne(DossierJob, "SENDMAIL*.XML", "E")
        AddLigne(DossierTemp, "MAIL*.XML", "T")
        AddLigne(DossierTemp, "SENDMAIL*.XML", "T")

    End Sub
    ''' <summary>
    ''' CreateSubKey opens the key under the current user, or creates it. After any error DossierJob
    ''' keeps its previous value.
    ''' </summary>
    Public Sub LectureRegistre(NomRegistre As String)
        Dim Registre As Microsoft.Win32.RegistryKey
        Try
            Registre = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(NomRegistre)
        Catch ex As Exception
            MessageLog("LectureRegistre.CreationReg Erreur " & ex.Message)
            Exit Sub
        End Try
        Try
            DossierJob = Registre.GetValue("DossierJob", "AUCUN")
        Catch ex As Exception
            MessageLog("LectureRegistre.Lecture Erreur " & ex.Message)
            Exit Sub
        End Try
        Try
            Registre.Close()
        Catch ex As Exception
            MessageLog("LectureRegistre.Close Erreur " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The date is stored as text in the current culture, and ChkVieux parses it back. An
    ''' exception, such as a missing folder, stops the rows for this folder only. Rows already added
    ''' stay.
    ''' </summary>
    Private Sub AddLigne(Dossier As String, Pat As String, TypeDossier As String)
        Dim LibDate As String
        Dim LibTaille As Long
        Try
            ' Names match the upper-case pattern whatever their case, as on Windows.
            For Each FileName In My.Computer.FileSystem.GetFiles(Dossier).Where(Function(Nom) UCase(IO.Path.GetFileName(Nom)) Like Pat)
                LibDate = My.Computer.FileSystem.GetFileInfo(FileName).LastWriteTime
                LibTaille = My.Computer.FileSystem.GetFileInfo(FileName).Length
                Dim LstItem As New ListViewItem()
                With LstItem
                    .Text = My.Computer.FileSystem.GetFileInfo(FileName).Name
                    .SubItems.Add(LibDate)
                    .SubItems.Add(LibTaille)
                    .SubItems.Add(TypeDossier)
                End With
                LstV1.Items.Add(LstItem)
            Next
        Catch ex As Exception
            MessageLog("Erreur AddLigne : " & ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Any Type other than "E" resolves to the temp folder.
    ''' </summary>
    Private Sub LectureListe(Choix As String)
        For i = 0 To LstV1.Items.Count - 1
            With LstV1.Items(i)
                If .Checked Then
                    Dim LibDossier As String
                    If .SubItems(3).Text = "E" Then
                        LibDossier = DossierJob
                    Else
                        LibDossier = DossierTemp
                    End If
                    Dim LibF As String = System.IO.Path.Combine(LibDossier, .Text)
                    Select Case Choix
                        Case "DELETE"
                            Try
                                My.Computer.FileSystem.DeleteFile(LibF)
                            Catch ex As Exception
                                MessageLog("Erreur suppression fichier " & LibF & " " & ex.Message)
                            End Try
                        Case "SEND"
                            ' For example, two checked rows give
                            ' "C:\J\LOG1.TXT<tab>C:\T\MAIL2.XML<tab>".
                            ListePJ &= LibF & vbTab
                        Case "OPEN"
                            ShellDoc(LibF, "open")
                    End Select
                End If
            End With
        Next
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = "Gestion fichier de travail ExpoPC V" & My.Application.Info.Version.ToString

        LstV1.Columns.Add("Nom", 500)
        LstV1.Columns.Add("Date", 150)
        LstV1.Columns.Add("Taille", 100)
        LstV1.Columns.Add("Type", 50)
        ' Tries the newest key first and falls back to older ones only while the value is still
        ' missing.
        LectureRegistre("SOFTWARE\EXPOPC4.6")
        If DossierJob = "AUCUN" Then
            LectureRegistre("SOFTWARE\EXPOPC4.5")
            If DossierJob = "AUCUN" Then
                LectureRegistre("SOFTWARE\EXPOPC4")
            End If
        End If
        If DossierJob = "AUCUN" Then
            MsgBox("Dossier EXPOPC non trouvé dans la base de registre")
            ' Leaves the list empty and the Send button disabled.
            Exit Sub
        End If
        DossierTemp = My.Computer.FileSystem.SpecialDirectories.Temp
        ChargeListe()
        ' Send stays disabled unless mail initialisation succeeds.
        If InitPgmMail(False) Then
            BtnSend.Enabled = True
        End If
        TxtExpediteur.Text = UserNameSendMail
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click
        LectureListe("DELETE")
        ' Reloads so that deleted files disappear. Files whose deletion failed remain listed.
        ChargeListe()
    End Sub

    Private Sub BtnOpen_Click(sender As Object, e As EventArgs) Handles BtnOpen.Click
        LectureListe("OPEN")

    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        Dim LibFileData As String = System.IO.Path.Combine(DossierTemp, "Fichiers.Zip")

        If TxtExpediteur.Text = "AUCUN" Then
            MsgBox("UserName non enregistré dans SendMailV3" & vbCrLf & "mettre votre adresse mail dans la zone Expediteur")
            Exit Sub
        End If
        If TxtExpediteur.Text.Length = 0 Then
            MsgBox("Mettre votre adresse mail dans la zone Expediteur")
            Exit Sub
        End If
        ListePJ = ""
        LectureListe("SEND")
        ' With nothing checked the length is 0 and nothing is sent. A single short path such as
        ' "C:\T\A.TXT" plus its tab is 11 characters and is also skipped.
        If ListePJ.Length > 20 Then
            ShellDirect = True
            ' Each step runs only if the previous one returned True: zip to Fichiers.Zip in temp,
            ' queue the mail with it as attachment, then send.
            If ZipListeFichier(ListePJ, LibFileData) Then
                If AddMail(TxtExpediteur.Text, "destinataire@fichiers.example", "Fichier de travail ExpoPC", InfoBase(), 0, LibFileData, "", False, False, True, 0) Then
                    If Not CallSendMail() Then
                        MsgBox("Erreur Appel SendMailV3")
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub ChkTous_CheckedChanged(sender As Object, e As EventArgs) Handles ChkTous.CheckedChanged
        For Each lstItem As ListViewItem In LstV1.Items
            lstItem.Checked = ChkTous.Checked
        Next


    End Sub
    ''' <summary>
    ''' Each click builds a new comparer for the clicked column index.
    ''' </summary>
    Private Sub ColumnClick(o As Object, e As ColumnClickEventArgs) _
            Handles LstV1.ColumnClick
        ' Set the ListViewItemSorter property to a new ListViewItemComparer 
        ' object.
        LstV1.ListViewItemSorter = New ClsLstVItemSort.ListViewItemComparer(e.Column)
    End Sub

    ''' <summary>
    ''' Only rows last written more than 364 days ago follow the box. A file 400 days old is
    ''' toggled, while one 30 days old keeps its state.
    ''' </summary>
    Private Sub ChkVieux_CheckedChanged(sender As Object, e As EventArgs) Handles ChkVieux.CheckedChanged
        Dim LibDate As Date
        For Each lstItem As ListViewItem In LstV1.Items
            LibDate = lstItem.SubItems(1).Text
            If DateDiff(DateInterval.Day, LibDate, Now) > 364 Then
                lstItem.Checked = ChkVieux.Checked
            End If
        Next


    End Sub
End Class
