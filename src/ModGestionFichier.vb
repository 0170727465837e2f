Module ModGestionFichier
#Region "Structure_de_donnees"
    Structure Structure_Nom_Fichier
        Dim Dossier As String
        Dim NomFile As String
    End Structure
#End Region
#Region "Fonction_API"
    ''' <summary>
    ''' Hands the file to the program the system opens it with for Verbe; on Unix through
    ''' xdg-open. True when that program was started.
    ''' </summary>
    Public Function ShellDoc(ByVal Fichier As String, ByVal Verbe As String) As Boolean
        Try
            Dim Info As ProcessStartInfo
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Info = New ProcessStartInfo("xdg-open", Chr(34) + Fichier + Chr(34))
            Else
                Info = New ProcessStartInfo(Fichier) With {.Verb = Verbe, .UseShellExecute = True}
            End If
            Process.Start(Info)
            Return True
        Catch ex As Exception
            MessageLog("Erreur ShellDoc " + Fichier + " " + ex.Message)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Splits at the last backslash or slash, and the folder keeps it: "C:\A\b.txt" gives "C:\A\" and
    ''' "b.txt". With neither the folder is "" and the name is the whole string. A Nothing
    ''' input returns both empty.
    ''' </summary>
    Public Function TableauNom(ByVal Chaine As String) As Structure_Nom_Fichier
        ' Traitement de la chaine 
        ' Retourne dossier et nom de fichier
        Dim temp As Structure_Nom_Fichier
        Try
            Dim ParentID As Integer
            ' Recherche du dernier \ ou /
            ParentID = Math.Max(InStrRev(Chaine, "\"), InStrRev(Chaine, "/"))
            temp.Dossier = Chaine.Substring(0, ParentID)
            ' Nom fichier
            temp.NomFile = Chaine.Substring(ParentID, Chaine.Length - ParentID)
        Catch ex As Exception
            temp.Dossier = ""
            temp.NomFile = ""
        End Try
        Return temp
    End Function
    ''' <summary>
    ''' Appends the time-stamped message to the program's log in the temp folder; a failure to
    ''' write is ignored.
    ''' </summary>
    Public Sub MessageLog(Texte As String)
        Try
            My.Computer.FileSystem.WriteAllText(IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, My.Application.Info.AssemblyName + ".log"), Now.ToString() + " - " + Texte + vbCrLf, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each lookup is guarded so that a failure puts its error text in the mail body instead of
    ''' stopping the send.
    ''' </summary>
    Public Function InfoBase() As String

        Dim VersionOS As String = My.Computer.Info.OSVersion
        Dim NomComputer As String
        Try
            NomComputer = My.Computer.Name
        Catch ex As Exception
            NomComputer = "NomComputer Erreur " & ex.Message
        End Try
        Dim VersionCOS As String
        Try
            VersionCOS = My.Computer.Info.OSFullName
        Catch ex As Exception
            VersionCOS = "VersionOS Erreur " & ex.Message
        End Try
        InfoBase = "Envoi des fichiers de travail d'ExpoPC " & vbCrLf & vbCrLf &
                        "Version GestionFichier V" & My.Application.Info.Version.ToString &
                        vbCrLf & "VersionOS = " & VersionCOS & "/ " & VersionOS &
                   vbCrLf & "NomComputer = " & NomComputer &
                vbCrLf & "Dossier = " & My.Application.Info.DirectoryPath
    End Function
End Module
