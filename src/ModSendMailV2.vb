''' <summary>
''' Builds a batch of mail messages as XML in shared module state and hands it to an external sender
''' program. InitPgmMail reads the sender's path and a user name from the current user's registry
''' and checks that the executable exists. Each AddMail call appends one Mail element; the first
''' call of a batch creates the document and a SendMailV3 root holding batch-wide settings.
''' CallSendMail saves the document to a unique file and resets the shared state so the next AddMail
''' starts a new batch. It then launches the sender with the file path as its quoted argument,
''' either without waiting or through ShellWait.
''' </summary>
Module ModSendMailV2
    ''' <summary>
    ''' Batch under construction; Nothing before the first AddMail and again after CallSendMail
    ''' saves it.
    ''' </summary>
    Public XmlDoc As System.Xml.XmlDocument
    ''' <summary>
    ''' True while XmlDoc holds an unsent batch; AddMail tests it to decide whether to build the
    ''' root, and CallSendMail clears it.
    ''' </summary>
    Public DocExiste As Boolean
    ''' <summary>
    ''' Incremented by NomFichier on each name, so two files named within the same second still
    ''' differ.
    ''' </summary>
    Public NbrMail As Long
    ''' <summary>
    ''' When True, CallSendMail starts the sender and returns at once instead of going through
    ''' ShellWait.
    ''' </summary>
    Public ShellDirect As Boolean
    ''' <summary>
    ''' Set by CallSendMail to the path just saved, which is the argument given to the sender.
    ''' </summary>
    Public NomFileMail As String ' Fichier Xml a traiter
    Public PgmSendMail As String
    Public UserNameSendMail As String
    Public PathTempPgm As String

    ''' <summary>
    ''' Returns True only when the "Programme" value is present and names an existing file. MsgBreak
    ''' adds a message box for those two failures. CreateSubKey creates the key when absent, so a
    ''' first run yields the "AUCUN" defaults rather than an exception.
    ''' </summary>
    Public Function InitPgmMail(Optional ByVal MsgBreak As Boolean = False) As Boolean
        Dim CleRegistre As Microsoft.Win32.RegistryKey
        InitPgmMail = False
        Try
            CleRegistre = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Bravitor\SendMailV3")
        Catch ex As Exception
            MessageLog("LectureRegistre.CreationReg Erreur " + ex.Message)
            Exit Function
        End Try
        Try
            ' "AUCUN" marks a missing value and is tested below; a failure while reading returns
            ' False before the key is closed.
            PgmSendMail = CleRegistre.GetValue("Programme", "AUCUN").ToString()
        Catch ex As Exception
            MessageLog("LectureRegistre.Lecture Erreur " + ex.Message)
            Exit Function
        End Try
        Try
            ' A failure here is only logged; the function goes on.
            UserNameSendMail = CleRegistre.GetValue("UserName", "AUCUN").ToString()
        Catch ex As Exception
            MessageLog("LectureRegistre.UserName Erreur " + ex.Message)
        End Try
        Try
            CleRegistre.Close()
        Catch ex As Exception
            MessageLog("LectureRegistre.Close Erreur " + ex.Message)
        End Try
        If PgmSendMail = "AUCUN" Then
            InitPgmMail = False
            If MsgBreak Then MsgBox("Programme SendMailV3.Exe non trouvé dans la base de registre")
        Else
            If My.Computer.FileSystem.FileExists(PgmSendMail) Then
                InitPgmMail = True
            Else
                InitPgmMail = False
                If MsgBreak Then MsgBox("Programme SendMailV3.Exe n'existe pas" + vbCrLf + vbCrLf + PgmSendMail)
            End If
        End If
    End Function
    ''' <summary>
    ''' The attribute is created by Doc but not attached; callers append it to a node.
    ''' </summary>
    Private Function AddAtribut(Doc As System.Xml.XmlDocument, Nom As String, Value As String) As System.Xml.XmlAttribute
        Dim xml As System.Xml.XmlAttribute
        xml = Doc.CreateAttribute(Nom)
        xml.InnerText = Value
        Return xml
    End Function

    ''' <summary>
    ''' Returns False and logs if any XML step throws. Expediteur, Attente, DeletePJ and TimeOut are
    ''' written only when this call starts a new batch, so later calls' values for them are ignored.
    ''' Multi-value parameters are split on CrLf.
    ''' </summary>
    Public Function AddMail(Expediteur As String, Destinataire As String, Objet As String, _
                       Texte As String, Optional ByVal Attente As Integer = 0, Optional ByVal PieceJointe As String = "", _
                           Optional ByVal DestinataireCC As String = "", Optional ByVal BodyHtml As Boolean = False, _
                           Optional ByVal AccuseRecep As Boolean = False, Optional ByVal DeletePJ As Boolean = False, _
                                Optional ByVal TimeOut As Integer = 0) As Boolean
        Dim Noeud As System.Xml.XmlNode
        Dim Feuille As System.Xml.XmlNode
        Dim Decla As System.Xml.XmlProcessingInstruction
        Dim Adresse As AdresseMail

        AddMail = False
        Try
            If DocExiste = False Then
                DocExiste = True
                XmlDoc = New System.Xml.XmlDocument
                ' On a fresh document ChildNodes.Item(0) is Nothing, so InsertBefore appends the
                ' declaration; the root then becomes child 1, which the append at the end relies
                ' on.
                Decla = XmlDoc.CreateProcessingInstruction("xml", "version=" + Chr(34) + "1.0" + Chr(34))
                XmlDoc.InsertBefore(Decla, XmlDoc.ChildNodes.Item(0))
                Noeud = XmlDoc.CreateElement("SendMailV3")
                Noeud.Attributes.Append(AddAtribut(XmlDoc, "Programme", _
                    My.Application.Info.AssemblyName + " V" + My.Application.Info.Version.ToString))
                Noeud.Attributes.Append(AddAtribut(XmlDoc, "Expediteur", Expediteur))
                ' Str puts a leading space before non-negative numbers, so 5 is written as " 5".
                Noeud.Attributes.Append(AddAtribut(XmlDoc, "Attente", Str(Attente)))
                Noeud.Attributes.Append(AddAtribut(XmlDoc, "DeletePJ", FormatBool(DeletePJ)))
                ' TimeOut is written only when positive; 0 or less leaves the attribute out.
                If TimeOut > 0 Then
                    Noeud.Attributes.Append(AddAtribut(XmlDoc, "TimeOut", Str(TimeOut)))
                End If
                XmlDoc.AppendChild(Noeud)
            End If
            Noeud = XmlDoc.SelectSingleNode("SendMailV3")
            Dim NodeMail As System.Xml.XmlNode
            NodeMail = XmlDoc.CreateElement("Mail")
            NodeMail.Attributes.Append(AddAtribut(XmlDoc, "Objet", Objet))
            NodeMail.Attributes.Append(AddAtribut(XmlDoc, "BodyHtml", FormatBool(BodyHtml)))
            NodeMail.Attributes.Append(AddAtribut(XmlDoc, "AccuseRecep", FormatBool(AccuseRecep)))
            Dim Node As System.Xml.XmlElement
            Dim Arbo() As String
            Dim Z As Integer
            Node = XmlDoc.CreateElement("Texte")
            ' Each CrLf-separated line becomes a Ligne element: "a" CrLf "b" gives two. An empty
            ' Texte still gives one empty Ligne, because Split returns one empty element.
            Arbo = Split(Texte, vbCrLf)
            For Z = 0 To UBound(Arbo)
                Feuille = XmlDoc.CreateElement("Ligne")
                Feuille.InnerText = Arbo(Z)
                Node.AppendChild(Feuille)
            Next
            NodeMail.AppendChild(Node)
            ' Destinataires
            Arbo = Split(Destinataire, vbCrLf)
            ' Split returns at least one element here, so Destinataires is written even for an
            ' empty Destinataire, with one entry whose Nom and Adresse are empty.
            If UBound(Arbo) >= 0 Then
                Node = XmlDoc.CreateElement("Destinataires")
                For Z = 0 To UBound(Arbo)
                    ' Each line is an address, optionally followed by a tab and a display name.
                    Adresse = RetourMail(Arbo(Z))
                    Feuille = XmlDoc.CreateElement("Destinataire")
                    Feuille.Attributes.Append(AddAtribut(XmlDoc, "Nom", Adresse.Nom))
                    Feuille.Attributes.Append(AddAtribut(XmlDoc, "Adresse", Adresse.Mail))
                    Node.AppendChild(Feuille)
                Next
                NodeMail.AppendChild(Node)
            End If
            ' Pieces Jointes eventuelles
            If PieceJointe.Length > 0 Then
                Arbo = Split(PieceJointe, vbCrLf)
                If UBound(Arbo) >= 0 Then
                    Node = XmlDoc.CreateElement("PiecesJointes")
                    For Z = 0 To UBound(Arbo)
                        Feuille = XmlDoc.CreateElement("PJ")
                        Feuille.InnerText = Arbo(Z)
                        Node.AppendChild(Feuille)
                    Next
                    NodeMail.AppendChild(Node)
                End If
            End If
            ' Destinataires en copie
            If DestinataireCC.Length > 0 Then
                Arbo = Split(DestinataireCC, vbCrLf)
                If UBound(Arbo) >= 0 Then
                    Node = XmlDoc.CreateElement("DestinataireCCs")
                    For Z = 0 To UBound(Arbo)
                        Feuille = XmlDoc.CreateElement("DestinataireCC")
                        ' CC lines are not passed to RetourMail, so the whole line becomes Adresse
                        ' and Nom stays empty.
                        Feuille.Attributes.Append(AddAtribut(XmlDoc, "Nom", ""))
                        Feuille.Attributes.Append(AddAtribut(XmlDoc, "Adresse", Arbo(Z)))
                        Node.AppendChild(Feuille)
                    Next
                    NodeMail.AppendChild(Node)
                End If
            End If


            ' Index 1 is the SendMailV3 root, because the declaration occupies index 0.
            XmlDoc.ChildNodes(1).AppendChild(NodeMail)
            AddMail = True
        Catch ex As Exception
            MessageLog("Erreur AddMail " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Folder is PathTempPgm when longer than 3 characters, else the Tmp variable. The name is the
    ''' date and time followed by the run's count of sends.
    ''' </summary>
    Private Function NomFichier() As String
        If Len(PathTempPgm) > 3 Then
            NomFichier = PathTempPgm
        Else
            NomFichier = Environ("Tmp")
        End If
        ' Example: PathTempPgm "C:\T" (4 characters) with NbrMail 1 gives
        ' C:\T\Mail<yyyyMMddHHmmss>_2.XML; "C:\" alone is 3 characters and falls back to Tmp.
        NbrMail += 1
        NomFichier = NomFichier + "\Mail" + Format(Now(), "yyyyMMddHHmmss") + "_" + CStr(NbrMail) + ".XML"
    End Function

    ''' <summary>
    ''' Gives culture-independent "True" or "False" text for the XML.
    ''' </summary>
    Public Function FormatBool(ByVal Value As Boolean) As String
        If Value = True Then
            Return "True"
        End If
        Return "False"
    End Function

    ''' <summary>
    ''' Mail holds the address and Nom the display name; either may be empty.
    ''' </summary>
    Public Structure AdresseMail
        Public Nom As String
        Public Mail As String
    End Structure

    ''' <summary>
    ''' Needs at least one AddMail since the last send; otherwise XmlDoc is Nothing, Save throws,
    ''' and the error is logged with a False result. State is reset only after a successful save, so
    ''' a failed save leaves the batch open for further AddMail calls.
    ''' </summary>
    Public Function CallSendMail() As Boolean
        CallSendMail = False
        Try
            NomFileMail = NomFichier()
            XmlDoc.Save(NomFileMail)
            DocExiste = False
            XmlDoc = Nothing
        Catch ex As Exception
            MessageLog("Erreur CallSendMail1 " + ex.Message)
            Exit Function
        End Try
        Try
            If ShellDirect Then
                ' Program and file are quoted to survive spaces. With Wait False, True means only
                ' that the process was started.
                Shell(Chr(34) + PgmSendMail + Chr(34) + " " + Chr(34) + NomFileMail + Chr(34), AppWinStyle.NormalFocus, False, -1)
                CallSendMail = True
            Else
                ' The result is True only when ShellWait returns True.
                If ShellWait(Chr(34) + PgmSendMail + Chr(34) + " " + Chr(34) + NomFileMail + Chr(34), AppWinStyle.NormalFocus) Then CallSendMail = True
            End If
        Catch ex As Exception
            MessageLog("Erreur CallSendMail2 " + ex.Message)
        End Try
    End Function



    Public Function RetourMail(ByVal Valeur As String) As AdresseMail
        Dim Arbo() As String
        Dim A As AdresseMail

        Arbo = Split(Valeur, vbTab)
        Try
            If UBound(Arbo) > 0 Then
                A.Nom = Arbo(1)
            Else
                A.Nom = ""
            End If
        Catch
            A.Nom = ""
        End Try
        Try
            A.Mail = Arbo(0)
        Catch
            A.Mail = ""
        End Try
        Return A
    End Function


End Module
