' Runs scheduled PDF rules for Outlook mail. Each tick of m_TimedRuleTimer loads the saved rules
' and picks the enabled timed rules whose next occurrence falls before the end of the current
' window. For each monitored folder that opens, it queries a Redemption MAPITable with SQL for
' mail stamped after the rule's last run. Each email found is handed, one at a time, to the PDF
' processors through the shared _WorkStut fields; _WorkStutLock guards the handoff,
' _CancelConversion is watched, and a progress form shows the count. Once all processor busy flags
' clear, the rules are saved and StartTimer restarts the stopped timer, so the next interval
' counts from the end of the run. Filter and FilterBy build the date condition, GetFirstOccurrence
' seeds a schedule, and the other helpers find folders, fetch messages and load Word settings.
Imports System.IO

Imports SaveAsPDFPro.SaveAsPDFShared
Imports ElnetoShared

Imports Outlook = Microsoft.Office.Interop.Outlook

Imports ElnetoInterfaceEngine
Imports Redemption
Imports RecurrenceGenerator
Imports ElnetoTimers

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements IModuleAPI

    ''' <summary>
    ''' Control.Invoke runs UpdateFileCount on the thread that owns _FrmProgress, passing FileCount
    ''' as the only element of the argument array, and waits until that call returns.
    ''' </summary>
    Private Sub CProcessPDFPro10_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro10.ProgressCount
        Dim DoWorkArgs() As Object = {FileCount}
        Me._FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), DoWorkArgs)
    End Sub
    ''' <summary>
    ''' Reads the user's current Word settings and copies five of them (automation security, display
    ''' alerts and three proofing options) into the shared GlobalShared.m_WordSetting for other code
    ''' to read. Any failure is shown in a message box, and copies made before the failure stay in
    ''' place.
    ''' </summary>
    Private Sub DoWordStartUp()
        Dim WordSetting As New WordSettting
        Try
            WordSetting.GetUserWordSettings()

            GlobalShared.m_WordSetting.wordAppAutomationSecurity = WordSetting.WordOptions.wordAppAutomationSecurity
            GlobalShared.m_WordSetting.wordAppDisplayAlerts = WordSetting.WordOptions.wordAppDisplayAlerts
            GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType = WordSetting.WordOptions.wordAppOptionsCheckSpellingAsYouType
            GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType = WordSetting.WordOptions.wordAppOptionsCheckGrammarAsYouType
            GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling = WordSetting.WordOptions.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_1")
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first search: each folder's own name is tested before its subfolders are searched, and
    ''' the first match at any depth is returned. Both sides are lower-cased before the Like test,
    ''' so the match ignores case, and characters such as *, ?, # or [ in Name act as Like pattern
    ''' characters. Returns Nothing when no folder matches; on an error a message is shown and
    ''' whatever was found so far is returned.
    ''' </summary>
    Public Function FindOutlookFolderInFolders(ByVal TheFolders As Outlook.Folders, ByVal Name As String) As Outlook.MAPIFolder
        Dim mFolder As Outlook.MAPIFolder
        Dim mChildFolder As Outlook.MAPIFolder
        FindOutlookFolderInFolders = Nothing
        On Error GoTo ProcError

        For Each mChildFolder In TheFolders
            If LCase(mChildFolder.Name) Like LCase(Name) Then
                FindOutlookFolderInFolders = mChildFolder
                Exit For
            End If
            ' A non-zero subfolder count counts as True, so only folders with children are
            ' searched further. The recursive result replaces the return value, and a Nothing
            ' result lets the loop go on to the next sibling.
            If mChildFolder.Folders.Count Then
                FindOutlookFolderInFolders = FindOutlookFolderInFolders(mChildFolder.Folders, Name)
                If Not FindOutlookFolderInFolders Is Nothing Then
                    Exit For
                End If
            End If
        Next
        Exit Function

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.FindOutlookFolderInFolders")
    End Function
    ''' <summary>
    ''' Handles one timer tick from start to finish. ResultCase is a progress marker updated along
    ''' the way and shown as the "line" in the error message, so it tells how far the method got
    ''' before a failure.
    ''' </summary>
    Private Sub m_TimedRuleTimer_TimerTick() Handles m_TimedRuleTimer.TimerTick
        On Error GoTo ProcError
        ' The timer stays stopped for the whole run and is started again by StartTimer at
        ' SaveRules or ProcError. A long run therefore cannot be joined by another tick from this
        ' timer.
        m_TimedRuleTimer.StopTimer()
        ' A cancel left from an earlier run must not cut this one short.
        _CancelConversion = False

        Dim RDOMail As RDOMail
        Dim RulesC As CRules
        Dim MyRule As CRule
        Dim Proceed As Boolean
        Dim MonitoredFolders As COutlookFolders
        Dim TheFolder As COutlookFolder
        Dim TheRdoFolder As RDOFolder
        Dim FolderPath As String
        Dim CorrelationID As Guid

        Dim KWS1 As String = String.Empty
        Dim SqlQuery As String
        Dim NextOccurrence As String

        Dim savedFName As String = String.Empty
        Dim SaveFolder As String
        Dim EntryId As String
        Dim PortfolioFileName As String
        Dim ResultCase As Integer
        Dim NowDate As DateTime
        Dim StartWindowDate As DateTime
        Dim EndWindowDate As DateTime
        Dim LastUsedDate As DateTime

        Dim StartupFolder As String

        Dim Records As ADODB.Recordset
        Dim bates As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim RecordCount As Integer
        Dim RecordSetCount As Integer
        Dim ReturnBool As Boolean
        On Error GoTo ProcError

        RulesC = New CRules
        ' Load returns False when the rules cannot be read; the run then jumps straight to
        ' SaveRules so the timer is still restarted.
        ReturnBool = RulesC.Load("")

        If ReturnBool = False Then
            YSUtil_MsgBox("Error occurred.  Unable to open the scheduled emails XML file.", MsgBoxResult.Ok, "SaveAsPDFPro.m_TimedRuleTimer_TimerTick")
            GoTo SaveRules
        End If

        ' Rules are visited in load order, and each qualifying rule runs completely (its folders,
        ' processors and wait loop) before the next rule is checked.
        For j = 0 To RulesC.Count - 1
            ResultCase = 2
            MyRule = RulesC.Item(j)
            If (MyRule.EnabledTimedRuleWanted And MyRule.Enabled) Then    'Skip unless the rule is enabled for timed monitoring & the rule is enabled

                ' Taking off the seconds turns 10:57:42 into 10:57:00; with m_timerIntervalDefault
                ' of 5, the window ends at 11:02:00. The test below has no lower bound, so an
                ' 11:00 occurrence or any overdue one qualifies, while one at exactly 11:02 waits
                ' because the comparison is strict.
                NowDate = Now
                NowDate = NowDate.AddSeconds(-NowDate.Second)
                StartWindowDate = NowDate
                EndWindowDate = NowDate.AddMinutes(m_timerIntervalDefault)
                WriteToLog("m_TimedRuleTimer_TimerTick", "TrailingTimeWindow: " & StartWindowDate)
                WriteToLog("m_TimedRuleTimer_TimerTick", "LeadingTimeWindow: " & EndWindowDate)

                ' A rule with no stored next occurrence gets one from its series before the window
                ' test. If GetFirstOccurrence fails, it returns Nothing, which IsDate rejects, so
                ' the rule is passed over on this tick.
                If MyRule.TimedRuleNextOccurrence = "" Then
                    MyRule.TimedRuleNextOccurrence = GetFirstOccurrence(MyRule.ConditionSeriesInfo)
                End If

                'NOTE: Begin looking for applicable email only if the time is right.
                'USE CASE: Timer interval is 5 min. PSTR set to alert Mon @ 11:00-11:04am.  Rule found, to-do
                '  scheduled for that time frame, so begin processing.  Let's say that the To-Do should have
                '  taken 2 min 30 sec.  When it's done, the time will be 11:02:30.  Timer starts again.
                '  It will fire 2:30 later at 11:05:00. Trailing time window: 11:03:00, Leading time window: 11:08:00.
                '  11:05's within the trailing and leading time windows and the rule would be found again and its
                '  processing would begin again. The date check, however, will prevent the To-Do from having
                '  the processing actions taken again.  
                ' A series that has ended ("Series Ended") has no next date and is passed over.
                If IsDate(MyRule.TimedRuleNextOccurrence) AndAlso CDate(MyRule.TimedRuleNextOccurrence) < EndWindowDate Then
                    MonitoredFolders = MyRule.MonitoredFolderList
                    ' Every folder is searched from the rule's last run, not from the time the
                    ' first folder set below.
                    LastUsedDate = MyRule.DateLastUsed
                    For k = 0 To MonitoredFolders.Count - 1
                        ResultCase = 4
                        TheFolder = MonitoredFolders.Item(k)
                        ' FetchRDOFolder may give back Nothing; such a folder is skipped without a
                        ' message, and the next monitored folder is tried.
                        TheRdoFolder = TheFolder.FetchRDOFolder(GlobalShared.m_rdoSession)
                        FolderPath = TheFolder.FullPathName

                        If Not (TheRdoFolder Is Nothing) Then
                            ResultCase = 6
                            ' The folder and its item collection are released as soon as the
                            ' MAPITable is obtained, since only the table is needed for the query.
                            Dim rdoItems As IRDOItems = TheRdoFolder.Items
                            TheRdoFolder = Nothing
                            ResultCase = 8
                            Dim MT As MAPITable = rdoItems.MAPITable()
                            rdoItems = Nothing
                            ResultCase = 12
                            Dim SentFolder As Boolean = False
                            ' A path containing "Sent Items" is queried on SentOn and without
                            ' SenderName. The logging further down reads SenderName only for other
                            ' folders, so the two branches must keep matching column lists.
                            If FolderPath.Contains("Sent Items") Then
                                SentFolder = True
                            End If
                            If SentFolder Then
                                SqlQuery = "SELECT SentOn, Subject, EntryId FROM Folder WHERE "
                            Else
                                'SL-1620
                                SqlQuery = "SELECT ReceivedTime, SenderName, Subject, EntryId FROM Folder WHERE "
                            End If
                            ' The condition covers mail after the rule's previous run up to this
                            ' moment, sorted oldest first by the matching time column.
                            SqlQuery &= Filter(LastUsedDate, Now, SentFolder)
                            If SentFolder Then
                                SqlQuery &= " ORDER BY SentOn"
                            Else
                                SqlQuery &= " ORDER BY ReceivedTime"
                            End If

                            ResultCase = 14
                            WriteToLog("m_TimedRuleTimer_TimerTick", "Folder: " & FolderPath & "; Filter: " & SqlQuery)
                            Records = MT.ExecSQL(SqlQuery)
                            'NOTE: At one time, I used to calculate the next occurrence date at the end of the To-Do's processing.
                            'But that was a mistake.  I only want to do the actual processing when the time is guaranteed to be right.
                            'I cannot gaurantee processing of process is done exactly on the minute.  A job may be scheduled for 11:00, but
                            'CPP's timer says: OK, it's possible to process the job at say 10:59.  If I advance the date before CPP begins
                            'processing at 11:00, I'll miss it.  So, the lesson is: Advance the date, only at the point of actually 
                            'starting the processing.  Otherwise lines of code other than the next few lines will screw up.
                            NextOccurrence = GetNextOccurrenceDate(MyRule.ConditionSeriesInfo, MyRule.TimedRuleNextOccurrence, LastUsedDate)
                            WriteToLog("m_TimedRuleTimer_TimerTick", "NextOccurrence: " & NextOccurrence)
                            ' These updates run for each monitored folder that opened, after its
                            ' query and before the empty-result check, so the schedule moves on
                            ' even when that folder has no new mail.
                            MyRule.DateLastUsed = Now()
                            MyRule.TimedRuleNextOccurrence = NextOccurrence.ToString

                            MT = Nothing

                            ' A query that yields no recordset shows an error and moves on to the
                            ' next folder; the schedule has already been advanced above.
                            If Records Is Nothing Then
                                YSUtil_MsgBox("Error occurred. The recordset is nothing for query: " & SqlQuery, MsgBoxResult.Ok, "SaveAsPDFPro.m_TimedRuleTimer_TimerTick")
                                GoTo SkipFolder
                            End If

                            If Records.RecordCount = 0 Then
                                WriteToLog("m_TimedRuleTimer_TimerTick", "Folder: " & FolderPath & "; Filter: " & SqlQuery)
                                WriteToLog("m_TimedRuleTimer_TimerTick", "Rule '" & MyRule.Tag & "' found " & CStr(Records.RecordCount) & " emails in folder " & FolderPath)
                            Else
                                WriteToLog("m_TimedRuleTimer_TimerTick", "Folder: " & FolderPath & "; Filter: " & SqlQuery)
                                WriteToLog("m_TimedRuleTimer_TimerTick", "Rule '" & MyRule.Tag & "' found " & CStr(Records.RecordCount) & " emails in folder " & FolderPath)
                            End If
                            RecordSetCount = Records.RecordCount

                            ResultCase = 16
                            ' An empty result skips the progress form and the processors for this
                            ' folder.
                            If Records.RecordCount <= 0 Then GoTo SkipFolder
                            '====================================================================================================
                            'NOTE: Begin to actually {process} the emails found above

                            _FrmProgress = New frmProgress
                            ' A new progress form is made for each folder with results and shared
                            ' through GlobalShared.m_FrmProgress; its bar runs from 0 to the
                            ' record count.
                            GlobalShared.m_FrmProgress = _FrmProgress

                            _FrmProgress.ProgressBar1.Minimum = 0
                            _FrmProgress.ProgressBar1.Maximum = Records.RecordCount
                            _FrmProgress.ProgressBar1.Value = 0
                            _FrmProgress.ProgressBar1.Visible = True
                            _FrmProgress.TopMost = True
                            _FrmProgress.Show()

                            ' InitCProcessPDF is matched by DisposeCProcessPDF once CancelRun has
                            ' waited for all ten busy flags to clear.
                            InitCProcessPDF()

                            ResultCase = 18
                            ' Records are read from last to first, with MoveLast here and
                            ' MovePrevious at the end of each pass. With 3 records, pass i=1 reads
                            ' the newest and sets _WorkStut.index to 3, while pass i=3 reads the
                            ' oldest with index 1. Each index is therefore the record's position
                            ' in oldest-first order, and _NextIndexToComplete starts at the
                            ' highest one.
                            Records.MoveLast()
                            _NextIndexToComplete = Records.RecordCount

                            For i = 1 To Records.RecordCount   '<--- An email found in the given folder
                                WriteToLog("m_TimedRuleTimer_TimerTick", "Checking " & MyRule.Tag)
                                WriteToLog("m_TimedRuleTimer_TimerTick", "Series: " & MyRule.ConditionSeriesInfo)

                                ResultCase = 20
                                WriteToLog("m_TimedRuleTimer_TimerTick", "In folder " & FolderPath & ", considering email with:")

                                ResultCase = 22
                                WriteToLog("m_TimedRuleTimer_TimerTick", "Subject: " & Records.Fields("Subject").Value)


                                ResultCase = 24
                                If SentFolder Then
                                    WriteToLog("m_TimedRuleTimer_TimerTick", "Sent On: " & Records.Fields("SentOn").Value)
                                Else
                                    WriteToLog("m_TimedRuleTimer_TimerTick", "ReceivedTime: " & Records.Fields("ReceivedTime").Value)
                                    ResultCase = 26
                                    WriteToLog("m_TimedRuleTimer_TimerTick", "Sender: " & Records.Fields("SenderName").Value)
                                End If
                                ResultCase = 28

                                ReturnBool = True
                                EntryId = Records.Fields("EntryId").Value
                                ' A message that cannot be fetched by its entry ID is logged and
                                ' skipped; the recordset still moves on at the end of the pass.
                                RDOMail = FetchRDOMailFromID(GlobalShared.m_rdoSession, EntryId)
                                If RDOMail Is Nothing Then
                                    WriteToLog("m_TimedRuleTimer_TimerTick", "Error fetching RDOMail...skipping over it")
                                    ReturnBool = False
                                End If


                                If ReturnBool Then

                                    ' The prompt appears for each email, with the progress form's
                                    ' TopMost turned off while the dialog is open. A temporary
                                    ' work record holding the rule and its current Bates number is
                                    ' used only to build the suggested file name.
                                    If MyRule.PDFFileOptionsPromptBeforeFolderSaveWanted Then
                                        _FrmProgress.TopMost = False
                                        Dim Work As CProcessPDF.PassProccesStut
                                        Work = New CProcessPDF.PassProccesStut()
                                        Work.Rule = MyRule
                                        Work.BatesNumber = MyRule.PDFFileOptionsBates
                                        savedFName = PreparePDFFileName(RDOMail, Work)
                                        StartupFolder = MyRule.PDFFileOptionsSaveFolder
                                        SaveFolder = SaveAsPrompt(StartupFolder & savedFName, "Choose where to save the PDF file")
                                        ' The chosen folder is written back to the rule, so the
                                        ' next email's prompt starts there, and the rule's dates
                                        ' change only when the folder differs. Cancelling the
                                        ' dialog clears MyRule and jumps to CancelRun, leaving the
                                        ' remaining emails unprocessed.
                                        If SaveFolder <> String.Empty Then
                                            MyRule.PDFFileOptionsSaveFolder = YSUtil_FixPath(Path.GetDirectoryName(SaveFolder))
                                            savedFName = Path.GetFileName(SaveFolder)
                                            If MyRule.PDFFileOptionsSaveFolder <> StartupFolder Then
                                                MyRule.DateModified = Now
                                                MyRule.DateLastUsed = Now
                                            End If
                                        Else
                                            MyRule = Nothing
                                            GoTo CancelRun
                                        End If
                                        _FrmProgress.TopMost = True

                                    End If


                                    ' Same pattern for the attachments folder: an empty result
                                    ' from FetchSaveAttachmentFolder cancels the run. Otherwise
                                    ' the fixed-up path is stored, and the dates change only if it
                                    ' differs from the starting folder.
                                    If MyRule.PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted Then
                                        _FrmProgress.TopMost = False
                                        StartupFolder = MyRule.PDFFileOptionsSaveAttachmentsFolder
                                        SaveFolder = GlobalShared.FetchSaveAttachmentFolder(StartupFolder)
                                        If SaveFolder = String.Empty Then
                                            MyRule = Nothing
                                            GoTo CancelRun
                                        End If
                                        MyRule.PDFFileOptionsSaveAttachmentsFolder = YSUtil_FixPath(SaveFolder)
                                        If MyRule.PDFFileOptionsSaveAttachmentsFolder <> StartupFolder Then
                                            MyRule.DateModified = Now
                                            MyRule.DateLastUsed = Now
                                        End If
                                        _FrmProgress.TopMost = True
                                    End If
                                    ' The portfolio prompt starts from the stored portfolio file
                                    ' name. A different answer replaces it in the rule and bumps
                                    ' the dates, and an empty answer cancels the run.
                                    If MyRule.PDFFileOptionsPromptBeforeFolderSavePortfolioWanted Then
                                        _FrmProgress.TopMost = False
                                        StartupFolder = MyRule.PortfolioSettingsPDFPortfolioFileName

                                        PortfolioFileName = SaveAsPrompt(StartupFolder, "Choose where to save Portfolio PDF file")

                                        If PortfolioFileName <> String.Empty Then
                                            If MyRule.PortfolioSettingsPDFPortfolioFileName <> PortfolioFileName Then
                                                MyRule.PortfolioSettingsPDFPortfolioFileName = PortfolioFileName
                                                MyRule.DateModified = Now
                                                MyRule.DateLastUsed = Now
                                            End If
                                        Else
                                            MyRule = Nothing
                                            GoTo CancelRun
                                        End If
                                        _FrmProgress.TopMost = True
                                    End If

                                    ' Hands one email to the processors through the shared
                                    ' _WorkStut fields. _WorkStutLock is raised first, and the
                                    ' loop after DoPDFQue pumps window messages until it drops
                                    ' again. This keeps _WorkStut from being refilled with the
                                    ' next email while the current one is still being taken up.
                                    _WorkStutLock = True
                                    _WorkStut.Rule = MyRule
                                    _WorkStut.SavedFileName = savedFName
                                    _WorkStut.Engine = m_engine
                                    _WorkStut.RdoSession = GlobalShared.m_rdoSession
                                    _WorkStut.RDOMail = RDOMail
                                    _WorkStut.index = Records.RecordCount - i + 1

                                    ' A "<bates number>" token in either set of rename keywords,
                                    ' matched without regard to case, makes Bates numbering needed
                                    ' even when no footer is wanted.
                                    Dim keyWords As String = MyRule.PDFFileOptionsRenameKeywords & MyRule.PDFFileOptionsAttachmentsRenameKeywords
                                    Dim found As Boolean = False
                                    If keyWords.IndexOf("<bates number>", StringComparison.OrdinalIgnoreCase) <> -1 Then
                                        found = True
                                    End If

                                    '-------------------------------------------------
                                    '   Do the increment Bates number operations.
                                    '-------------------------------------------------
                                    If (MyRule.ActionsWatermarkFooterWanted) Or found Then

                                        ' Take PDFFileOptionsBates "0007" with incremented
                                        ' attachments and 2 attachments. The email gets "0007",
                                        ' bates goes to 8 ("0008") and then to 10 ("0010"),
                                        ' AttchmentBates becomes "0008;0010", and the rule keeps
                                        ' "0010". bates is read from the string by implicit
                                        ' conversion, so a non-numeric value raises an error that
                                        ' lands in ProcError.
                                        If (MyRule.ActionsWatermarkFooterLeft = "Bates Number") Or (MyRule.ActionsWatermarkFooterCenter = "Bates Number") Or (MyRule.ActionsWatermarkFooterRight = "Bates Number") Then
                                            bates = MyRule.PDFFileOptionsBates

                                            If MyRule.PDFFileOptionsIncrementBatesAttachments Then
                                                Dim Attachment As CRealAttachments
                                                Dim bateMail As String
                                                Dim attachCount As Integer
                                                Dim attachBates As String
                                                Attachment = New CRealAttachments()

                                                _WorkStut.BatesNumber = MyRule.PDFFileOptionsBates
                                                bates += 1
                                                bateMail = bates.ToString("D" & MyRule.PDFFileOptionsBates.Length)
                                                Attachment.Section = m_section
                                                Attachment.olApp = Me.m_engine.olApp
                                                attachCount = Attachment.Count(RDOMail)
                                                ResultCase = 316
                                                bates += attachCount
                                                attachBates = bates.ToString("D" & MyRule.PDFFileOptionsBates.Length)
                                                'SL-1733
                                                _WorkStut.AttchmentBates = bateMail & ";" & attachBates

                                            Else
                                                ' Without attachment numbering, the email takes the
                                                ' current number and the rule moves on by one. The
                                                ' Else branch below does the same when only the
                                                ' rename token asked for Bates numbers.
                                                _WorkStut.BatesNumber = MyRule.PDFFileOptionsBates
                                                bates += 1

                                            End If

                                        Else
                                            bates = MyRule.PDFFileOptionsBates
                                            _WorkStut.BatesNumber = MyRule.PDFFileOptionsBates
                                            bates += 1
                                        End If
                                        ' The "D" format pads to the width of the old string but
                                        ' never cuts it: "0099" becomes "0100", while "99" becomes
                                        ' "100".
                                        MyRule.PDFFileOptionsBates = bates.ToString("D" & MyRule.PDFFileOptionsBates.Length)

                                    End If

                                    ' Any of these four options sets CompleteInOrder on the shared
                                    ' work record; this method sets it only to True.
                                    If MyRule.PDFFileOptionsMonolithicFileWanted Or
                                        MyRule.PDFFileOptionsPortfolioWanted Or
                                        MyRule.ActionsPrintWanted Or
                                        MyRule.ActionsExecuteProgramWanted Then
                                        _WorkStut.CompleteInOrder = True
                                    End If

                                    DoPDFQue()
                                    Do While _WorkStutLock
                                        System.Windows.Forms.Application.DoEvents()
                                        System.Threading.Thread.Sleep(200)
                                    Loop

                                    ' A cancel seen after the handoff stops handing out emails.
                                    ' Execution falls through to CancelRun, which still waits for
                                    ' work already handed out.
                                    If _CancelConversion Then
                                        Exit For
                                    End If

                                End If

                                ResultCase = 30
                                ' The mail reference is released, and window messages are pumped
                                ' between emails so the progress form keeps responding.
                                RDOMail = Nothing
                                Records.MovePrevious()
                                System.Windows.Forms.Application.DoEvents()
                                System.Threading.Thread.Sleep(10)
                            Next

