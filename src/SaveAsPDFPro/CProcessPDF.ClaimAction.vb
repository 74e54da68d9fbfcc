Imports Redemption
Imports MSXML2
Imports ElnetoShared
Imports System.Security

Namespace SaveAsPDFPro
Partial Public Class CProcessPDF

    ''' <summary>
    ''' Asks the rule's claim service for the claim number it holds for the report timestamp.
    ''' The service's message and claim number come back in the two ByRef arguments; a service
    ''' that can't be reached or fails leaves its reason in message.
    ''' </summary>
    Public Sub DoSendSoapXML(ByVal reportTimestamp As String, ByVal claimNumber As String, ByRef message As String, ByRef serverClaimNumber As String)

        ' LineOfError holds the stage reached (2, 4, 6 or 8), not a source line; the PROC_ERR box
        ' shows it so the failing stage can be told apart.
        Dim LineOfError As Integer
        On Error GoTo PROC_ERR

        LineOfError = 2
        Dim rule = ProcessInfo.Rule
        ' Every value goes through SecurityElement.Escape, so characters such as < or & in a
        ' timestamp, user or claim number are written as entities and cannot break the envelope's
        ' XML.
        Dim xmlSent As String = String.Concat("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><GetClaimNumber>",
            "<SystemID>", SecurityElement.Escape(rule.CustomActionsSystemID), "</SystemID><UserID>", SecurityElement.Escape(rule.CustomActionsUserID), "</UserID><Password>", SecurityElement.Escape(rule.CustomActionsPassword), "</Password>",
            "<ReportTimestamp>", SecurityElement.Escape(reportTimestamp), "</ReportTimestamp><ClaimNumber>", SecurityElement.Escape(claimNumber), "</ClaimNumber></GetClaimNumber></soap:Body></soap:Envelope>")
        ' The request is written to the log only when the rule asks for debugging.
        If rule.CustomActionsDebuggingWanted Then WriteToLog("DoSendSoapXML", "Process #" & ProcessInfo.ProcessNumber & " Request to " & rule.CustomActionsURL & ": " & xmlSent)

        LineOfError = 4
        Dim http As New ServerXMLHTTP60
        ' False makes the request synchronous, so send returns only after the reply has arrived
        ' and status and responseText can be read straight away.
        http.open("POST", rule.CustomActionsURL, False)
        http.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
        http.setRequestHeader("SOAPAction", "GetClaimNumber")
        http.send(xmlSent)

        LineOfError = 6
        If rule.CustomActionsDebuggingWanted Then WriteToLog("DoSendSoapXML", "Process #" & ProcessInfo.ProcessNumber & " Reply " & http.status & ": " & http.responseText)
        Dim doc As New DOMDocument60
        ' OrElse means loadXML runs only on status 200. A non-200 status or a body that is not
        ' well-formed XML sets message and returns with serverClaimNumber untouched.
        If http.status <> 200 OrElse Not doc.loadXML(http.responseText) Then
            message = "Claim service at " & rule.CustomActionsURL & " answered with status " & http.status
            Exit Sub
        End If

        LineOfError = 8
        ' "//ClaimNumber" takes the first element of that name anywhere in the reply. When an
        ' element is missing, that ByRef argument keeps whatever the caller passed in.
        Dim node As IXMLDOMNode = doc.selectSingleNode("//ClaimNumber")
        If node IsNot Nothing Then serverClaimNumber = node.text
        node = doc.selectSingleNode("//Message")
        If node IsNot Nothing Then message = node.text
        WriteToLog("DoSendSoapXML", "Process #" & ProcessInfo.ProcessNumber & " Claim " & claimNumber & " server claim " & serverClaimNumber & " message " & message)
        Exit Sub

PROC_ERR:
        ' Any runtime error in the steps above lands here, so message carries the error's
        ' description and a box also reports the stage reached.
        message = "Claim service call to " & ProcessInfo.Rule.CustomActionsURL & " failed: " & Err.Description
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineOfError & ". Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.DoSendSoapXML")

    End Sub

    ''' <summary>
    ''' Sends a new mail from the Outbox to the rule's error address, with the claim number and
    ''' timestamp in its subject, the reason in its body, and the mail copy and the PDF attached.
    ''' </summary>
    Public Sub SendEmail(rdoSession As RDOSession, ByVal claimNumber As String, ByVal reportTimestamp As String, ByVal reason As String, ByVal emailCopyPath As String, ByVal pdfPath As String)

        Dim LineOfError As Integer
        On Error GoTo PROC_ERR

        LineOfError = 2
        ' The new item is created in the Outbox of the session passed in, with the plain mail
        ' class "IPM.Note".
        Dim myMail As RDOMail = rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox).Items.Add("IPM.Note")
        myMail.Subject = "Claim " & claimNumber & " report " & reportTimestamp
        myMail.Body = reason
        myMail.Recipients.Add(ProcessInfo.Rule.CustomActionsErrorEmailAddress)

        LineOfError = 4
        ' If an attachment cannot be added, control jumps to PROC_ERR with stage 4, before Save
        ' and Send run.
        myMail.Attachments.Add(emailCopyPath)
        myMail.Attachments.Add(pdfPath)
        myMail.Save()

        LineOfError = 6
        myMail.Send()
        WriteToLog("SendEmail", "Process #" & ProcessInfo.ProcessNumber & " Sent claim " & claimNumber & " to " & ProcessInfo.Rule.CustomActionsErrorEmailAddress & ": " & reason)
        Exit Sub

' Failures are only shown in a message box, and nothing is returned, so the caller is not told
' that sending failed.
PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineOfError & ". Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SendEmail")

    End Sub

End Class
End Namespace
