Imports System.Reflection
Imports ElnetoInterfaceEngine
Imports Example
Imports SaveAsPDFPro
Imports SaveAsPDFPro.SaveAsPDFShared

' The module's jobs driven as the example host drives them, each test on its own store, app data folder and output folder.
Public Class ModuleJobTests
    Implements IDisposable
    ''' <summary>
    ''' Every test gets a fresh root holding the store, the output folder and the app data folder,
    ''' so nothing carries over between tests.
    ''' </summary>
    ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "sap-" & Guid.NewGuid().ToString("N"))
    ReadOnly Out As String = Path.Combine(Dir, "out")
    ReadOnly AppData As String = Path.Combine(Dir, "appdata")
    ''' <summary>
    ''' Every HostEngine made through Host is kept so Dispose can stop its timer and unhook its
    ''' module.
    ''' </summary>
    ReadOnly Hosts As New List(Of HostEngine)
    ReadOnly Title As String = ElnetoShared.YSUtil_GetAppTitle()
    ''' <summary>
    ''' The registry section is used with Title in SaveSetting and GetSetting, both here and in the
    ''' tests.
    ''' </summary>
    Const Section As String = "SaveAsPDFPro"

    Public Sub New()
        ' The app data folder is created before SAVEASPDF_APPDATA points at it, so Log.txt and the
        ' rules file have somewhere to go.
        Directory.CreateDirectory(AppData)
        Environment.SetEnvironmentVariable("SAVEASPDF_APPDATA", AppData)
        ' Both settings are written before any host or module is created.
        SaveSetting(Title, Section, "ExceptionSuppressSuccessWanted", "True")
        SaveSetting(Title, Section, "ExceptionSuppressWarningsWanted", "True")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' CProcessPDF's progress events are Shared: a module left hooked to them would get the next test's events.
        For Each h In Hosts
            ' The ?. is needed because Timer returns Nothing for a module whose timer was never
            ' started.
            Timer(h)?.Stop()
            ' Setting a WithEvents property to Nothing removes the module's handlers from the old
            ' CProcessPDF. This is done for every non-public instance property of that type.
            For Each p In GetType(CSaveAsPDFPro).GetProperties(BindingFlags.NonPublic Or BindingFlags.Instance).Where(Function(x) x.PropertyType Is GetType(CProcessPDF))
                p.SetValue(h.Module, Nothing)
            Next
        Next
        Environment.SetEnvironmentVariable("SAVEASPDF_APPDATA", Nothing)
        ' An IOException, such as a file still held open, is swallowed so cleanup never fails the
        ' test.
        Try
            Directory.Delete(Dir, True)
        Catch ex As IOException
        End Try
    End Sub

    ' A host over this test's store with a new module; Open also runs YSStartup and YSExplorerOpen.
    Function Host(Optional open As Boolean = True) As HostEngine
        ' Hosts share this test's store path but each gets a new module, and host output is
        ' discarded.
        Dim h As New HostEngine(Path.Combine(Dir, "store")) With {.Out = TextWriter.Null, .Module = New CSaveAsPDFPro()}
        Hosts.Add(h)
        If open Then
            ' Both calls must return 0 for the host to count as open.
            Assert.Equal(0, h.Module.YSStartup(h))
            Assert.Equal(0, h.Module.YSExplorerOpen(h.App.ActiveExplorer()))
        End If
        Return h
    End Function

    Sub Mail(folder As String, fileName As String, subject As String, Optional sent As Date = #1/5/2026 9:15:00 AM#, Optional body As String = "Please pay soon.",
             Optional from As String = "Alice Archer <alice@example.com>", Optional [to] As String = "Bob Baker <bob@example.com>", Optional type As String = "plain")
        Dim d = Path.Combine(Dir, "store", folder)
        Directory.CreateDirectory(d)
        ' The Date header is the given local time converted to UTC in RFC 1123 form. Tests that
        ' pass Now-relative times rely on it round-tripping to the same instant. The type
        ' parameter picks text/plain or text/html.
        File.WriteAllText(Path.Combine(d, fileName), "From: " & from & vbCrLf & "To: " & [to] & vbCrLf & "Subject: " & subject & vbCrLf & "Date: " & sent.ToUniversalTime().ToString("r") & vbCrLf &
                          "MIME-Version: 1.0" & vbCrLf & "Content-Type: text/" & type & "; charset=utf-8" & vbCrLf & vbCrLf & body & vbCrLf)
    End Sub

    Function Rule(tag As String, Optional h As HostEngine = Nothing, Optional folder As String = Nothing) As CRule
        ' Both save folders end in "/", which is why paths such as Out & "/Case 7/" appear in
        ' assertions. "<subject>" as the rename keyword names each PDF after its subject.
        Dim r As New CRule With {.Enabled = True, .Tag = tag, .PDFFileOptionsSaveFolder = Out & "/", .PDFFileOptionsSaveAttachmentsFolder = Out & "/", .PDFFileOptionsRenameKeywords = "<subject>"}
        If folder IsNot Nothing Then
            ' When folder is given, h must be given too. The folder is resolved through that host,
            ' and its name, IDs and path are copied into the rule's monitored list.
            Dim f = h.Folder(folder)
            r.MonitoredFolderList.Add(New COutlookFolder With {.Name = f.Name, .EntryId = f.EntryID, .StoreId = f.StoreID, .FullPathName = f.FolderPath})
        End If
        Return r
    End Function

    Shared Function SaveRules(ParamArray rules As CRule()) As CRules
        Dim rs As New CRules
        For Each r In rules
            rs.Add(r)
        Next
        ' The collection is saved to the rules file that modules and LoadRules read. The test
        ' fails if Save returns False.
        Assert.True(rs.Save(""))
        Return rs
    End Function

    Shared Function LoadRules() As CRules
        Dim rs As New CRules
        Assert.True(rs.Load(""))
        Return rs
    End Function

    Function Saved() As String()
        ' Bare file names are sorted ordinally so array comparisons are deterministic. If Out does
        ' not exist, the result is an empty array.
        Return If(Directory.Exists(Out), Directory.GetFiles(Out).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray(), {})
    End Function

    ' The module's timer, reached through its WithEvents fields; Nothing until it was first started.
    Shared Function Timer(h As HostEngine) As Windows.Forms.Timer
        Dim t = FieldOf(h.Module, "_m_TimedRuleTimer")
        ' The inner _m_timer field is read only when the wrapper field holds an object.
        Return If(t Is Nothing, Nothing, FieldOf(t, "_m_timer"))
    End Function

    Shared Function FieldOf(o As Object, name As String) As Object
        ' Only non-public instance fields declared on the object's runtime type are found. A wrong
        ' name makes GetField return Nothing, and GetValue then throws.
        Return o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    ' Answers the next modal dialogs (save prompts) as the user does: True accepts what it proposes, False cancels.
    Shared Sub AnswerDialogs(ParamArray accept As Boolean())
        ' answered holds the last dialog handled, so a dialog still closing is not answered twice.
        ' n indexes accept.
        Dim answered As Windows.Forms.Form = Nothing, n = 0
        ' A WinForms timer ticks only while a message loop runs. Here that is the modal dialog's
        ' own loop, on the thread that opened it.
        Dim t As New Windows.Forms.Timer With {.Interval = 10}
        AddHandler t.Tick, Sub()
                               Dim d = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(f) f.Modal AndAlso f IsNot answered)
                               If d Is Nothing Then Return
                               answered = d
                               ' Accepting clicks the dialog's AcceptButton, so the dialog must
                               ' have one. Cancelling simply closes it.
                               If accept(n) Then d.AcceptButton.PerformClick() Else d.Close()
                               n += 1
                               ' The timer stops after the last planned answer. If fewer dialogs
                               ' appear, it keeps ticking harmlessly.
                               If n = accept.Length Then t.Stop()
                           End Sub
        t.Start()
    End Sub

    <Fact>
    Public Sub StartupRecordsAddInIdAndTellsWhoItIs()
        ' AddInId is cleared first, so the assertions show that YSStartup itself writes it.
        SaveSetting(Title, Section, "AddInId", "")
        Dim h = Host(open:=False)
        Assert.Equal(0, h.Module.YSStartup(h))
        ' Startup stores "66" as AddInId, and the module's Key reports the same value.
        Assert.Equal("66", GetSetting(Title, Section, "AddInId"))
        Assert.Equal("66", h.Module.Key)
        Assert.Equal("SaveAsPDFPro", h.Module.RegistryName)
        Assert.Equal("Save As PDF Pro", h.Module.FriendlyName)
        ' The reported version is the assembly's own version.
        Assert.Equal(GetType(CSaveAsPDFPro).Assembly.GetName().Version.ToString(), h.Module.Version)
    End Sub

    <Fact>
    Public Sub ExplorerOpenWritesDefaultsOrSubscribesWatchedFoldersAndStartsTheTimer()
        Dim h = Host()
        ' With no rules file yet, opening the explorer adds buttons 1 and 3, subscribes to
        ' nothing, starts no timer, and writes the six default rules checked below.
        Assert.Equal({1, 3}, h.ExplorerButtons)
        Assert.Empty(h.Subscriptions)
        Assert.Null(Timer(h))
        Dim defaults = LoadRules()
        Assert.Equal({"Save As PDF (toolbar button)", "Save As PDF Portfolio (toolbar button)", "Windows Monolithic Conversion (options button)",
                      "Windows PDF Portfolio Conversion (options button)", "Windows PDF Process Now Conversion (options button)",
                      "Windows PDF Process MSG Now Conversion (options button)"}, Enumerable.Range(0, defaults.Count).Select(Function(i) defaults.Item(i).Tag))

        ' The Reports folder must exist on disk before Rule resolves it through h.Folder.
        Mail("Reports", "a.eml", "Report")
        Dim timed = Rule("Timed", h, "Reports")
        timed.EnabledTimedRuleWanted = True
        ' Two rules watch Inbox and a timed one watches Reports. A second host reads this file on
        ' open.
        SaveRules(Rule("Watch", h, "Inbox"), timed, Rule("Watch too", h, "Inbox"))
        Dim h2 = Host()
        Assert.Equal({1, 3}, h2.ExplorerButtons)
        ' Each watched folder is subscribed once as "EntryID|StoreID". Inbox appears once although
        ' two rules watch it, and the timed rule's folder is subscribed as well.
        Assert.Equal({h.Folder("Inbox").EntryID & "|" & h.Folder("Inbox").StoreID, h.Folder("Reports").EntryID & "|" & h.Folder("Reports").StoreID}, h2.Subscriptions)
        Assert.True(Timer(h2).Enabled)
        ' Enabled timed rules start the timer at 300000 ms, which is five minutes.
        Assert.Equal(300000, Timer(h2).Interval)
    End Sub

    <Fact>
    Public Sub InspectorOpenAddsAButtonForSentMailOnlyThatSavesTheMailOpenInIt()
        Mail("Inbox", "sent.eml", "Sent one")
        Mail("Inbox", "other.eml", "Selected one")
        Mail("Drafts", "draft.eml", "Not sent yet")
        SaveRules(Rule("Save As PDF (toolbar button)"))
        Dim h = Host()
        ' Opening an inspector on the Inbox mail returns 0 and adds button 2.
        Assert.Equal(0, h.Module.YSInspectorOpen(New Microsoft.Office.Interop.Outlook.Inspector(h.Item("Inbox", "sent.eml"))))
        Assert.Equal({2}, h.InspectorButtons)
        h.Module.YSInspectorOpen(New Microsoft.Office.Interop.Outlook.Inspector(h.Item("Drafts", "draft.eml")))
        ' The Drafts mail's inspector adds no second button.
        Assert.Equal({2}, h.InspectorButtons)

        h.SelectItems("Inbox", "other.eml")
        h.App.ActiveInspector = New Microsoft.Office.Interop.Outlook.Inspector(h.Item("Inbox", "sent.eml"))
        ' Button 2 saves the mail in the active inspector, not the explorer selection: "Sent one"
        ' is saved while "Selected one" is selected.
        Assert.Equal(1, h.Module.YSButtonAction(2, False))
        Assert.Equal({"Sent one.pdf"}, Saved())
        ' With no inspector in front the click fails before the progress form is made; the next click still runs.
        h.App.ActiveInspector = Nothing
        ' Messages are cleared so the assertion sees only this click's messages.
        h.Messages.Clear()
        Assert.Equal(0, h.Module.YSButtonAction(2, False))
        Assert.Equal({"EngineQueue: SaveAsPDFPro; Status:Busy", "EngineQueue: SaveAsPDFPro; Status:Ready"}, h.Messages)
        h.App.ActiveInspector = New Microsoft.Office.Interop.Outlook.Inspector(h.Item("Inbox", "other.eml"))
        Assert.Equal(1, h.Module.YSButtonAction(2, False))
        ' The earlier failure leaves the module usable, and the next inspector's mail is saved
        ' alongside the first.
        Assert.Equal({"Selected one.pdf", "Sent one.pdf"}, Saved())
    End Sub

    <Fact>
    Public Sub SaveAsPdfButtonSavesEachSelectedMailAsTheRuleNamesIt()
        Mail("Inbox", "1.eml", "Invoice 1001")
        ' The question mark in "Lunch?" is expected to become "_" in the file name.
        Mail("Inbox", "2.eml", "Lunch?", from:="Carol Cole <carol@example.com>")
        Mail("Inbox", "3.eml", "Not selected")
        Dim r = Rule("Save As PDF (toolbar button)")
        r.PDFFileOptionsRenameKeywords = "<sender name> - <subject>"
        SaveRules(r)
        Dim h = Host()
        h.SelectItems("Inbox", "1.eml", "2.eml")
        Assert.Equal(1, h.Module.YSButtonAction(1, False))
        ' Only the two selected mails are saved, each named by the rule's keywords.
        Assert.Equal({"Alice Archer - Invoice 1001.pdf", "Carol Cole - Lunch_.pdf"}, Saved())
        Assert.All(Saved(), Sub(n) Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(Out, n)).Substring(0, 4)))
        ' The engine sees Busy then Ready exactly once for the whole batch, not once per mail.
        Assert.Equal({"EngineQueue: SaveAsPDFPro; Status:Busy", "EngineQueue: SaveAsPDFPro; Status:Ready"}, h.Messages)
    End Sub

    <Fact>
    Public Sub SaveAsPdfButtonCancelledAtTheSecondPromptWaitsForTheFirstMail()
        Mail("Inbox", "1.eml", "First")
        Mail("Inbox", "2.eml", "Second")
        Dim r = Rule("Save As PDF (toolbar button)")
        r.PDFFileOptionsPromptBeforeFolderSaveWanted = True
        SaveRules(r)
        Dim h = Host()
        h.SelectItems("Inbox", "1.eml", "2.eml")
        ' Out exists before the click, and the prompts are answered by AnswerDialogs.
        Directory.CreateDirectory(Out)
        ' The first prompt is accepted and the second cancelled.
        AnswerDialogs(True, False)
        Assert.Equal(0, h.Module.YSButtonAction(1, False))
        ' The click returns 0, and the only file left in Out is Second.pdf.
        Assert.Equal({"Second.pdf"}, Saved())
        Assert.Equal({"EngineQueue: SaveAsPDFPro; Status:Busy", "EngineQueue: SaveAsPDFPro; Status:Ready"}, h.Messages)
    End Sub

    <Fact>
    Public Sub PortfolioButtonPutsBothMailsInThePortfolio()
        Mail("Inbox", "1.eml", "Invoice 1001")
        Mail("Inbox", "2.eml", "Lunch")
        Dim r = Rule("Save As PDF Portfolio (toolbar button)")
        ' Save-all-as-one is turned off so each mail becomes its own PDF inside the portfolio.
        r.PDFFileOptionsSaveAllAsOneWanted = False
        r.PDFFileOptionsPortfolioWanted = True
        r.PortfolioSettingsPDFPortfolioFileName = Path.Combine(Out, "Portfolio.pdf")
        SaveRules(r)
        Dim h = Host()
        h.SelectItems("Inbox", "1.eml", "2.eml")
        Assert.Equal(1, h.Module.YSButtonAction(3, False))
        Dim pdf As New iTextSharp.text.pdf.PdfReader(Path.Combine(Out, "Portfolio.pdf"))
        Dim files = pdf.Catalog.GetAsDict(iTextSharp.text.pdf.PdfName.Names).GetAsDict(iTextSharp.text.pdf.PdfName.Embeddedfiles).GetAsArray(iTextSharp.text.pdf.PdfName.Names)
        ' The Names array alternates name and file spec, so even indices hold the names and Size \
        ' 2 counts the pairs.
        Assert.Equal({"Invoice 1001.pdf", "Lunch.pdf"}, Enumerable.Range(0, files.Size \ 2).Select(Function(i) files.GetAsString(i * 2).ToUnicodeString()).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub ArrivingMailIsSavedWhenItMatchesAndTheEngineHearsHowItWent()
        ' The unopened host only resolves Inbox for the rule. It never subscribes or starts a
        ' timer.
        Dim h0 = Host(open:=False)
        Dim r = Rule("Invoices", h0, "Inbox")
        r.ConditionTypeAllWanted = False
        r.ConditionTypeSubjectWanted = True
        ' With the all-mail condition off, only subjects matching the regex ^Invoice are saved.
        r.ConditionSubjectValue = "^Invoice"
        SaveRules(r)
        Dim h = Host()
        Dim f = h.Folder("Inbox")
        Assert.Equal({f.EntryID & "|" & f.StoreID}, h.Subscriptions)
        ' Each call writes a mail, clears the message list, and raises an arrival for it. It
        ' returns that event's messages joined by LF so the regexes below can match across lines.
        Dim arrive = Function(fileName As String, subject As String)
                         Mail("Inbox", fileName, subject)
                         h.Messages.Clear()
                         Assert.Equal(0, h.Module.YSItemEvent(EventSelectors.EventSelectorType.olITEM_ARRIVE, h.Item("Inbox", fileName), False, f.EntryID, f.StoreID))
                         Return String.Join(vbLf, h.Messages)
                     End Function
        ' The \1 backreference requires Done to carry the same ID that Processing announced.
        Assert.Matches("Status:Processing; (\S+)\n.*Status:Busy\n.*Status:Done; \1; Complete\n.*Status:Ready$", arrive("1.eml", "Invoice 1001"))
        Assert.Equal({"Invoice 1001.pdf"}, Saved())
        ' A non-matching mail still ends with Done, but nothing is saved for it.
        Assert.Contains("Status:Done", arrive("2.eml", "Lunch"))
        Assert.Equal({"Invoice 1001.pdf"}, Saved())
        Directory.Delete(Out, True)
        ' A file now sits where Out should be, so saving fails and the engine hears Error and then
        ' Ready.
        File.WriteAllText(Out, "a file where the folder should be")
        Assert.Matches("Status:Error; \S+; Error .+\n.*Status:Ready$", arrive("3.eml", "Invoice 1002"))
        ' A Bates number with letters stops the save in SaveOneItem itself: the engine hears an error, not Done.
        File.Delete(Out)
        r.ActionsWatermarkFooterWanted = True
        r.ActionsWatermarkFooterLeft = "Bates Number"
        r.PDFFileOptionsBates = "ABC0001"
        ' The rule is saved again and the next arrival uses the change without a new host.
        SaveRules(r)
        Assert.Matches("Status:Error; \S+; Error .+\n.*Status:Ready$", arrive("4.eml", "Invoice 1003"))
        ' Nothing is saved, so Out is never created and Saved returns an empty array.
        Assert.Empty(Saved())
    End Sub

    <Fact>
    Public Sub MailArrivingWhileAnotherIsSavedIsTurnedAwayNotWaitedFor()
        SaveRules(Rule("All", Host(open:=False), "Inbox"))
        Mail("Inbox", "1.eml", "First")
        Mail("Inbox", "2.eml", "Second")
        Dim h = Host()
        Dim f = h.Folder("Inbox")
        ' The module's private busy flag is True while a save is in progress. Both the tick and
        ' the guard below read or set it.
        Dim busy = GetType(CSaveAsPDFPro).GetField("_ProcessPDFBusy", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The host hands over the second arrival while the first one pumps messages, on the same thread.
        Dim t As New Windows.Forms.Timer With {.Interval = 10}
        AddHandler t.Tick, Sub()
                               ' The tick waits until the first save has set the flag, then fires
                               ' once.
                               If Not CBool(busy.GetValue(h.Module)) Then Return
                               t.Stop()
                               h.Module.YSItemEvent(EventSelectors.EventSelectorType.olITEM_ARRIVE, h.Item("Inbox", "2.eml"), False, f.EntryID, f.StoreID)
                           End Sub
        t.Start()
        ' Were the second call to wait for the first, this frees it after 20 s, so the test fails and does not hang.
        Using guard As New Threading.Timer(Sub(o) busy.SetValue(h.Module, False), Nothing, 20000, Threading.Timeout.Infinite)
            Assert.Equal(0, h.Module.YSItemEvent(EventSelectors.EventSelectorType.olITEM_ARRIVE, h.Item("Inbox", "1.eml"), False, f.EntryID, f.StoreID))
        End Using
        ' The second arrival (\2) gets Processing, Busy, Error and Ready before the first (\1)
        ' reaches Done. So it was refused while the first was still running.
        Assert.Matches("Status:Processing; (\S+)\n.*Status:Busy\n.*Status:Processing; (\S+)\n.*Status:Busy\n.*Status:Error; \2; Error .+\n.*Status:Ready\n" &
                       ".*Status:Done; \1; Complete\n.*Status:Ready$", String.Join(vbLf, h.Messages))
        ' Only the first mail is saved.
        Assert.Equal({"First.pdf"}, Saved())
    End Sub

    <Fact>
    Public Sub TimerTickSavesMailReceivedSinceTheRuleLastRanAndMovesItOn()
        Dim h0 = Host(open:=False)
        ' The old mail predates DateLastUsed, set 10 minutes back, and must be skipped. The newer
        ' ones and the Reports mail fall after it.
        Mail("Inbox", "old.eml", "Old", sent:=Now.AddMinutes(-30))
        Mail("Inbox", "new.eml", "New", sent:=Now.AddMinutes(-2))
        Mail("Inbox", "newer.eml", "Newer", sent:=Now.AddMinutes(-1))
        Mail("Reports", "r.eml", "Report", sent:=Now.AddMinutes(-2))
        Dim r = Rule("Timed", h0, "Inbox")
        Dim reports = h0.Folder("Reports")
        r.MonitoredFolderList.Add(New COutlookFolder With {.Name = reports.Name, .EntryId = reports.EntryID, .StoreId = reports.StoreID, .FullPathName = reports.FolderPath})
        r.EnabledTimedRuleWanted = True
        ' The rule runs hourly. Its next occurrence lies a day in the past, so the tick finds it
        ' due.
        r.ConditionSeriesInfo = "start=2026-01-01 08:00;every=1 hours"
        r.TimedRuleNextOccurrence = Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss")
        r.DateLastUsed = Now.AddMinutes(-10)
        Dim ended = Rule("Ended", h0, "Inbox")
        ended.EnabledTimedRuleWanted = True
        ' A rule whose series has ended is skipped even though it is enabled and timed. It is
        ' saved first, so the timed rule is Item(1) after loading.
        ended.TimedRuleNextOccurrence = "Series Ended"
        SaveRules(ended, r)
        Dim h = Host()
        ' A cancel left from an earlier run does not cut this one short.
        GetType(CSaveAsPDFPro).GetField("_CancelConversion", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(h.Module, True)
        ' TimerTickEvent is the delegate field behind the wrapper's TimerTick event. Invoking it
        ' runs the module's handler at once instead of waiting five minutes.
        Dim tick = CType(FieldOf(FieldOf(h.Module, "_m_TimedRuleTimer"), "TimerTickEvent"), [Delegate])
        tick.DynamicInvoke()
        ' All mails received since the last run are saved, from both monitored folders.
        Assert.Equal({"New.pdf", "Newer.pdf", "Report.pdf"}, Saved())
        Dim after = LoadRules().Item(1)
        Assert.True(after.DateLastUsed > Now.AddMinutes(-1))
        ' The run stamps DateLastUsed and moves the next occurrence later. The timer is enabled
        ' again afterwards.
        Assert.True(CDate(after.TimedRuleNextOccurrence) > CDate(r.TimedRuleNextOccurrence))
        Assert.True(Timer(h).Enabled)
    End Sub

    <Fact>
    Public Sub TimedRunCancelledAtItsSavePromptEndsAndRestartsTheTimer()
        Dim h0 = Host(open:=False)
        Mail("Inbox", "new.eml", "New", sent:=Now.AddMinutes(-2))
        Dim r = Rule("Timed", h0, "Inbox")
        r.EnabledTimedRuleWanted = True
        r.ConditionSeriesInfo = "start=2026-01-01 08:00;every=1 hours"
        r.TimedRuleNextOccurrence = Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss")
        r.PDFFileOptionsPromptBeforeFolderSaveWanted = True
        SaveRules(r)
        Dim h = Host()
        ' The save prompt is cancelled as soon as it appears.
        AnswerDialogs(False)
        CType(FieldOf(FieldOf(h.Module, "_m_TimedRuleTimer"), "TimerTickEvent"), [Delegate]).DynamicInvoke()
        Assert.Empty(Saved())
        ' After the cancelled run the timer runs again and no progress form is left open.
        ' DateLastUsed is still updated, so the run counts as done.
        Assert.True(Timer(h).Enabled)
        Assert.Empty(Windows.Forms.Application.OpenForms.OfType(Of frmProgress)())
        Assert.True(LoadRules().Item(0).DateLastUsed > Now.AddMinutes(-1))
    End Sub

    <Fact>
    Public Sub CheckTimerStartsTheTimerOnce()
        Dim h = Host(open:=False)
        h.Module.YSStartup(h)
        ' The first CheckTimer starts the timer for a module that has none running.
        Assert.Equal("noerror", h.Module.YSSendMessage("CheckTimer"))
        Assert.True(Timer(h).Enabled)
        Timer(h).Stop()
        ' After the timer is stopped by hand, a second CheckTimer does not restart it.
        Assert.Equal("noerror", h.Module.YSSendMessage("CheckTimer"))
        Assert.False(Timer(h).Enabled)
    End Sub

    <Fact>
    Public Sub RulesFileLoadsBackEqualAndOldFilesAreConverted()
        Dim h = Host()
        Dim a = Rule("All fields", h, "Inbox")
        a.ConditionTypeAllWanted = False
        a.ConditionTypeSubjectWanted = True
        ' The subject pattern and the custom URL contain XML special characters, which must
        ' survive the save-and-load round trip.
        a.ConditionSubjectValue = "<a & ""b"">"
        a.EnabledTimedRuleWanted = True
        a.ConditionSeriesInfo = "start=2026-01-01 08:00;every=1 days"
        a.TimedRuleNextOccurrence = "2026-01-02 08:00:00"
        a.DateLastUsed = #1/2/2026 3:04:05 AM#
        a.PDFFileOptionsBates = "000123"
        a.PDFFileOptionsPortfolioWanted = True
        a.ActionsWatermarkFooterLeft = "Bates Number"
        a.ActionsPostProcessEmail = 2
        a.CustomActionsURL = "http://localhost/?a=1&b=2"
        Dim written = SaveRules(a, Rule("Second"))
        Dim loaded = LoadRules()
        Assert.Equal(2, loaded.Count)
        ' Each rule's XML after loading equals its XML before saving.
        Assert.Equal(written.Item(0).AsXML(), loaded.Item(0).AsXML())
        Assert.Equal(written.Item(1).AsXML(), loaded.Item(1).AsXML())
        ' The copy gets DateLastUsed up front and the created and modified dates afterwards. AsXML
        ' equality then covers what CopyRuleTo copies.
        Dim copy As New CRule With {.DateLastUsed = a.DateLastUsed}
        Assert.True(a.CopyRuleTo(copy))
        copy.DateCreated = a.DateCreated
        copy.DateModified = a.DateModified
        Assert.Equal(a.AsXML(), copy.AsXML())

        Dim rulesFile = CRules.FetchRulesLocation()
        ' The old file has no FileVersion. It carries separate mailbox-name, mimic and date-format
        ' settings alongside a "<Received Date>" token.
        Dim old = "<?xml version=""1.0""?><SaveAsPDFRules><Rule><RuleId>5</RuleId><Enabled>True</Enabled><Tag>Old</Tag>" &
                  "<PDFFileOptionsIncludeMailboxNameWanted>True</PDFFileOptionsIncludeMailboxNameWanted><PDFFileOptionsMimicWanted>True</PDFFileOptionsMimicWanted>" &
                  "<PDFFileOptionsRenameDateTimeFormat>yyyy-MM-dd</PDFFileOptionsRenameDateTimeFormat><PDFFileOptionsRenameKeywords>&lt;Subject&gt; &lt;Received Date&gt;</PDFFileOptionsRenameKeywords></Rule></SaveAsPDFRules>"
        File.WriteAllText(rulesFile, old)
        Dim conv = LoadRules()
        Assert.Equal(1, conv.Count)
        ' On load, the mailbox and mimic flags become folder keywords with the folder option on.
        ' The date format is folded into the received-date token.
        Assert.Equal("<mailbox name> - <mimic outlook folder>", conv.Item(0).PDFFileOptionsFolderKeywords)
        Assert.True(conv.Item(0).PDFFileOptionsFolderWanted)
        Assert.Equal("<Subject> <Received Date;yyyy-MM-dd>", conv.Item(0).PDFFileOptionsRenameKeywords)
        ' The original file is kept next to the rules file with ".old" appended.
        Assert.Equal(old, File.ReadAllText(rulesFile & ".old"))
        ' The file is rewritten as version 7.1, and loading it again gives the same rule.
        Assert.Contains("<FileVersion>7.1</FileVersion>", File.ReadAllText(rulesFile))
        Assert.Equal(conv.Item(0).AsXML(), LoadRules().Item(0).AsXML())
        ' This file is marked 7.0 and has an unclosed date token.
        File.WriteAllText(rulesFile, "<?xml version=""1.0""?><SaveAsPDFRules><FileVersion>7.0</FileVersion><Rule><Tag>Seven</Tag>" &
                          "<PDFFileOptionsRenameDateTimeFormat>yyyy</PDFFileOptionsRenameDateTimeFormat><PDFFileOptionsRenameKeywords>&lt;Subject&gt; &lt;Received Date</PDFFileOptionsRenameKeywords></Rule></SaveAsPDFRules>")
        Dim seven = LoadRules()
        Assert.Equal({"Seven"}, Enumerable.Range(0, seven.Count).Select(Function(i) seven.Item(i).Tag))
        ' A 7.0 file is loaded without conversion: the unclosed token is kept as written and the
        ' date format is not folded in.
        Assert.Equal("<Subject> <Received Date;yyyy", seven.Item(0).PDFFileOptionsRenameKeywords)
    End Sub

    Shared Function IsMatch(mail As Redemption.RDOMail, Optional subject As String = Nothing, Optional body As String = Nothing, Optional [to] As String = Nothing,
                      Optional sender As String = Nothing, Optional all As Boolean = False, Optional enabled As Boolean = True) As Boolean
        ' Each condition is switched on only when its argument is given, so a call tests just the
        ' conditions it names.
        Return New CRule With {.Enabled = enabled, .ConditionTypeAllWanted = all, .ConditionTypeSubjectWanted = subject IsNot Nothing, .ConditionSubjectValue = subject,
                               .ConditionTypeBodyWanted = body IsNot Nothing, .ConditionBodyValue = body, .ConditionTypeToWanted = [to] IsNot Nothing, .ConditionToValue = [to],
                               .ConditionTypeSenderWanted = sender IsNot Nothing, .ConditionSenderValue = sender}.IsAMatch(mail)
    End Function

    <Fact>
    Public Sub RuleConditionsMatchSubjectBodyToAndSender()
        Mail("Inbox", "a.eml", "Invoice 1001")
        ' The second mail is HTML with a bare sender address, so body and sender matching are
        ' tested on it too.
        Mail("Inbox", "h.eml", "Weekly", body:="<p>Shipping <b>report</b></p>", from:="news@example.org", type:="html")
        Dim h = Host()
        Dim a As Redemption.RDOMail = h.Item("Inbox", "a.eml"), html As Redemption.RDOMail = h.Item("Inbox", "h.eml")
        ' A disabled rule never matches, even with all mail wanted.
        Assert.False(IsMatch(a, all:=True, enabled:=False))
        ' All-mail matches whatever the subject condition says.
        Assert.True(IsMatch(a, subject:="^nothing", all:=True))
        ' Subject patterns match without regard to case.
        Assert.True(IsMatch(a, subject:="^invoice \d+$"))
        Assert.False(IsMatch(html, subject:="^invoice"))
        Assert.True(IsMatch(a, body:="pay soon"))
        ' An HTML body is searched as raw markup, so the "<b>" tag is part of the match.
        Assert.True(IsMatch(html, body:="<b>report"))
        Assert.False(IsMatch(a, body:="report"))
        ' To patterns match either the recipient's display name or the address, and so do sender
        ' patterns below.
        Assert.True(IsMatch(a, [to]:="^Bob Baker$"))
        Assert.True(IsMatch(a, [to]:="bob@example\.com"))
        Assert.False(IsMatch(a, [to]:="carol"))
        Assert.True(IsMatch(a, sender:="^Alice"))
        Assert.True(IsMatch(a, sender:="alice@example\.com"))
        Assert.True(IsMatch(html, sender:="news@"))
        Assert.False(IsMatch(a, sender:="carol"))
        ' With several conditions on, every one must hold for a match.
        Assert.True(IsMatch(a, subject:="^Invoice", sender:="alice"))
        Assert.False(IsMatch(a, subject:="^Invoice", sender:="carol"))
        Assert.False(IsMatch(a, subject:="^Lunch", sender:="alice"))
    End Sub

    Shared Function Name(mail As Redemption.RDOMail, keywords As String, Optional attachment As String = "", Optional attKeywords As String = " - <append attachment name>", Optional truncate As Integer = 0, Optional native As Boolean = False) As String
        ' Truncation is turned on only for a positive count. Attachment keywords default to
        ' appending the attachment name.
        Dim r As New CRule With {.PDFFileOptionsRenameKeywords = keywords, .PDFFileOptionsAttachmentsRenameKeywords = attKeywords, .PDFFileOptionsNativeAttachmentsAlwaysWanted = native,
                                 .PDFFileOptionsRenameTruncateFields = truncate > 0, .PDFFileOptionsRenameTruncateFieldsCount = CStr(truncate)}
        ' BatesNumber is "0042" for every call, which the <bates number> token is expected to
        ' produce.
        Return GlobalShared.RenameIt(mail, New CProcessPDF.PassProccesStut With {.Rule = r, .BatesNumber = "0042"}, attachment)
    End Function

    <Fact>
    Public Sub RenameItReplacesEachKeyword()
        Mail("Inbox", "a.eml", "Re: Invoice 7/2026", [to]:="Bob Baker <bob@example.com>, Carol Cole <carol@example.com>")
        Dim h = Host()
        Dim msg As Redemption.RDOMail = h.Item("Inbox", "a.eml")
        ' Multiple To names and addresses are joined with "; ". Characters such as ":" and "/"
        ' become "_", and the conversation topic drops the "Re: " prefix.
        Assert.Equal("2026-01-05 Alice Archer alice@example.com Bob Baker; Carol Cole bob@example.com; carol@example.com Re_ Invoice 7_2026 Invoice 7_2026.pdf",
                     Name(msg, "<received date;yyyy-MM-dd> <sender name> <sender address> <to name> <to address> <subject> <conversation topic>"))
        ' Date tokens take a format after ";" and match their names without regard to case.
        Assert.Equal("2026 01 " & Now.ToString("yyyy-MM-dd") & ".pdf", Name(msg, "<Received Date;yyyy> <client submit date;MM> <today date;yyyy-MM-dd>"))
        ' With truncate 10, the subject is cut to "Re_ Invoi" while the shorter To name is left
        ' whole.
        Assert.Equal("Re_ Invoi Bob Baker.pdf", Name(msg, "<subject> <to name>", truncate:=10))
        ' With no on-behalf sender on the mail, the sender's own name and address are used.
        Assert.Equal("Alice Archer alice@example.com.pdf", Name(msg, "<sent on behalf of name> <sent on behalf of address>"))
        Assert.Equal("Re_ Invoice 7_2026 - notes.pdf", Name(msg, "<subject>", "notes.txt"))
        ' Attachment keywords replace the default suffix, and "no ext" drops the attachment's
        ' extension.
        Assert.Equal("notes 0042.pdf", Name(msg, "<subject>", "notes.txt", "<attachment name no ext> <bates number>"))
        ' With native attachments, the file keeps its original name and extension instead of .pdf.
        Assert.Equal("notes.txt", Name(msg, "<subject>", "notes.txt", "<attachment name>", native:=True))
        ' The call runs on a task with a 5-second wait, so a loop that never ends fails the test
        ' instead of hanging it. The unclosed token's "<" turns into "_".
        Dim unclosed = Threading.Tasks.Task.Run(Function() Name(msg, "<subject> <received date;yyyy"))
        Assert.True(unclosed.Wait(5000), "a date token without its "">"" never ends")
        Assert.Equal("Re_ Invoice 7_2026 _received date;yyyy.pdf", unclosed.Result)
    End Sub

    <Fact>
    Public Sub CancelledPromptForTextKeepsTheRuleTextAndAsksAgainForTheNextMail()
        Mail("Inbox", "a.eml", "Invoice 1001")
        Dim msg As Redemption.RDOMail = Host(open:=False).Item("Inbox", "a.eml")
        Dim r = Rule("Prompt")
        r.PDFFileOptionsFolderKeywords = "<prompt for text>"
        r.PDFFileOptionsFolderPromptForText = "Case 7"
        Dim paths As New List(Of String), asked = 0
        ' The dialog needs an STA thread with a message loop. The cancel timer is created on that
        ' same thread, so it ticks inside the dialog's modal loop.
        Dim t As New Threading.Thread(Sub()
                                          Dim cancel As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                                          AddHandler cancel.Tick, Sub()
                                                                      ' Every open prompt form is counted and cancelled by
                                                                      ' setting its DialogResult.
                                                                      For Each f In Windows.Forms.Application.OpenForms.OfType(Of frmPromptForText)().ToList()
                                                                          asked += 1
                                                                          f.DialogResult = Windows.Forms.DialogResult.Cancel
                                                                      Next
                                                                  End Sub
                                          ' The flag is set before the calls so the folder
                                          ' keywords' prompt is shown.
                                          GlobalShared.m_FolderPromptForText = True
                                          paths.Add(GlobalShared.FoldersFromData(msg, r, False))
                                          paths.Add(GlobalShared.FoldersFromData(msg, r, False))
                                          cancel.Dispose()
                                      End Sub) With {.IsBackground = True}
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        Assert.True(t.Join(10000), "the next mail waits for the cancelled dialog")
        Assert.Equal(2, asked)
        ' Two prompts were shown, one per call. After each cancel, the rule's prompt text "Case 7"
        ' becomes the folder under Out.
        Assert.Equal({Out & "/Case 7/", Out & "/Case 7/"}, paths)
    End Sub

    <Fact>
    Public Sub ShutdownEndsAndLogsThatTheModuleStops()
        Dim h = Host()
        ' YSShutdown returns 0 and writes a "stopping" line under the Shutdown source. No line in
        ' the log is tagged as an error.
        Assert.Equal(0, h.Module.YSShutdown())
        Dim log = File.ReadAllLines(Path.Combine(AppData, "Log.txt"))
        Assert.Contains(log, Function(l) l.EndsWith(vbTab & "Shutdown" & vbTab & "SaveAsPDFPro is stopping"))
        Assert.DoesNotContain(log, Function(l) l.Contains(vbTab & "ERROR "))
    End Sub
End Class