' Reached after the last email or by a jump from a cancelled prompt. The loop waits until all ten
' processor busy flags are clear and shows which are still running, for example "Waiting for
' Process 2, Process 5 to complete."
CancelRun:
                            RecordCount = 0
                            Do While _CProcessPDFBusy(1) Or _CProcessPDFBusy(2) Or _CProcessPDFBusy(3) Or _CProcessPDFBusy(4) Or _CProcessPDFBusy(5) Or _CProcessPDFBusy(6) Or _CProcessPDFBusy(7) Or _CProcessPDFBusy(8) Or _CProcessPDFBusy(9) Or _CProcessPDFBusy(10)

                                Dim x As String = String.Empty
                                For q As Integer = 1 To 10
                                    If _CProcessPDFBusy(q) Then
                                        If x.Length = 0 Then x &= "Process " & q.ToString Else x &= ", Process " & q.ToString
                                    End If
                                Next
                                If _CancelConversion Then
                                    _FrmProgress.lblEmailAddress.Text = "Shutting down conversion. Waiting for " & x & " to complete."
                                Else
                                    _FrmProgress.lblEmailAddress.Text = "Waiting for " & x & " to complete."
                                End If

                                ' RecordCount is reused here as a pass counter. Each pass sleeps
                                ' 100 ms, so every 100th pass is about 10 seconds and RecordCount
                                ' / 10 gives the seconds, starting with a log at 0.
                                If RecordCount Mod 100 = 0 Then
                                    WriteToLog("YSButtonAction", "Waiting for " & x & " to complete for " & CStr(RecordCount / 10) & " sec")
                                End If

                                System.Windows.Forms.Application.DoEvents()
                                System.Threading.Thread.Sleep(100)
                                RecordCount += 1
                            Loop

                            DisposeCProcessPDF()

                            ' The form is closed only after every processor is idle, and both
                            ' references are cleared so ProcError does not try to close it again.
                            _FrmProgress.Close()
                            _FrmProgress = Nothing
                            GlobalShared.m_FrmProgress = Nothing

                            DisposeCProcessPDF()
                            ' A cancelled save prompt (MyRule cleared) ends the whole run here.
                            If MyRule Is Nothing Then GoTo SaveRules
