' Connects this module to the host engine's explorer and inspector events and runs the
' button-driven conversion of Outlook items to PDF. When an explorer opens, it points a Redemption
' session at Outlook's MAPI namespace and adds two explorer buttons. It then either starts the
' timed-rule timer and subscribes to the monitored folders that still resolve, or, when no rules
' exist yet, saves six default rules. A button press picks the item or selection and the button's
' rule, may prompt for save locations, and hands each item to the PDF queue one at a time through
' the shared _WorkStut and _WorkStutLock. It then waits for the ten processor slots to go idle and
' reports totals, with _ProcessingMultiPDFBusy keeping a second run from starting meanwhile.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Office.Interop
Imports System.IO
Imports C1.Win.C1Input
Imports HookLibrary
Imports System.ComponentModel
Imports Redemption
Imports ElnetoShared.CYSUtil
Imports SaveAsPDFPro.SaveAsPDFShared

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements ElnetoInterfaceEngine.IModuleAPI

#Region "USERDATA"
    '### Section for storing strings for language translations ###
    Private Const m_section As String = "SaveAsPDFPro" '<--- Don't change unless you want Lost settings for user if they upgrade your module DLL.!!!!
    Private Const m_friendlyName As String = "Save As PDF Pro" '<--- this can change anytime as it's only used for Message box titles, etc...not settings.

