Imports System.Net
Imports System.Net.Sockets
Imports SaveAsPDFPro
Imports SaveAsPDFPro.SaveAsPDFShared

''' <summary>The custom claim action against the claim service stand-in (stubs/ClaimService) on a loopback port.</summary>
Public Class ClaimActionTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temp folder, named with a dash-free GUID, so test classes never
    ''' share a store. Dispose deletes the whole tree, including the store and the service's data
    ''' file.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "claim_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Redemption is given the MAPI object of an Outlook application built over Root\Store. Mails
    ''' that PutMail writes as .eml files into Store\Inbox are read back through this session.
    ''' </summary>
    Private ReadOnly Session As Redemption.RDOSession
    ''' <summary>
    ''' The stub process is set only by StartService. It stays Nothing in a test that never calls
    ''' it, which is why Dispose checks it before killing.
    ''' </summary>
    Private Service As Diagnostics.Process

    Public Sub New()
        Dim app As New Microsoft.Office.Interop.Outlook.Application(Path.Combine(Root, "Store"))
        Session = New Redemption.RDOSession With {.MAPIOBJECT = app.GetNamespace("MAPI").MAPIOBJECT}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed only if it was started and has not already exited. The temp tree
        ' is then removed recursively.
        If Service IsNot Nothing AndAlso Not Service.HasExited Then Service.Kill()
        Directory.Delete(Root, True)
    End Sub

    Private Function PutMail(subject As String, received As String) As Redemption.RDOMail
        ' Each mail is a minimal plain-text message whose Received header and Date header carry
        ' the same time. A fresh GUID file name keeps two mails from overwriting each other.
        File.WriteAllText(Path.Combine(Root, "Store", "Inbox", Guid.NewGuid().ToString("N") & ".eml"), "Received: from mx.example.com by mail.example.com; " & received & vbCrLf &
            "From: Ann Smith <ann@example.com>" & vbCrLf & "To: Reports <reports@example.com>" & vbCrLf & "Subject: " & subject & vbCrLf & "Date: " & received & vbCrLf &
            "MIME-Version: 1.0" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & "The report is attached." & vbCrLf)
        ' The mail is found again by subject with First. Subjects must therefore be unique in the
        ' Inbox, and First throws if the store does not list the new file.
        Return Session.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox).Items.Cast(Of Redemption.RDOMail)().First(Function(m) m.Subject = subject)
    End Function

    ''' <summary>Starts the built ClaimService.exe under mono on a free loopback port with these data lines; returns its URL.</summary>
    Private Function StartService(ParamArray lines() As String) As String
        ' The search starts at the test binary's folder and climbs one level per pass until a
        ' stubs/ClaimService folder is found. If no ancestor holds it, GetDirectoryName ends at
        ' Nothing and Path.Combine throws.
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "ClaimService"))
            ' BaseDirectory ends with a separator, and GetDirectoryName of a path ending in a
            ' separator returns that same folder. Without TrimEnd the loop would never climb.
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' The bin folder is searched recursively, so whichever build configuration produced the
        ' executable is found. First throws if there is none.
        Dim exe = Directory.GetFiles(Path.Combine(dir, "stubs", "ClaimService", "bin"), "ClaimService.exe", SearchOption.AllDirectories).First()
        Dim data = Path.Combine(Root, "claims.txt")
        ' Each argument becomes one line of the data file the service is started with.
        File.WriteAllLines(data, lines)
        ' Binding to port 0 lets the OS pick a free loopback port. The listener is stopped right
        ' after reading the port so the service can bind it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' Standard output is redirected so the next line can read it. UseShellExecute must be
        ' False for redirection to work.
        Service = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" 10 120", exe, port, data)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The call blocks until the service prints its first line. That line serves as the ready
        ' signal, so the rule's URL answers before the first save.
        Service.StandardOutput.ReadLine()
        Return "http://127.0.0.1:" & port & "/"
    End Function

    ''' <summary>
    ''' Runs one conversion through CProcessPDF. If ProcessToPDF returns False, the assertion fails
    ''' with the process's ErrorText as its message. Otherwise the saved PDF path is returned.
    ''' </summary>
    Private Function Save(rule As CRule, mail As Redemption.RDOMail) As String
        Dim p As New CProcessPDF
        p.ProcessInfo.Rule = rule
        p.ProcessInfo.RdoSession = Session
        p.ProcessInfo.RDOMail = mail
        Assert.True(p.ProcessToPDF(), p.ProcessInfo.ErrorText)
        Return p.ProcessInfo.SavedFileName
    End Function

    <Fact>
    Public Sub ForwardsOnlyTheMailWhoseClaimNumberDiffersFromTheService()
        ' Each subject carries a claim number, and the received times are hours apart so the
        ' per-second stamp tells the three mails apart.
        Dim matching = PutMail("Report 2019-4471 received", "Tue, 14 May 2019 09:00:00 +0000")
        Dim differing = PutMail("Report 2019-5000 received", "Tue, 14 May 2019 11:30:00 +0000")
        Dim afternoon = PutMail("Report 2019-4480 received", "Tue, 14 May 2019 16:45:00 +0000")
        ' Formats a mail's received time to the second in sortable form. The service's data lines
        ' are keyed by this stamp.
        Dim stamp = Function(m As Redemption.RDOMail) m.ReceivedTime.ToString("yyyy-MM-ddTHH:mm:ss")
        ' Each data line pairs a mail's stamp with a claim number: the first uses a tab, the other
        ' two a semicolon. Only the differing mail's line names a number other than the one in its
        ' subject.
        Dim rule As New CRule With {.Enabled = True, .PDFFileOptionsRenameWanted = False, .PDFFileOptionsSaveFolder = Path.Combine(Root, "Out"), .CustomActionsWanted = True,
            .CustomActionsDebuggingWanted = True, .CustomActionsURL = StartService(stamp(matching) & vbTab & "2019-4471", stamp(differing) & ";2019-4471", stamp(afternoon) & ";2019-4480"),
            .CustomActionsSystemID = "PDF", .CustomActionsUserID = "robot", .CustomActionsPassword = "s&cret", .CustomActionsErrorEmailAddress = "claims@example.com"}
        ' A lambda is used so each call re-reads Sent Items and the counts reflect sends made
        ' since the previous check.
        Dim sent = Function() Session.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail).Items

        ' When the service returns the same claim number as the subject, nothing is forwarded,
        ' even across two saves.
        Save(rule, matching)
        Save(rule, afternoon)
        Assert.Equal(0, sent().Count)

        ' The forward's subject carries the claim number and stamp, and it goes to the rule's
        ' error address. Its body names both the subject's number and the service's. Attachments
        ' come in this order: the mail as <claim>.msg, then the saved PDF. Redemption collections
        ' are indexed from 1.
        Dim pdf = Save(rule, differing)
        Assert.Equal(1, sent().Count)
        Dim forward = sent()(1)
        Assert.Equal("Claim 2019-5000 report " & stamp(differing), forward.Subject)
        Assert.Equal("claims@example.com", forward.Recipients(1).Address)
        Assert.Equal("Claim Number = 2019-5000 Claim Number Server Return = 2019-4471", forward.Body.Trim())
        Assert.Equal({"2019-5000.msg", Path.GetFileName(pdf)}, forward.Attachments.Cast(Of Redemption.RDOAttachment)().Select(Function(a) a.FileName))
        ' An empty Outbox shows the forward was sent, not left queued.
        Assert.Equal(0, Session.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox).Items.Count)
    End Sub

End Class
