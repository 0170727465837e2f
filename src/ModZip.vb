' Zips and unzips files with System.IO.Compression, keeping an XML trace of each operation in the
' temp folder. One shared trace document serves both directions: AddNode resets it to a ModZip
' root naming the archive and folder, and AddXmlMsg appends timestamped Trace entries under that
' root. ZipListeFichier zips a tab-separated list one file at a time through ZipFiles, creating
' the archive for the first file and updating it afterwards. When a direct add fails, it retries
' from a copy in the temp folder. UnZip deletes existing files that extraction would overwrite,
' extracts, and saves its trace under a numbered name; ZipErreur carries error text back to
' callers.
Imports System.io
Imports System.io.Compression

Module ModZip
    ''' <summary>
    ''' Assigned only on failures, so after a success it may still hold text from an earlier call.
    ''' </summary>
    Public ZipErreur As String
    ''' <summary>
    ''' Its first child must be the ModZip root that AddNode creates before AddXmlMsg is called.
    ''' </summary>
    Private ZipXmlTrace As New System.Xml.XmlDocument
    ''' <summary>
    ''' Name of the archive the current trace belongs to; UnZip blanks it so the next ZipFiles call
    ''' starts a new trace.
    ''' </summary>
    Private SaveNomZip As String = ""
    ''' <summary>
    ''' Count of UnZip calls, used to number their trace files.
    ''' </summary>
    Private IdXml As Integer

    Private Function AddAtribut(Doc As System.Xml.XmlDocument, Nom As String, Value As String) As System.Xml.XmlAttribute
        Dim xml As System.Xml.XmlAttribute
        xml = Doc.CreateAttribute(Nom)
        xml.InnerText = Value
        Return xml
    End Function

    ''' <summary>
    ''' Appends under ChildNodes(0), so AddNode must have run first. Entries read "&lt;Now&gt; -
    ''' text".
    ''' </summary>
    Private Sub AddXmlMsg(ByRef Texte As String)
        Dim Feuille As System.Xml.XmlNode
        Feuille = ZipXmlTrace.CreateElement("Trace")
        Feuille.Attributes.Append(AddAtribut(ZipXmlTrace, "Msg", Now.ToString() + " - " + Texte))
        ZipXmlTrace.ChildNodes(0).AppendChild(Feuille)
    End Sub

    ''' <summary>
    ''' RemoveAll clears the whole document, discarding the previous trace before the new root is
    ''' added; errors are swallowed.
    ''' </summary>
    Private Sub AddNode(ByRef Fichier As String, ByRef DirDest As String)
        Dim Feuille As System.Xml.XmlElement
        Feuille = ZipXmlTrace.CreateElement("ModZip")
        Try
            If ZipXmlTrace.ChildNodes.Count > 0 Then
                ZipXmlTrace.RemoveAll()
            End If
        Catch ex As Exception
        End Try

        Try
            Feuille = ZipXmlTrace.CreateElement("ModZip")
            Feuille.Attributes.Append(AddAtribut(ZipXmlTrace, "Fichier", Fichier))
            Feuille.Attributes.Append(AddAtribut(ZipXmlTrace, "DirDest", DirDest))
            ZipXmlTrace.AppendChild(Feuille)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text after the last backslash: "C:\a\b.zip" gives "b.zip", and a name with no
    ''' backslash comes back unchanged.
    ''' </summary>
    Private Function ExtraireNomFile(ByRef NomFile As String) As String
        Try
            Dim Arbo() As String
            Arbo = Split(NomFile, "\")
            ExtraireNomFile = Arbo(Arbo.Length - 1)
        Catch ex As Exception
            ExtraireNomFile = NomFile
        End Try

    End Function

    ''' <summary>
    ''' A failed delete is recorded only in the trace and returns False.
    ''' </summary>
    Public Function Un_ZipKIll(ByVal FileName As String) As Boolean
        Try
            Kill(FileName)
            Un_ZipKIll = True
        Catch ex As Exception
            Un_ZipKIll = False

            AddXmlMsg("Erreur Suppression")
        End Try

    End Function


    ''' <summary>
    ''' True when Chemin resolves inside Dossier. The appended separator keeps "C:\Data" from
    ''' matching "C:\DataX\f". An empty Dossier means the current directory, and any resolution
    ''' error gives False.
    ''' </summary>
    Private Function CheminDansDossier(ByVal Dossier As String, ByVal Chemin As String) As Boolean
        Try
            Dim Base As String = Path.GetFullPath(If(String.IsNullOrEmpty(Dossier), ".", Dossier))
            If Not Base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then Base += Path.DirectorySeparatorChar.ToString()
            Dim Complet As String = Path.GetFullPath(Chemin)
            Return Complet.StartsWith(Base, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DirDest is joined to entry names by plain concatenation, so it should end with a separator:
    ''' "C:\Out\" + "a\b.txt". ExtractToDirectory throws on an existing file, which is why matching
    ''' files are deleted first.
    ''' </summary>
    Public Function UnZip(ByRef NomFichierZip As String, ByRef DirDest As String) As Boolean
        Dim DirTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\"
        AddNode(NomFichierZip, DirDest)
        SaveNomZip = "" ' the next ZipFiles starts its own trace
        Dim tempo As String

        Try
            Using archive As ZipArchive = ZipFile.OpenRead(NomFichierZip)
                For Each entry As ZipArchiveEntry In archive.Entries
                    ' Only entries that resolve inside DirDest and already exist there are
                    ' deleted.
                    If CheminDansDossier(DirDest, DirDest + entry.FullName) AndAlso My.Computer.FileSystem.FileExists(DirDest + entry.FullName) Then
                        AddXmlMsg("Suppression avant extraction " + DirDest + entry.FullName)
                        Un_ZipKIll(DirDest + entry.FullName)
                    End If
                Next
                AddXmlMsg("Extraction vers " + DirDest)
                archive.ExtractToDirectory(DirDest)
                For Each entry As ZipArchiveEntry In archive.Entries
                    AddXmlMsg("Fichier décompressé " + DirDest + entry.FullName) ' Journal pour la trace
                Next
            End Using
            UnZip = True
        Catch ex As Exception
            ' The file named here, IdXml + 1, matches the increment made just before the trace is
            ' saved.
            tempo = "UnZip Erreur : " + ex.Message + " voir trace dans ..\Temp\Unzip_" + CStr(IdXml + 1) + ".Xml"
            ZipErreur = tempo
            AddXmlMsg(tempo)
            UnZip = False
        End Try
        Try
            ' The trace is saved whether extraction succeeded or failed.
            IdXml += 1
            tempo = DirTemp + "UnZip_" + CStr(IdXml) + ".XML"
            ZipXmlTrace.Save(tempo)
        Catch ex As Exception
            ZipErreur = "UnZip.SaveXML" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Entries of 5 characters or fewer are skipped silently, and missing files are logged and
    ''' skipped. Flag is False for the first file, so the archive is recreated, and True afterwards.
    ''' The loop stops at the first failure, and a list with no zipped file returns False.
    ''' </summary>
    Public Function ZipListeFichier(ListeFichier As String, NomZip As String) As Boolean
        Dim Flag As Boolean = False
        ZipListeFichier = False
        Dim items() As String
        Dim DirTemp As String

        items = Split(ListeFichier, vbTab)
        For Each X In items
            If X.Length > 5 Then
                If My.Computer.FileSystem.FileExists(X) Then
                    Dim Nom As Structure_Nom_Fichier
                    Nom = TableauNom(X)
                    MessageLog("Zip fichier " + X)
                    Try
                        ' Flag is set before the retry, so the retry runs in Update mode, which
                        ' opens the archive or creates it when absent.
                        If Not ZipFiles(Nom.Dossier, Nom.NomFile, NomZip, Flag) Then
                            Flag = True
                            ' On va copier le fichier dans temp au cas où accés interdit (client Outlook)
                            DirTemp = My.Computer.FileSystem.SpecialDirectories.Temp
                            ' CopyFile does not overwrite, so an earlier copy with the same name
                            ' is removed first; a listed file that is itself in the temp folder is
                            ' kept, and the copy then fails.
                            If My.Computer.FileSystem.FileExists(IO.Path.Combine(DirTemp, Nom.NomFile)) AndAlso Not String.Equals(IO.Path.GetFullPath(X), IO.Path.GetFullPath(IO.Path.Combine(DirTemp, Nom.NomFile)), StringComparison.OrdinalIgnoreCase) Then
                                MessageLog("Supprime copie temporaire " + IO.Path.Combine(DirTemp, Nom.NomFile))
                                Kill(IO.Path.Combine(DirTemp, Nom.NomFile))
                            End If
                            MessageLog("Copie fichier vers " + IO.Path.Combine(DirTemp, Nom.NomFile))
                            Try
                                ' The source path is rebuilt from the folder and name returned by
                                ' TableauNom.
                                My.Computer.FileSystem.CopyFile(IO.Path.Combine(Nom.Dossier, Nom.NomFile), IO.Path.Combine(DirTemp, Nom.NomFile))
                            Catch ex As Exception
                                ZipErreur = "Erreur Copie " + ex.Message
                                ZipListeFichier = False
                                Exit For
                            End Try

                            If Not ZipFiles(DirTemp, Nom.NomFile, NomZip, Flag) Then
                                ZipListeFichier = False
                                Exit For

                            End If

                            Try
                                MessageLog("Suppression fichier temporaire")
                                ' The temp copy is removed after it has been zipped; a failed
                                ' delete is only logged.
                                Kill(IO.Path.Combine(DirTemp, Nom.NomFile))
                            Catch ex As Exception
                                MessageLog("Erreur Suppression fichier temporaire " + ex.Message)
                            End Try
                        End If
                        ZipListeFichier = True
                        Flag = True  ' pour compactage 2eme fichier ajout ZIP existant
                    Catch ex As Exception
                        ZipListeFichier = False
                        Exit For
                    End Try

                Else
                    MessageLog("ZipListeFichier Fichier n'existe pas " + X)

                End If

            End If
        Next
    End Function

    ''' <summary>
    ''' AjoutDansZIP False recreates NomZip; True adds the file to it. The trace is reset only when
    ''' NomZip differs from the previous call or an UnZip came between, so calls for one archive
    ''' accumulate in one trace.
    ''' </summary>
    Public Function ZipFiles(DossierFichier As String, NomFichier As String, NomZip As String, ByVal AjoutDansZIP As Boolean) As Boolean
        Dim DirTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\"
        Dim TypeTraitement As ZipArchiveMode
        Dim tempo As String

        Try

            If SaveNomZip <> NomZip Then
                SaveNomZip = NomZip
                AddNode(NomZip, DossierFichier)
            End If
            ' Update adds to the existing archive. Create mode fails on an existing file, so the
            ' old archive is deleted first.
            If AjoutDansZIP Then
                TypeTraitement = ZipArchiveMode.Update
            Else
                AddXmlMsg("Création fichier ZIP " + NomZip)
                TypeTraitement = ZipArchiveMode.Create
                If My.Computer.FileSystem.FileExists(NomZip) Then
                    AddXmlMsg("Suppression avant extraction " + NomZip)
                    My.Computer.FileSystem.DeleteFile(NomZip)
                End If
            End If
            Using archive As ZipArchive = ZipFile.Open(NomZip, TypeTraitement)
                AddXmlMsg("Zip fichier " + NomFichier)
                ' The entry name is the bare file name, so no folders are stored, and adding the
                ' same name again in Update mode produces a second entry.
                archive.CreateEntryFromFile(Path.Combine(DossierFichier, NomFichier), NomFichier, CompressionLevel.Fastest)
            End Using
            ZipFiles = True
        Catch ex As Exception
            ZipErreur = ex.Message + vbCrLf + "Fichier a zipper=" + Path.Combine(DossierFichier, NomFichier) + vbCrLf + "Fichier Zip=" + NomZip
            AddXmlMsg(ex.Message)
            ZipFiles = False
        End Try
        ' Trace
        Try

            ' Example: NomZip "C:\x\out.zip" gives <Temp>\out.zip.XML, overwritten on each call
            ' for that archive.
            tempo = DirTemp + ExtraireNomFile(NomZip) + ".XML"

            ZipXmlTrace.Save(tempo)
        Catch ex As Exception
            ZipErreur = "Zip.SaveXML" + ex.Message
        End Try

    End Function

End Module