SkipFolder:
                            ' Reached for every opened folder, whether it had results or not, so
                            ' the recordset reference is dropped before the next folder.
                            Records = Nothing
                        End If
                    Next k
                    MyRule.DateLastUsed = Now() 'Always update the rule's DateLastUsed regardless of whether the program's processing found emails or not.
                End If

            End If
        Next j

SaveRules:
        ' Reached after every rule, and also directly when loading fails or a save prompt is
        ' cancelled, so the timer is always restarted on a normal exit.
        ReturnBool = RulesC.Save("")
        RulesC = Nothing
        StartTimer()


        Exit Sub

' On an error, the timer is restarted first, then the progress form is closed if open, and an
' error status followed by a ready status goes to the engine queue. RulesC.Save is not called on
' this path, so rule changes made during this tick, such as an advanced next occurrence or Bates
' number, are not written.
ProcError:
        StartTimer()
        If _FrmProgress IsNot Nothing Then
            _FrmProgress.Close()
            _FrmProgress = Nothing
            GlobalShared.m_FrmProgress = Nothing
        End If

        m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Error; " & CorrelationID.ToString() & "; Error " & Err.Description)
        m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")

        YSUtil_MsgBox("Error occurred at line " & CStr(ResultCase) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFProm_TimedRuleTimer_TimerTick")
    End Sub
    ''' <summary>
    ''' Creates the timer on first use, tagged with the caller section and friendly name, then
    ''' starts it and sets m_TimedRuleTimerRunning. Interval is in milliseconds:
    ''' m_timerIntervalDefault minutes times 60000, so 5 gives 300000. Returns True on success; an
    ''' error shows a message and returns False.
    ''' </summary>
    Public Function StartTimer() As Boolean
        On Error GoTo ProcError

        If m_TimedRuleTimer Is Nothing Then
            m_TimedRuleTimer = New COutlookTimer()
            m_TimedRuleTimer.CallerSection = m_section
            m_TimedRuleTimer.CallerFriendlyName = m_friendlyName
        End If
        m_TimedRuleTimer.Interval = m_timerIntervalDefault * 60 * 1000 ' 5 minutes
        m_TimedRuleTimer.StartTimer()
        m_TimedRuleTimerRunning = True
        Return True

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "SaveAsPDFPro.StartTimer")
        StartTimer = False
    End Function
    ''' <summary>
    ''' Public wrapper around FilterBy that also logs the clause. A date left at its default Nothing
    ''' leaves that bound out, and any error shows a message and returns an empty string.
    ''' </summary>
    Public Function Filter(Optional ByVal fromDate As Date = Nothing, Optional ByVal toDate As Date = Nothing, Optional ByVal SentEmail As Boolean = False) As String
        Dim mFilter As String

        On Error GoTo ProcError
        mFilter = FilterBy(fromDate, toDate, SentEmail)
        WriteToLog("Filter", "Filter: " & mFilter)
        Return mFilter

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.CTimedRule.Filter")
        Return ""
    End Function
    ''' <summary>
    ''' Builds only the condition text, without the WHERE keyword. The lower bound is exclusive and
    ''' the upper inclusive, so a mail stamped exactly at fromDate is not picked up. Times are
    ''' written in 24-hour form, so 9:05:07 PM becomes 21:05:07, and each "/" in the format is the
    ''' current culture's date separator. With both dates the text reads "ReceivedTime &gt; '...'
    ''' AND ReceivedTime &lt;= '...' ", with SentOn in place of ReceivedTime for sent mail.
    ''' </summary>
    Private Function FilterBy(ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal SentEmail As Boolean = False) As String
        Dim mFilter As String
        Dim mWhere As String
        Dim resultCase As Integer

        mFilter = ""
        mWhere = ""

        If fromDate <> Nothing Then
            resultCase = 6
            WriteToLog("Filter", "FromDate: " & fromDate.ToString)
            If mWhere <> "" Then
                mWhere &= " AND "
            End If
            If SentEmail Then
                mWhere &= "SentOn > '" & fromDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            Else
                mWhere &= "ReceivedTime > '" & fromDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            End If
        End If

        If toDate <> Nothing Then
            resultCase = 8
            WriteToLog("Filter", "ToDate: " & toDate.ToString)
            If mWhere <> "" Then
                mWhere &= " AND "
            End If
            If SentEmail Then
                mWhere &= "SentOn <= '" & toDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            Else
                mWhere &= "ReceivedTime <= '" & toDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            End If
        End If

        FilterBy = mWhere
        Exit Function

    End Function
    ''' <summary>
    ''' Fetches a message by entry ID with one retry. If the first GetMessageFromID gives Nothing,
    ''' the error is logged and cleared, and the call is made once more. On Error Resume Next keeps
    ''' failures from reaching the caller, which gets Nothing when both tries fail.
    ''' </summary>
    Public Function FetchRDOMailByID(ByVal myRDOSession As RDOSession, ByVal myEntryId As String) As RDOMail
        On Error Resume Next

        Dim myRDOMail As RDOMail

        FetchRDOMailByID = Nothing

        myRDOMail = myRDOSession.GetMessageFromID(myEntryId)
        If myRDOMail Is Nothing Then
            WriteToLog("FetchRDOMail", "Error occurred fetching email: " + Err.Description)
            Err.Clear()
            myRDOMail = myRDOSession.GetMessageFromID(myEntryId)
            If myRDOMail Is Nothing Then
                WriteToLog("FetchRDOMail", "Retry failed.  EntryId: " + myEntryId)
            Else
                WriteToLog("FetchRDOMail", "Retry succeeded.  Continuing...")
            End If
        End If
        Err.Clear()

        FetchRDOMailByID = myRDOMail
    End Function
    ''' <summary>
    ''' Combines the date part of dateFix with the time part of timeFix into one moment. If that
    ''' moment is still ahead, it is returned as short date plus short time; otherwise the string
    ''' from RecurrenceHelper.GetNextDateIfNotExpired for the series is returned. On an error, two
    ''' messages are shown and the function returns Nothing, since that path assigns no value.
    ''' </summary>
    Public Function GetFirstOccurrence(ByVal seriesInfo As String) As String
        Dim dateFix As Date
        Dim timeFix As Date
        Dim firstOccurenceDate As DateTime
        Dim nextOccurrenceDate As String

        On Error GoTo ProcError
        firstOccurenceDate = New DateTime(dateFix.Year, dateFix.Month, dateFix.Day, timeFix.Hour, timeFix.Minute, timeFix.Second)
        If firstOccurenceDate > Now Then
            Return firstOccurenceDate.ToShortDateString & " " & firstOccurenceDate.ToShortTimeString
        Else
            nextOccurrenceDate = RecurrenceHelper.GetNextDateIfNotExpired(firstOccurenceDate, seriesInfo)
            Return nextOccurrenceDate
        End If

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.GetFirstOccurrence")
        YSUtil_MsgBox("Parameters: " & CStr(firstOccurenceDate) & "; " & seriesInfo, MsgBoxResult.Ok, "SaveAsPDFPro.GetFirstOccurrence")
    End Function

End Class
End Namespace
