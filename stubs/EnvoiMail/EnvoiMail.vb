' STAND-IN for the outside mail program that GestionFichier launches (its path is the registry's
' Programme value). It is not that program: it reads the mail batch XML written by
' ModSendMailV2.CallSendMail and drops each mail as a .eml file, attachments included, in the
' folder that holds the XML, through SmtpClient's pickup folder. Nothing is sent on a network.
Module EnvoiMail
    ''' <summary>
    ''' Argument: the path of the batch XML. Returns 0 when every mail was written, else 1.
    ''' </summary>
    Function Main(Args() As String) As Integer
        Try
            ' The batch path is built with a backslash; here it is a folder separator.
            Dim FichierXml As String = IO.Path.GetFullPath(Args(0).Replace("\"c, IO.Path.DirectorySeparatorChar))
            Dim Doc As New System.Xml.XmlDocument
            Doc.Load(FichierXml)
            Dim Racine As System.Xml.XmlElement = Doc.DocumentElement
            Dim Expediteur As String = Racine.GetAttribute("Expediteur")
            Dim PiecesJointes As New List(Of String)
            Dim Smtp As New SmtpClient With {
                .DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory,
                .PickupDirectoryLocation = IO.Path.GetDirectoryName(FichierXml)}
            For Each NodeMail As System.Xml.XmlElement In Racine.SelectNodes("Mail")
                Using Message As New MailMessage()
                    Message.From = New MailAddress(Expediteur)
                    Message.Subject = NodeMail.GetAttribute("Objet")
                    Message.IsBodyHtml = NodeMail.GetAttribute("BodyHtml") = "True"
                    If NodeMail.GetAttribute("AccuseRecep") = "True" Then
                        Message.Headers.Add("Disposition-Notification-To", Expediteur)
                    End If
                    Dim Lignes As New List(Of String)
                    For Each Ligne As System.Xml.XmlNode In NodeMail.SelectNodes("Texte/Ligne")
                        Lignes.Add(Ligne.InnerText)
                    Next
                    Message.Body = String.Join(vbCrLf, Lignes)
                    For Each Dest As System.Xml.XmlElement In NodeMail.SelectNodes("Destinataires/Destinataire")
                        Message.To.Add(New MailAddress(Dest.GetAttribute("Adresse"), Dest.GetAttribute("Nom")))
                    Next
                    For Each Dest As System.Xml.XmlElement In NodeMail.SelectNodes("DestinataireCCs/DestinataireCC")
                        Message.CC.Add(New MailAddress(Dest.GetAttribute("Adresse"), Dest.GetAttribute("Nom")))
                    Next
                    For Each PJ As System.Xml.XmlNode In NodeMail.SelectNodes("PiecesJointes/PJ")
                        Message.Attachments.Add(New Attachment(PJ.InnerText))
                        PiecesJointes.Add(PJ.InnerText)
                    Next
                    Smtp.Send(Message)
                End Using
            Next
            If Racine.GetAttribute("DeletePJ") = "True" Then
                For Each PJ In PiecesJointes
                    IO.File.Delete(PJ)
                Next
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("EnvoiMail : " + ex.Message)
            Return 1
        End Try
    End Function
End Module