#End Region
    ''' <summary>
    ''' Creates nothing, whatever the log text says: it only checks whether the saved EntryId and
    ''' StoreId still open a folder through GlobalShared.m_rdoSession, which must already be set.
    ''' YSExplorerOpen subscribes to a folder only when this returns True.
    ''' </summary>
    Private Function CreateFolderTest(ByVal monitoredFolder As SaveAsPDFShared.COutlookFolder) As Boolean
        ' A failed lookup by EntryId alone leaves rdoFolder as Nothing instead of jumping to L0.
        ' The next lookup then tries again with the StoreId.
        On Error Resume Next
        CreateFolderTest = False
        Dim rdoFolder As Redemption.RDOFolder = GlobalShared.m_rdoSession.GetFolderFromID(monitoredFolder.EntryId)
        ' Clears any error left by the suppressed first lookup before normal error handling takes
        ' over.
        Err.Clear()
        On Error GoTo L0
        If rdoFolder Is Nothing Then
            ' The second lookup names the store as well as the entry, so it can find folders that
            ' the EntryId alone did not.
            rdoFolder = GlobalShared.m_rdoSession.GetFolderFromID(monitoredFolder.EntryId, monitoredFolder.StoreId)
            If rdoFolder Is Nothing Then
                WriteToLog("CreateFolderTest", "Failed to create folder " & monitoredFolder.FullPathName)
            Else
                WriteToLog("CreateFolderTest", "Successfully created folder " & monitoredFolder.FullPathName)
                Return True
            End If
        Else
            WriteToLog("CreateFolderTest", "Successfully created default folder " & monitoredFolder.FullPathName)
            Return True
        End If

        rdoFolder = Nothing
        Exit Function
' Reached only when the StoreId lookup raises an error. The function still returns False, as set
' at entry, after showing the error and both ids.
L0:
        Dim Message As String
        Message = "Error occurred recreating folder " & monitoredFolder.FullPathName & ".  Reason: " & Err.Description
        MsgBox(Message, MsgBoxStyle.OkCancel, m_friendlyName)
        YSUtil_MsgBox(Message, MsgBoxResult.Ok, "SaveAsPDFPro.CreateFolderTest")
        Message = "More info => EntryID: " & monitoredFolder.EntryId
        YSUtil_MsgBox(Message, MsgBoxResult.Ok, "SaveAsPDFPro.CreateFolderTest")
        Message = "More info => StoreID: " & monitoredFolder.StoreId
        YSUtil_MsgBox(Message, MsgBoxResult.Ok, "SaveAsPDFPro.CreateFolderTest")
    End Function

    Private Function YSInspectorDeactivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer
    End Function

#Region "Imported_Functions"


#End Region

#Region "Interface_IModuleAPI"

#Region "Interface_IModuleAPI_YSExplorer"
    ''' <summary>
    ''' Order matters here: the Redemption session must be in GlobalShared before
    ''' EnsureDefaultSettings and CreateFolderTest run, because the folder probes use it. The button
    ''' ids kept in m_explorerButton and m_explorerButtonPortfolio are the values YSButtonAction
    ''' compares buttonId against.
    ''' </summary>
    Private Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerOpen
        On Error GoTo L0
        Dim olNs As Outlook.NameSpace = m_engine.olApp.GetNamespace("MAPI")
        GlobalShared.m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        ' Handing Outlook's own MAPIOBJECT to the Redemption session makes it share Outlook's
        ' logged-on profile instead of logging on separately.
        GlobalShared.m_rdoSession.MAPIOBJECT = olNs.MAPIOBJECT
        EnsureDefaultSettings()

        m_engine.YSAddButtonExplorer(Me, m_explorerButton, 0, m_friendlyName, False, explorer, "SaveAsPDFPro-Standard", "Save As PDF")
        m_engine.YSAddButtonExplorer(Me, m_explorerButtonPortfolio, 0, "Save As PDF Portfolio", False, explorer, "SaveAsPDFPro-CreatePDFPortfolio", "Save As PDF Portfolio")


        Dim oRules As New SaveAsPDFShared.CRules
        ' If Load fails, nothing below runs: no timer, no folder subscriptions and no default
        ' rules.
        If oRules.Load("") Then
            If oRules.Count > 0 Then
                Dim i As Integer
                ' Stops at the first rule that wants a timed run. StartTimer is called at most
                ' once, and not at all if m_TimedRuleTimerRunning is already True from an earlier
                ' explorer.
                For i = 0 To oRules.Count - 1
                    Dim Rule As SaveAsPDFShared.CRule = oRules.Item(i)
                    If Rule.EnabledTimedRuleWanted Then
                        If m_TimedRuleTimerRunning = False Then
                            StartTimer()
                            m_TimedRuleTimerRunning = True
                            Exit For
                        End If
                        Exit For
                    End If
                Next i

                ' Each monitored folder is probed with CreateFolderTest. Only the ones that
                ' resolve get an item-event subscription keyed by their EntryId and StoreId; the
                ' others are skipped and only logged.
                Dim monitoredFolders As SaveAsPDFShared.COutlookFolders = oRules.UniqueMonitoredFolders
                WriteToLog("YSExplorerOpen", "Preparing to map " & monitoredFolders.Count & " folders")

                Dim j As Integer
                For j = 0 To monitoredFolders.Count - 1
                    Dim monitoredFolder As SaveAsPDFShared.COutlookFolder = monitoredFolders.Item(j)
                    If CreateFolderTest(monitoredFolder) Then
                        m_engine.YSSubscribeToItemEvent(Me, ElnetoInterfaceEngine.EventSelectors.EventSelectorType.Folder, monitoredFolder.EntryId, monitoredFolder.StoreId)
                        WriteToLog("YSExplorerOpen", "Mapping folder " & monitoredFolder.FullPathName)
                    End If
                    monitoredFolder = Nothing
                Next j
                monitoredFolders = Nothing
            Else
                ' With an empty rule set, six rules with RuleId 1 to 6 are seeded and saved.
                ' YSButtonAction finds the two toolbar rules by their Tag text, so those strings
                ' must stay identical to the ones passed to LoadButtonRule.
                Dim Rule As New SaveAsPDFShared.CRule
                Rule.Enabled = True
                Rule.RuleId = 1
                Rule.Tag = "Save As PDF (toolbar button)"
                Rule.PDFFileOptionsSaveAllAsOneWanted = True
                oRules.Add(Rule)
                Rule = Nothing

                Rule = New SaveAsPDFShared.CRule
                Rule.Enabled = True
                Rule.RuleId = 2
                Rule.Tag = "Save As PDF Portfolio (toolbar button)"
                Rule.PDFFileOptionsSaveAllAsOneWanted = False
                Rule.PDFFileOptionsPortfolioWanted = True
                oRules.Add(Rule)
                Rule = Nothing

                Rule = New SaveAsPDFShared.CRule
                Rule.Enabled = True
                Rule.RuleId = 3
                Rule.Tag = "Windows Monolithic Conversion (options button)"
                Rule.PDFFileOptionsSaveAllAsOneWanted = True
                Rule.PDFFileOptionsMonolithicFileWanted = True
                oRules.Add(Rule)
                Rule = Nothing

                Rule = New SaveAsPDFShared.CRule
                Rule.Enabled = True
                Rule.RuleId = 4
                Rule.Tag = "Windows PDF Portfolio Conversion (options button)"
                Rule.PDFFileOptionsSaveAllAsOneWanted = True
                Rule.PDFFileOptionsPortfolioWanted = True
                oRules.Add(Rule)
                Rule = Nothing

                Rule = New SaveAsPDFShared.CRule
                Rule.Enabled = True
                Rule.RuleId = 5
                Rule.Tag = "Windows PDF Process Now Conversion (options button)"
                Rule.PDFFileOptionsSaveAllAsOneWanted = True
                oRules.Add(Rule)
                Rule = Nothing

                Rule = New SaveAsPDFShared.CRule
                Rule.Enabled = True
                Rule.RuleId = 6
                Rule.Tag = "Windows PDF Process MSG Now Conversion (options button)"
                Rule.PDFFileOptionsSaveAllAsOneWanted = True
                oRules.Add(Rule)
                Rule = Nothing

                oRules.Save("")
            End If

        End If
        oRules = Nothing
        olNs = Nothing

        Exit Function
' An error here can come after the buttons were already added; the handler only reports it.
L0:
        Dim Message As String
        Message = "Errro occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(Message, Nothing, "SaveAsPDFPro.YSExplorerOpen")
    End Function

    ''' <summary>
    ''' The explorer close, activate and deactivate hooks have no work to do and return the Integer
    ''' default of 0.
    ''' </summary>
    Private Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerClose

    End Function

    Private Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerActivate


    End Function

    Private Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerDeactivate


    End Function

#End Region

#Region "Interface_IModuleAPI_YSInspector"
    ''' <summary>
    ''' Adds the inspector button only when the open item's type name is MailItem or MeetingItem and
    ''' its Sent flag is True. Unsent drafts and other item types get no button. Sent is read
    ''' late-bound, which is why objItem is typed Object.
    ''' </summary>
    Private Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorOpen

        On Error GoTo L0
        Dim objItem As Object

        Dim iCount As Integer = 2
        objItem = inspector.CurrentItem

        iCount = 4
        If OutlookTypeName(objItem) = "MailItem" Or OutlookTypeName(objItem) = "MeetingItem" Then
            If objItem.Sent = True Then
                iCount = 6
                m_engine.YSAddButtonInspector(Me, m_inspectorButton, 0, m_friendlyName, False, inspector, m_section, m_friendlyName)
            End If
        End If
        iCount = 8
        ' Releases the COM reference to the inspector's item once the check is done, so this
        ' module does not keep it alive.
        YSUtil_DestroyComObject(objItem)
        iCount = 10
        objItem = Nothing

        Exit Function
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "SaveAsPDFPro.YSInspectorOpen")
    End Function

    ''' <summary>
    ''' The inspector close, activate and deactivate hooks have no work to do and return 0.
    ''' </summary>
    Private Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorClose

    End Function

    Private Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorActivate

    End Function

    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorDeactivate

    End Function

#End Region

#Region "Interface_IModuleAPI_Misc"

    ''' <summary>
    ''' Returns 1 after a full run and 0 on cancel or error. The flow is: mark busy, set up the
    ''' processors, collect the items and the rule, hand the items off one at a time, wait for every
    ''' slot, then report. Each exit after the busy guard closes the progress form, clears
    ''' _ProcessingMultiPDFBusy and sends Status:Ready.
    ''' </summary>
    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSButtonAction
        Dim strSavedFileName As String = String.Empty
        On Error GoTo L0
        m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Busy")
        ' Only one conversion run may be active; a second press while one is running is turned
        ' away here.
        If _ProcessingMultiPDFBusy = True Then
            MsgBox("Wait for current job to complete", MsgBoxStyle.OkOnly, m_friendlyName)
            Exit Function
        End If
        _ProcessingMultiPDFBusy = True
        YSButtonAction = 0

        GlobalShared.m_ProcessorCount = Environment.ProcessorCount
        WriteToLog("YSButtonAction", "Processor Count =  " & GlobalShared.m_ProcessorCount)
        InitCProcessPDF()

        ' Clears the file names collected by an earlier run so they do not carry over into this
        ' one.
        GlobalShared.m_FileNames.Clear()


        Dim Stage As Integer = 2
        Stage = 4
        Dim olApplication As Outlook.Application = m_engine.olApp
        Dim olExplorer As Outlook.Explorer = olApplication.ActiveExplorer

        Dim objFolder As Outlook.MAPIFolder
        Dim selectedItems As Object
        ' The inspector button saves the message open in the inspector, not the explorer's selection.
        If buttonId = m_inspectorButton Then
            ' Wraps the single inspector item in a Collection, which is 1-based like
            ' Explorer.Selection. The loop below can then index selectedItems(i) the same way for
            ' both buttons, and the folder comes from the item's Parent.
            selectedItems = New Collection From {olApplication.ActiveInspector.CurrentItem}
            objFolder = selectedItems(1).Parent
        Else
            objFolder = olExplorer.CurrentFolder
            selectedItems = olExplorer.Selection
        End If

        WriteToLog("YSButtonAction", "Preparing to examine " & selectedItems.Count & " items in folder " & objFolder.FolderPath)
        Stage = 6
        _FrmProgress = New frmProgress
        GlobalShared.m_FrmProgress = _FrmProgress
        _FrmProgress.ProgressBar1.Minimum = 0
        ' The progress bar counts items, so its maximum is the number of items to convert.
        _FrmProgress.ProgressBar1.Maximum = selectedItems.Count
        _FrmProgress.ProgressBar1.Value = 0
        _FrmProgress.ProgressBar1.Visible = True
        _FrmProgress.TopMost = True
        _FrmProgress.Show()
        System.Windows.Forms.Application.DoEvents()
        _CancelConversion = False
        Stage = 10
        Dim oRules As New SaveAsPDFShared.CRules
        Dim Rule As SaveAsPDFShared.CRule
        ' The inspector button and any unknown id fall back to the standard toolbar rule. The Tag
        ' strings are the ones seeded in YSExplorerOpen.
        Select Case buttonId
            Case m_explorerButton 'Toolbar button for Save As PDF
                Rule = oRules.LoadButtonRule("Save As PDF (toolbar button)")
            Case m_explorerButtonPortfolio 'Toolbar button for Save As PDF Portfolio
                Rule = oRules.LoadButtonRule("Save As PDF Portfolio (toolbar button)")
            Case Else 'Toolbar button for Save As PDF
                Rule = oRules.LoadButtonRule("Save As PDF (toolbar button)")
        End Select

        Stage = 14
        Dim olFolder As New SaveAsPDFShared.COutlookFolder
        olFolder.EntryId = objFolder.EntryID
        olFolder.StoreId = objFolder.StoreID

        Stage = 16
        Dim iPreviousAttachmentNumber As Integer

        ' Items are walked from last to first, so the next index expected to complete starts at
        ' the count. For example, with 3 selected items the loop runs i = 3, 2, 1.
        _NextIndexToComplete = selectedItems.Count
        SaveAsPDFShared.GlobalShared.m_FolderPromptForText = True
        For i As Integer = selectedItems.Count To 1 Step -1
            Dim objItem As Object
            objItem = selectedItems(i)
            Dim Mail As Redemption.RDOMail = FetchRDOMail(objItem)
            Stage = 18

            ' The prompt sits inside the loop, so it appears once per item. The suggested name is
            ' built from the mail and the rule's current Bates value. If the user picks another
            ' folder, the rule is updated and saved, so the next item and the next run start
            ' there.
            If Rule.PDFFileOptionsPromptBeforeFolderSaveWanted Then
                _FrmProgress.TopMost = False
                Dim param As New CProcessPDF.PassProccesStut
                param.Rule = Rule
                param.BatesNumber = Rule.PDFFileOptionsBates
                strSavedFileName = PreparePDFFileName(Mail, param)
                Dim strFullPathWithName As String 'String containing orignal path and new name.
                Dim oldPath As String
                oldPath = Rule.PDFFileOptionsSaveFolder
                strFullPathWithName = SaveAsPrompt(oldPath & strSavedFileName, "Choose where to save the PDF file") 'This is what the user chooses to save the file as.
                If strFullPathWithName <> String.Empty Then
                    Rule.PDFFileOptionsSaveFolder = YSUtil_FixPath(Path.GetDirectoryName(strFullPathWithName))
                    strSavedFileName = Path.GetFileName(strFullPathWithName)
                    ' The rule is saved only when the chosen folder differs from the stored one.
                    ' Choosing the same folder writes nothing.
                    If Rule.PDFFileOptionsSaveFolder <> oldPath Then
                        Rule.DateModified = Now()
                        Rule.DateLastUsed = Now()
                        oRules.Save("")
                    End If
                Else
                    ' When the user cancels the dialog, the whole run stops. This cleanup must
                    ' match the normal ending: wait for the items already queued, release the
                    ' processors, close the progress form, clear the busy flag and send Ready.
                    WaitAndDisposeCProcessPDF()
                    Rule = Nothing
                    objFolder = Nothing
                    olExplorer = Nothing
                    olApplication = Nothing
                    _FrmProgress.Close()
                    _FrmProgress = Nothing
                    GlobalShared.m_FrmProgress = Nothing
                    _ProcessingMultiPDFBusy = False
                    m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")
                    Exit Function
                End If
                _FrmProgress.TopMost = True
            End If

            ' Same pattern for the attachments folder. An empty answer from the folder picker ends
            ' the whole run with the same cleanup as the save-file prompt.
            If Rule.PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted Then
                _FrmProgress.TopMost = False
                Dim oldPath As String
                oldPath = Rule.PDFFileOptionsSaveAttachmentsFolder
                Dim strFullPathForAttachments As String = GlobalShared.FetchSaveAttachmentFolder(oldPath)
                If strFullPathForAttachments <> String.Empty Then
                    Rule.PDFFileOptionsSaveAttachmentsFolder = YSUtil_FixPath(strFullPathForAttachments)
                    If Rule.PDFFileOptionsSaveAttachmentsFolder <> oldPath Then
                        Rule.DateModified = Now()
                        Rule.DateLastUsed = Now()
                        oRules.Save("")
                    End If
                Else
                    WaitAndDisposeCProcessPDF()
                    Rule = Nothing
                    objFolder = Nothing
                    olExplorer = Nothing
                    olApplication = Nothing
                    _FrmProgress.Close()
                    _FrmProgress = Nothing
                    GlobalShared.m_FrmProgress = Nothing
                    _ProcessingMultiPDFBusy = False
                    m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")
                    Exit Function
                End If
                _FrmProgress.TopMost = True
            End If

            ' Here the stored value is a full portfolio file path, not a folder. It is compared as
            ' a whole and saved only when it changes.
            If Rule.PDFFileOptionsPromptBeforeFolderSavePortfolioWanted Then
                _FrmProgress.TopMost = False
                Dim strFullPathWithName As String
                Dim strFullPathWithName_Orig As String
                strFullPathWithName_Orig = Rule.PortfolioSettingsPDFPortfolioFileName
                strFullPathWithName = SaveAsPrompt(strFullPathWithName_Orig, "Choose where to save Portfolio PDF file")
                If strFullPathWithName <> String.Empty Then
                    If Rule.PortfolioSettingsPDFPortfolioFileName <> strFullPathWithName Then
                        Rule.PortfolioSettingsPDFPortfolioFileName = strFullPathWithName
                        Rule.DateModified = Now()
                        Rule.DateLastUsed = Now()
                        oRules.Save("")
                    End If
                Else
                    WaitAndDisposeCProcessPDF()
                    Rule = Nothing
                    objFolder = Nothing
                    olExplorer = Nothing
                    olApplication = Nothing
                    _FrmProgress.Close()
                    _FrmProgress = Nothing
                    GlobalShared.m_FrmProgress = Nothing
                    _ProcessingMultiPDFBusy = False
                    m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")
                    Exit Function
                End If
                _FrmProgress.TopMost = True
            End If
            Stage = 20

            ' Hand-off protocol: _WorkStutLock is set before _WorkStut is filled, DoPDFQue is
            ' called, and the wait loop below spins until the lock turns False. Because _WorkStut
            ' is reused for every item, the next item must not overwrite it before the current one
            ' has been taken.
            With _WorkStut
                _WorkStutLock = True
                .Rule = Rule
                .SavedFileName = strSavedFileName
                .Engine = m_engine
                .RdoSession = GlobalShared.m_rdoSession
                .RDOMail = Mail
                .index = i

                ' Bates numbering is also needed when either rename keyword list contains "<bates
                ' number>", matched without regard to case.
                Dim strKeywords As String = Rule.PDFFileOptionsRenameKeywords & Rule.PDFFileOptionsAttachmentsRenameKeywords
                Dim bkeywordBatesNumberFound As Boolean = False
                'Check if user wanted a Bate number.
                If strKeywords.IndexOf("<bates number>", StringComparison.OrdinalIgnoreCase) <> -1 Then
                    bkeywordBatesNumberFound = True
                End If

                ' PDFFileOptionsBates is a padded digit string. Example with Bates "0007",
                ' attachment incrementing on and a mail with 2 attachments: the parent gets
                ' "0008", the range becomes "0008;0010", and the rule is left at "0010". Without
                ' attachment incrementing, the rule simply advances to "0008".
                If Rule.ActionsWatermarkFooterWanted Or bkeywordBatesNumberFound Then
                    If Rule.ActionsWatermarkFooterLeft = "Bates Number" Or Rule.ActionsWatermarkFooterCenter = "Bates Number" Or Rule.ActionsWatermarkFooterRight = "Bates Number" Then
                        iPreviousAttachmentNumber = Rule.PDFFileOptionsBates
                        If Rule.PDFFileOptionsIncrementBatesAttachments Then
                            Dim RealAtt As New ElnetoShared.CRealAttachments
                            .BatesNumber = Rule.PDFFileOptionsBates
                            iPreviousAttachmentNumber = iPreviousAttachmentNumber + 1
                            Dim strEntireBatesForParent As String = iPreviousAttachmentNumber.ToString("D" & Rule.PDFFileOptionsBates.Length)

                            RealAtt.Section = m_section
                            RealAtt.olApp = m_engine.olApp
                            Dim iAttachmentCountForMail As Integer = RealAtt.Count(Mail)
                            Stage = 316
                            iPreviousAttachmentNumber = iPreviousAttachmentNumber + iAttachmentCountForMail
                            Dim strNextEntireBatesForThisEmail As String = iPreviousAttachmentNumber.ToString("D" & Rule.PDFFileOptionsBates.Length)
                            .AttchmentBates = strEntireBatesForParent & ";" & strNextEntireBatesForThisEmail
                        Else
                            .BatesNumber = Rule.PDFFileOptionsBates
                            iPreviousAttachmentNumber = iPreviousAttachmentNumber + 1
                        End If
                    Else
                        .BatesNumber = Rule.PDFFileOptionsBates 'This bates number is never used, but when I was not initializing it here, other module settings would be cleared and cause converstion problems. 
                        ' In this branch a non-numeric Bates value leaves
                        ' iPreviousAttachmentNumber at whatever it already held (0 for the first
                        ' item) before adding 1.
                        If IsNumeric(Rule.PDFFileOptionsBates) Then iPreviousAttachmentNumber = Rule.PDFFileOptionsBates
                        iPreviousAttachmentNumber = iPreviousAttachmentNumber + 1
                    End If


                    'Fix paddings for bates numbers in the rule.
                    Rule.PDFFileOptionsBates = iPreviousAttachmentNumber.ToString("D" & Rule.PDFFileOptionsBates.Length)
                    oRules.Save("")
                End If

                ' Asks for ordered completion whenever the rule merges output into one file or
                ' portfolio, prints, or runs a program afterwards.
                If Rule.PDFFileOptionsMonolithicFileWanted Or
                    Rule.PDFFileOptionsPortfolioWanted Or
                    Rule.ActionsPrintWanted Or
                    Rule.ActionsExecuteProgramWanted Then
                    .CompleteInOrder = True
                End If
            End With

            DoPDFQue()
            ' DoEvents keeps the progress form and its cancel control responsive while waiting.
            ' The 200 ms sleep keeps the wait from spinning the CPU.
            While _WorkStutLock = True
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            ' Cancel is checked only between hand-offs. Items already queued keep running, and the
            ' wait loop below still waits for them.
            If _CancelConversion Then Exit For

        Next

        Dim l As Integer
        Dim iWaitCount As Integer
        ' Slots 1 to 10 are all polled. The label lists the busy ones, for example "Process 2,
        ' Process 5". Each pass sleeps 100 ms, so logging every 100 passes is about every 10
        ' seconds, and iWaitCount / 10 gives seconds: pass 0 logs "0 sec", pass 100 logs "10 sec".
        While _CProcessPDFBusy(1) Or _CProcessPDFBusy(2) Or _CProcessPDFBusy(3) Or _CProcessPDFBusy(4) Or _CProcessPDFBusy(5) Or _CProcessPDFBusy(6) Or _CProcessPDFBusy(7) Or _CProcessPDFBusy(8) Or _CProcessPDFBusy(9) Or _CProcessPDFBusy(10)
            Dim strMessage As String = String.Empty
            For l = 1 To 10
                If _CProcessPDFBusy(l) Then
                    If strMessage.Length = 0 Then
                        strMessage = strMessage & "Process " & l.ToString
                    Else
                        strMessage = strMessage & ", Process " & l.ToString
                    End If
                End If
            Next l
            If _CancelConversion Then
                _FrmProgress.lblEmailAddress.Text = "Shutting down conversion. Waiting for " & strMessage & " to complete."
            Else
                _FrmProgress.lblEmailAddress.Text = "Waiting for " & strMessage & " to complete."
            End If

            If iWaitCount Mod 100 = 0 Then
                WriteToLog("YSButtonAction", "Waiting for " & strMessage & " to complete for " & iWaitCount / 10 & " sec")
            End If

            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)
            iWaitCount = iWaitCount + 1
        End While
        ' The processors are disposed only after every slot reports idle. The cancel paths above
        ' use WaitAndDisposeCProcessPDF, which does the waiting itself.
        DisposeCProcessPDF()

        _FrmProgress.Close()
        _FrmProgress = Nothing
        GlobalShared.m_FrmProgress = Nothing
        System.Windows.Forms.Application.DoEvents()
        Stage = 30
        Rule.DateLastUsed = Now()
        oRules.Save("")

        ' Both flags come from stored settings with "False" as the default and are converted to
        ' Boolean. Once a user ticks the checkbox in a result box, that box is not shown again.
        Dim bExceptionSuppressWarningsWanted As Boolean = GetSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressWarningsWanted", "False")
        Dim bExceptionSuppressSuccessWanted As Boolean = GetSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressSuccessWanted", "False")

        ' A run with zero errors shows the success box; any error count shows the failure box
        ' instead. Each box is governed only by its own suppress flag.
        If GlobalShared._TotalPDFErrorCount = 0 Then
            If bExceptionSuppressSuccessWanted = False Then
                Dim successCheckState As CheckState = CheckState.Unchecked
                Dim appIcon As New System.Drawing.Icon(My.Application.Info.DirectoryPath & "\Images\ElnetoSoftware.ico")
                InfoBox.InformationBox.Show("Successfully saved " & GlobalShared._TotalPDFCount & " emails with " & GlobalShared._TotalPDFErrorCount & " errors", successCheckState, m_friendlyName, appIcon, InfoBox.InformationBoxCheckBox.Show, InfoBox.InformationBoxOrder.TopMost)
                appIcon.Dispose()
                If successCheckState = CheckState.Checked Then
                    SaveSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressSuccessWanted", "True")
                    bExceptionSuppressSuccessWanted = True
                End If
            End If
        Else
            If bExceptionSuppressWarningsWanted = False Then
                Dim failedCheckState As CheckState = CheckState.Indeterminate
                Dim appIcon As New System.Drawing.Icon(My.Application.Info.DirectoryPath & "\Images\ElnetoSoftware.ico")
                InfoBox.InformationBox.Show("Failed to save email count " & GlobalShared._TotalPDFErrorCount & " of " & GlobalShared._TotalPDFCount & " emails", failedCheckState, m_friendlyName, appIcon, InfoBox.InformationBoxCheckBox.Show, InfoBox.InformationBoxOrder.TopMost)
                appIcon.Dispose()
                If failedCheckState = CheckState.Checked Then
                    SaveSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressWarningsWanted", "True")
                    bExceptionSuppressWarningsWanted = True
                End If
            End If
        End If
        ' Totals are logged even when both result boxes are suppressed.
        WriteToLog("YSButtonAction", "Successfully saved " & GlobalShared._TotalPDFCount & " emails with " & GlobalShared._TotalPDFErrorCount & " errors")

        Rule = Nothing
        objFolder = Nothing
        selectedItems = Nothing
        olExplorer = Nothing
        olApplication = Nothing

        YSUtil_FlushMemoryOutLook(False)
        ' Returning 1 marks a completed run. The busy flag is cleared before Ready is sent, so a
        ' press that follows Ready is not turned away.
        YSButtonAction = 1
        _ProcessingMultiPDFBusy = False
        m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")
        Exit Function
' Stage is a progress marker set along the method (2 to 30, plus 316 inside the Bates branch), not
' a source line. The null-conditional Close handles errors raised before the progress form exists.
L0:
        Dim Message As String

        Message = "Error occurred at line " & Stage & ".  Reason: " & Err.Description

        YSUtil_MsgBox(Message, MsgBoxResult.Ok, "SaveAsPDFPro.ButtonAction")

        _FrmProgress?.Close()
        _FrmProgress = Nothing
        GlobalShared.m_FrmProgress = Nothing
        _ProcessingMultiPDFBusy = False
        m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")
    End Function

#End Region

#End Region


End Class
End Namespace
