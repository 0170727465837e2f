''' <summary>
''' Shared set-up of the tests: folders under the run's temp folder, registry values in the run's
''' own HOME, and recording scripts that stand for outside programs.
''' </summary>
Friend Module Outils
    Friend ReadOnly Temp As String = My.Computer.FileSystem.SpecialDirectories.Temp

    ''' <summary>
    ''' A fresh folder holding the files named, each file's text being its name.
    ''' </summary>
    Function NouveauDossier(ParamArray Fichiers() As String) As String
        Dim Dossier As String = Path.Combine(Temp, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dossier)
        For Each Nom In Fichiers
            File.WriteAllText(Path.Combine(Dossier, Nom), Nom)
        Next
        Return Dossier
    End Function

    ''' <summary>
    ''' Sets a string value under HKCU\SOFTWARE\Cle.
    ''' </summary>
    Sub Registre(Cle As String, Nom As String, Valeur As String)
        Using CleRegistre = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\" + Cle)
            CleRegistre.SetValue(Nom, Valeur)
        End Using
    End Sub

    ''' <summary>
    ''' Writes an executable script that appends each of its arguments, one a line, to Trace.
    ''' </summary>
    Sub ScriptEnregistreur(Chemin As String, Trace As String)
        File.WriteAllText(Chemin, "#!/bin/sh" + vbLf + "for a in ""$@""; do echo ""$a"" >> '" + Trace + "'; done" + vbLf)
        Process.Start("chmod", "+x """ + Chemin + """").WaitForExit()
    End Sub

    ''' <summary>
    ''' The lines of Trace once it holds Nombre of them, or what it holds after 10 seconds.
    ''' </summary>
    Function LignesTrace(Trace As String, Nombre As Integer) As String()
        Dim Lignes As String() = {}
        For i = 1 To 100
            If File.Exists(Trace) Then Lignes = File.ReadAllLines(Trace)
            If Lignes.Length >= Nombre Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return Lignes
    End Function
End Module
