' Handles the host engine's item-arrival callback. Each arriving item gets a GUID built from an
' MD5 of its folder, subject, time and entry id, and the engine queue is told Processing, Busy,
' then Done or Error, then Ready. The arrival loads the rule set and hands the RDO message to
' SaveOneItem. SaveOneItem walks every rule not flagged as timed, checks folder and conditions,
' advances Bates counters and drives the PDF conversion, pumping window messages until its busy
' flags clear. Helpers fetch an RDO message by entry id with one retry, classify signed messages,
' filter message classes against a stored list and show a save dialog that trims over-long names.
Imports HookLibrary
Imports Microsoft.Office.Interop

Imports ElnetoShared
Imports ElnetoTimers
Imports System.IO
Imports Microsoft.Win32
Imports ElnetoInterfaceEngine

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Text.RegularExpressions

Imports System.ComponentModel
Imports InfoBox
Imports C1.Win.C1Input
Imports C1.C1Zip
Imports SaveAsPDFPro.SaveAsPDFShared

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements IModuleAPI

    ''' <summary>
    ''' The menu and hotkey callbacks have empty bodies, so each returns the default 0 and does
    ''' nothing.
    ''' </summary>
    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
    End Function

    Private Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
    End Function

    ''' <summary>
    ''' Only the olITEM_ARRIVE selector is handled; any other selector falls straight to Exit
    ''' Function and returns 0 without touching the item.
    ''' </summary>
    Private Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
        Dim myMsg As String
        Dim rdoMsg As String = String.Empty
        Dim ID As Guid
        Dim rulesAreDirty As Boolean = False

        ' Any error jumps to Err_, which posts Error and Ready and shows a message box. If the
        ' failure comes before hashing, ID is still the empty Guid in those messages.
        On Error GoTo Err_
        Dim msgClass As String = OutlookTypeName(item)
        If EventSelector = EventSelectors.EventSelectorType.olITEM_ARRIVE Then
            If msgClass = "MailItem" Then
                ' The hash input is fixed per item and section, so every status message for one
                ' arrival carries the same GUID. Mail items add the received time to the hash.
                ID = YSUtil_GetMD5FromStringConvertToGUID(m_section + folderEntryId + item.subject + item.ReceivedTime.ToString + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Processing; " & ID.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Busy")
            Else
                ' Non-mail items hash the same fields but leave out the received time.
                ID = YSUtil_GetMD5FromStringConvertToGUID(m_section + folderEntryId + item.subject + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Processing; " & ID.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Busy")
            End If

            Dim typeName As String = OutlookTypeName(item)
            WriteToLog("YSItemEvent", typeName & " arrived with subject " & item.Subject)
            ' A StorageItem ends here with Error then Ready, and the rule set is never loaded.
            If typeName = "StorageItem" Then
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Error; " & ID.ToString & "; Not Support type: StorageItem ")
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")
                Return 0
            End If

            GlobalShared.m_FolderPromptForText = True

            Dim rules As New CRules
            Dim rulesWereLoaded As Boolean = rules.Load()

            ' If Load returns False, nothing is saved and rdoMsg stays empty, so the engine is
            ' still told Done.
            If rulesWereLoaded Then
                rulesAreDirty = False

                Dim olApp As Outlook.Application = m_engine.olApp
                Dim myRDOMail As Redemption.RDOMail = FetchRDOMail(item)

                If Not myRDOMail Is Nothing Then
                    Dim myFolder As New COutlookFolder
                    myFolder.EntryId = folderEntryId
                    myFolder.StoreId = folderStoreId


                    ' SaveOneItem writes its error text into rdoMsg through the ByRef parameter.
                    ' It returns True only when that text is empty, and that result marks the
                    ' rules for saving.
                    Dim myResult As Boolean = SaveOneItem(myRDOMail, rules, olApp, rdoMsg, myFolder)
                    If myResult Then rulesAreDirty = True

                    myFolder = Nothing
                End If

                myRDOMail = Nothing
                olApp = Nothing
            End If

            ' This extra save comes on top of the saves SaveOneItem makes after each matched rule.
            If rulesAreDirty Then rules.Save()
            rules = Nothing
            ' Length is used as the condition: any non-zero length converts to True and reports
            ' Error with the collected text.
            If rdoMsg.Length Then
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Error; " & ID.ToString & "; Error " & rdoMsg)
            Else
                m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Done; " & ID.ToString & "; Complete")
            End If

            m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")

        End If
        Exit Function
Err_:
        m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Error; " & ID.ToString & "; Error " & Err.Description)
        m_engine.YSSendMessageToModule("EngineQueue", "SaveAsPDFPro; Status:Ready")
        myMsg = "Error occurred.  Reason: " + Err.Description
        YSUtil_MsgBox(myMsg, , "SaveAsPDFPro.YSItemEvent")
    End Function

    ''' <summary>
    ''' Tries the lookup twice under On Error Resume Next, so exceptions are swallowed and only
    ''' logged. Returns Nothing if both attempts fail, and clears Err so the caller sees no pending
    ''' error.
    ''' </summary>
    Public Function FetchRDOMailFromID(myRDOSession As Redemption.RDOSession, myEntryId As String) As Redemption.RDOMail
        On Error Resume Next

        Dim myRDOMail As Redemption.RDOMail = Nothing
        myRDOMail = myRDOSession.GetMessageFromID(myEntryId)
        If myRDOMail Is Nothing Then

            '*** It's possible we got an exception.  Try it again.

            WriteToLog("FetchRDOMail", "Error occurred fetching email: " + Err.Description)
            Err.Clear()

            myRDOMail = myRDOSession.GetMessageFromID(myEntryId)
            If myRDOMail Is Nothing Then

                '*** No luck.  Call it quits.

                WriteToLog("FetchRDOMail", "Retry failed.  EntryId: " + myEntryId)
            Else

                '*** Success with the retry.  Continue on.

                WriteToLog("FetchRDOMail", "Retry succeeded.  Continuing...")
            End If
        End If

        Err.Clear()
        FetchRDOMailFromID = myRDOMail
    End Function
    ''' <summary>
    ''' Runs every applicable rule against one message and converts it once per matching rule.
    ''' Returns True whenever the conversion left _ErrorText empty, which includes the case where no
    ''' rule matched at all. Returns False if another save is in progress or an error occurs.
    ''' </summary>
    Private Function SaveOneItem(myRDOMail As Redemption.RDOMail,
                                 rules As CRules,
                                 olApp As Outlook.Application,
                                 ByRef ErrorText As String,
                                 Optional myFolder As COutlookFolder = Nothing,
                                 Optional retriesOnlyWanted As Boolean = False) As Boolean
        Dim savedFileName As String = String.Empty

        ' errorLine is a breadcrumb that the error handler reports as the "line". For example, 316
        ' means the attachment count for Bates numbering was reached.
        Dim errorLine As Int32
        On Error GoTo Err_
        errorLine = 2
        ' DoEvents can deliver another arrival event while one is in progress. That second call
        ' runs on the same thread, above the first one, so the first one cannot clear
        ' _ProcessPDFBusy until it returns: it is turned away with an error, not made to wait.
        ' Both exit paths reset the flag, so a missed reset would turn away every later item.
        If _ProcessPDFBusy Then
            ErrorText = "Another email is being saved"
            Return False
        End If
        _ProcessPDFBusy = True
        _ErrorText = String.Empty
        ' Rules run in index order. A message matching three rules is converted three times, each
        ' time with that rule's settings.
        For ruleNbr = 0 To rules.Count - 1
            errorLine = 4
            Dim myRule As CRule = rules.Item(ruleNbr)
            ' Rules flagged as timed are skipped entirely here.
            If Not myRule.EnabledTimedRuleWanted Then
                errorLine = 6
                Dim isMonitoredFolder As Boolean = myRule.IsAMonitoredFolder(GlobalShared.m_rdoSession, myFolder)
                errorLine = 8
                If Not isMonitoredFolder Then
                    errorLine = 10
                    WriteToLog("SaveOneItem", "Rule " & ruleNbr & ": Folder (nothing) is a monitored folder: " & isMonitoredFolder)
                Else
                    errorLine = 12
                    ' The Outlook folder is fetched only to put its name in the log; it is
                    ' released right after.
                    Dim myOlFolder As Outlook.MAPIFolder = myFolder.FetchOutlookFolder(olApp)
                    If myOlFolder Is Nothing Then
                        WriteToLog("SaveOneItem", "Rule " & ruleNbr & ": Folder (which cannot be found) is a monitored folder: " & isMonitoredFolder)
                    Else
                        WriteToLog("SaveOneItem", "Rule " & ruleNbr & ": Folder " & myFolder.Name & " is a monitored folder: " & isMonitoredFolder)
                    End If
                    myOlFolder = Nothing
                End If

                errorLine = 14
                If isMonitoredFolder Then
                    errorLine = 16
                    Dim isAMatch As Boolean = myRule.IsAMatch(myRDOMail)

                    ' For one specific user name, matching is narrowed further. The unique-name
                    ' separator is set to "_", and the domain check against ConditionToValue can
                    ' veto the match. The first match of the subject pattern becomes the rule's
                    ' rename keywords, and that value is the empty string if the pattern finds
                    ' nothing.
                    If isAMatch And (Me.User = "Northwind Legal LLC") Then
                        GlobalShared.m_GetUniqueFileNameSeparator = "_"
                        If Not GlobalShared.CheckForInvaildDomain(myRule.ConditionToValue, myRDOMail) Then isAMatch = False
                        If isAMatch = True Then 'should have a legit To address
                            Dim rxSubject As New System.Text.RegularExpressions.Regex(myRule.ConditionSubjectValue, RegexOptions.IgnoreCase)
                            Dim matchValue As System.Text.RegularExpressions.Match = rxSubject.Match(myRDOMail.Subject)
                            myRule.PDFFileOptionsRenameKeywords = matchValue.Value
                        End If
                        WriteToLog("SaveOneItem", "For Northwind Legal LLC Rule " & ruleNbr & ": Matched conditions: " & isAMatch)
                    Else
                        WriteToLog("SaveOneItem", "Rule " & ruleNbr & ": Matched conditions: " & isAMatch)
                    End If

                    ' DateLastUsed is stamped and saved before conversion, so it persists even if
                    ' the conversion later fails.
                    If isAMatch Then
                        myRule.DateLastUsed = Now
                        rules.Save()

                        errorLine = 17
                        ' A fresh converter is created for each matched rule and disposed after
                        ' both wait loops end.
                        CProcessPDFPro0 = New CProcessPDF
                        errorLine = 18
                        ' _WorkStutLock is raised before _WorkStut is filled. The first wait loop
                        ' below ends only when other code lowers it.
                        _WorkStutLock = True
                        errorLine = 20
                        _WorkStut.Rule = myRule
                        errorLine = 22
                        _WorkStut.SavedFileName = savedFileName
                        errorLine = 24
                        _WorkStut.Engine = m_engine
                        errorLine = 26
                        _WorkStut.RdoSession = GlobalShared.m_rdoSession
                        errorLine = 28
                        _WorkStut.RDOMail = myRDOMail

                        errorLine = 30
                        ' The Bates keyword is searched in both rename templates joined together,
                        ' ignoring case.
                        Dim RenameKeyword As String = (myRule.PDFFileOptionsRenameKeywords + myRule.PDFFileOptionsAttachmentsRenameKeywords)
                        Dim IsBatesNumber As Boolean = False
                        Dim BatesIndex As Integer = RenameKeyword.IndexOf("<bates number>", StringComparison.OrdinalIgnoreCase)
                        If BatesIndex <> -1 Then
                            IsBatesNumber = True
                        End If
                        ' The counter advances if the watermark footer is wanted or a template
                        ' uses the Bates keyword, even if the footer itself shows no Bates number.
                        If myRule.ActionsWatermarkFooterWanted Or IsBatesNumber Then
                            If (myRule.ActionsWatermarkFooterLeft = "Bates Number" Or myRule.ActionsWatermarkFooterCenter = "Bates Number" Or myRule.ActionsWatermarkFooterRight = "Bates Number") Then
                                ' Example: with Bates "000041", attachment increments on and 3
                                ' attachments, BatesNumber is "000041" and AttchmentBates is
                                ' "000042;000045". The rule then stores "000045". Without
                                ' attachment increments, the rule stores "000042". A non-numeric
                                ' value makes CInt fail and jumps to Err_.
                                Dim localBates As Integer = CInt(myRule.PDFFileOptionsBates)
                                If myRule.PDFFileOptionsIncrementBatesAttachments Then
                                    Dim attchments As New ElnetoShared.CRealAttachments
                                    _WorkStut.BatesNumber = myRule.PDFFileOptionsBates
                                    localBates += 1
                                    ' The "D" width is the length of the stored string, so leading
                                    ' zeros are kept. A value that outgrows it, such as 999 to
                                    ' 1000, simply gets longer, and the width grows with it.
                                    Dim attchmentStartBates As String = localBates.ToString("D" & myRule.PDFFileOptionsBates.Length.ToString)
                                    attchments.Section = m_section
                                    attchments.olApp = m_engine.olApp
                                    Dim attachmentCount As Integer = attchments.Count(myRDOMail)
                                    errorLine = 316

                                    localBates += attachmentCount
                                    Dim attachmentEndBates As String = localBates.ToString("D" & myRule.PDFFileOptionsBates.Length.ToString)
                                    _WorkStut.AttchmentBates = attchmentStartBates & ";" & attachmentEndBates
                                Else
                                    _WorkStut.BatesNumber = myRule.PDFFileOptionsBates
                                    localBates += 1
                                End If
                                myRule.PDFFileOptionsBates = localBates.ToString("D" & myRule.PDFFileOptionsBates.Length.ToString)
                            Else
                                ' This path runs when no footer slot shows "Bates Number". It
                                ' still advances the counter by one, ignoring attachments.
                                Dim localBates As Integer = CInt(myRule.PDFFileOptionsBates)
                                _WorkStut.BatesNumber() = myRule.PDFFileOptionsBates
                                localBates += 1
                                myRule.PDFFileOptionsBates = localBates.ToString("D" & myRule.PDFFileOptionsBates.Length.ToString)
                            End If
                            ' The advanced counter is saved before conversion, so a number is
                            ' consumed even if the conversion fails.
                            rules.Save()
                        End If

                        ' This busy flag is set before the conversion starts. The second loop
                        ' below returns only once it is cleared again by other code.
                        _CProcessPDFBusy(0) = True
                        ProcessPDFFile0()
                        ' Both loops pump window messages, every 10 ms and then every 100 ms. That
                        ' pumping is where a second arrival can enter and be turned away by the
                        ' _ProcessPDFBusy check above.
                        While (_WorkStutLock)
                            Application.DoEvents()
                            Thread.Sleep(10)
                        End While

                        While (_CProcessPDFBusy(0))
                            Application.DoEvents()
                            Thread.Sleep(100)
                        End While

                        CProcessPDFPro0.Dispose()


                        Application.DoEvents()
                        Thread.Sleep(100)

                        ' GetSetting returns strings; "True" and "False" convert implicitly to
                        ' Boolean. The path is read after conversion, so the message shows
                        ' whatever path is stored at that moment.
                        Dim exceptionSuppressWarningsWanted As Boolean = GetSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressWarningsWanted", "False")
                        Dim exceptionSuppressSuccessWanted As Boolean = GetSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressSuccessWanted", "False")
                        Dim lastSavedFilePath As String = GetSetting(YSUtil_GetAppTitle(), m_section, "LastSavedFilePath", "")
                        ' Success or failure of this rule's conversion is judged only by whether
                        ' _ErrorText is empty.
                        If _ErrorText = String.Empty Then
                            If Not exceptionSuppressSuccessWanted Then
                                Dim LocalCheckState As CheckState = CheckState.Unchecked
                                Dim appIcon As New Icon(My.Application.Info.DirectoryPath & "\Images\ElnetoSoftware.ico")
                                InformationBox.Show("Successfully saved email to '" & lastSavedFilePath & "'",
                                                LocalCheckState,
                                                m_friendlyName,
                                                appIcon,
                                                InformationBoxCheckBox.Show, InformationBoxOrder.TopMost)
                                appIcon.Dispose()
                                ' Ticking the box persists the suppression setting, so later
                                ' successes in this section show no box.
                                If LocalCheckState = CheckState.Checked Then
                                    SaveSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressSuccessWanted", "True")
                                    exceptionSuppressSuccessWanted = True
                                End If
                            End If
                            WriteToLog("YSButtonAction", "Successfully saved email to '" & lastSavedFilePath & "'")
                        Else
                            If Not exceptionSuppressWarningsWanted Then
                                ' The box starts Indeterminate, and only a Checked result persists
                                ' the warning suppression.
                                Dim failedCheckState As CheckState = CheckState.Indeterminate
                                Dim appIcon As New System.Drawing.Icon(My.Application.Info.DirectoryPath + "\Images\ElnetoSoftware.ico")
                                InformationBox.Show("Failed to save email to " & lastSavedFilePath,
                                                failedCheckState,
                                                m_friendlyName,
                                                appIcon,
                                                InformationBoxCheckBox.Show, InformationBoxOrder.TopMost)
                                appIcon.Dispose()
                                If failedCheckState = CheckState.Checked Then
                                    SaveSetting(YSUtil_GetAppTitle(), m_section, "ExceptionSuppressWarningsWanted", "True")
                                    exceptionSuppressWarningsWanted = True
                                End If
                            End If
                            WriteToLog("YSButtonAction", "Failed to save email to '" & lastSavedFilePath & "'")
                        End If
                    End If
                Else
                End If
            End If
            myRule = Nothing

        Next

        errorLine = 32
        ' This is the normal-exit reset of the busy flag; the Err_ path does the same.
        _ProcessPDFBusy = False
        ' The result depends on the module field _ErrorText, which the conversion fills; the
        ' ErrorText parameter hands it to the caller.
        If _ErrorText.Length Then
            ErrorText = _ErrorText
            Return False
        Else
            ErrorText = String.Empty
            Return True
        End If
Err_:
        ' The error path disposes any converter, clears the busy flag, shows the message and
        ' returns it as ErrorText.
        If CProcessPDFPro0 IsNot Nothing Then CProcessPDFPro0.Dispose()
        _ProcessPDFBusy = False
        Dim myMsg As String
        myMsg = "Error occurred at line " & errorLine & ".  Reason: " + Err.Description
        YSUtil_MsgBox(myMsg, , "SaveAsPDFPro.SaveOneItem")
        ErrorText = myMsg
        Return False
    End Function

    ''' <summary>
    ''' Decides signed status from the lower-cased MessageClass first, then from bits of a MAPI
    ''' property for some object types. Bit 1 is only logged as encrypted; bit 2 decides signed. On
    ''' error, a box is shown and the default False is returned.
    ''' </summary>
    Private Function IsItSignedOrEncrypted(ByVal olEmail) As Boolean
        On Error GoTo Err_
        Dim messageType As String = olEmail.MessageClass
        messageType = messageType.ToLower

        Dim isSigned As Boolean
        If messageType = "ipm.note.smime.multipartsigned" Then
            isSigned = True
        ElseIf messageType = "ipm.note.secure.sign" Then
            isSigned = True
        ElseIf messageType = "ipm.note.secure" Then
            isSigned = True
        ElseIf messageType = "ipm.note.smime" Then
            isSigned = True
        Else
            isSigned = False
        End If

        WriteToLog("SignedOrEncrypted", "MessageClass: " & messageType & "; Signed: " & isSigned)

        ' For MailItem and PostItem, the property is read only when the class did not already say
        ' signed. Example: a flag value of 3 logs Encrypted and Signed and returns True, while a
        ' value of 1 returns False.
        If OutlookTypeName(olEmail) = "MailItem" Or OutlookTypeName(olEmail) = "PostItem" Then
            If isSigned Then
            Else
                Dim pa As Outlook.PropertyAccessor = olEmail.PropertyAccessor
                Dim flagValue As Long = pa.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x6E010003")
                WriteToLog("IsItSigned", "Original flag value is: " & flagValue)

                If (flagValue And 1) Then
                    WriteToLog("IsItSigned", "Encrypted: True")
                End If
                If (flagValue And 2) Then
                    WriteToLog("IsItSigned", "Signed: True")
                    isSigned = True
                Else
                    WriteToLog("IsItSigned", "Signed: False")
                    isSigned = False
                End If

                YSUtil_DestroyComObject(pa)
                pa = Nothing
            End If
        ElseIf OutlookTypeName(olEmail).StartsWith("RDO") Then

            Dim flagValue As Long = olEmail.Fields("http://schemas.microsoft.com/mapi/proptag/0x6E010003")
            WriteToLog("IsItSignedRDO", "Original flag value is: " & flagValue)

            If (flagValue And 1) Then
                WriteToLog("IsItSignedRDO", "Encrypted: True")
            End If
            If (flagValue And 2) Then
                WriteToLog("IsItSignedRDO", "Signed: True")
                isSigned = True
            Else
                WriteToLog("IsItSignedRDO", "Signed: False")
                isSigned = False
            End If
        End If

        Return isSigned
Err_:
        Dim myMsg As String
        myMsg = "Error occurred.  Reason: " + Err.Description
        YSUtil_MsgBox(myMsg, , "SaveAsPDFPro.IsItSignedOrEncrypted")
    End Function
    ''' <summary>
    ''' Returns False when the class matches an entry in the "FormsList" setting, which is split on
    ''' "; ". The match can be exact, or made after removing "IPM.Note.", both ignoring case.
    ''' Example: "IPM.Note.Secure" against an entry "Secure" returns False. An empty setting, no
    ''' match, or an error returns True.
    ''' </summary>
    Private Function MyAllowedMessageClass(ByVal messageClassName As String) As Boolean

        On Error GoTo Err_
        MyAllowedMessageClass = True

        Dim messageClass As String = GetSetting(YSUtil_GetAppTitle(), "SaveAsPDFPro", "FormsList", "")
        If messageClass <> "" Then
            Dim Keywords As New CKeywords
            Keywords.KeywordListDelimiter = "; "
            Keywords.KeywordList = messageClass

            For i = 0 To Keywords.PhraseCount - 1
                Dim item As String = Keywords.PhraseItem(i)
                WriteToLog("AllowedMessageClass", "Checking " + messageClassName + " vs " + item)
                If messageClassName.Equals(item, StringComparison.CurrentCultureIgnoreCase) Then
                    Return False
                ElseIf messageClassName.StartsWith("IPM.Note.") Then
                    ' Replace removes every occurrence of the text, not only the leading prefix.
                    Dim minusPrefix As String = messageClassName.Replace("IPM.Note.", "")
                    WriteToLog("AllowedMessageClass", "Checking " + minusPrefix + " vs " + item)
                    If minusPrefix.Equals(item, StringComparison.CurrentCultureIgnoreCase) Then
                        Return False
                    End If
                End If
            Next

        End If

        Exit Function
Err_:
        Dim myMsg As String
        myMsg = "Error occurred.  Reason: " + Err.Description
        YSUtil_MsgBox(myMsg, , "SaveAsPDFPro.AllowedMessageClass")
    End Function

    ''' <summary>
    ''' Forwards to the engine's log, tagging each entry with this module instance.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        m_engine.WriteToLog(Me, functionName, msg)
    End Sub

#Region "SaveAs Dialog"


    ''' <summary>
    ''' Returns the path the user picked, or "" when the dialog is cancelled or any exception
    ''' occurs.
    ''' </summary>
    Public Function SaveAsPrompt(savePath As String, Title As String) As String
        Dim filePath As String = String.Empty
        Dim fileExt As String = String.Empty
        Try
            SaveAsPrompt = ""
            WriteToLog("SaveAsPrompt", "Entering SaveAsPrompt with: " & savePath)
            ' PathParsing fills filePath and fileExt from savePath through its reference
            ' arguments.
            Call GlobalShared.PathParsing(savePath, filePath, fileExt)

            ' Example: a 200-character folder and a 70-character name make 270, an excess of 14. A
            ' 66-character stem is cut to 52 characters and trimmed, and the extension is dropped;
            ' DefaultExt and AddExtension restore ".pdf". If the excess exceeds the stem length,
            ' Substring throws and the Catch returns "".
            If (filePath.Length + fileExt.Length) > 256 Then

                Dim b As String = Path.GetFileNameWithoutExtension(fileExt)
                Dim l As Int32 = b.Length - ((filePath.Length + fileExt.Length) - 256)
                b = b.Substring(0, l).Trim
                fileExt = b
            End If

            Dim saveFileDialog1 As New SaveFileDialog
            saveFileDialog1.AddExtension = True
            saveFileDialog1.CheckPathExists = True
            saveFileDialog1.DefaultExt = "pdf"
            saveFileDialog1.FileName = fileExt
            saveFileDialog1.Filter = "PDF Files (*.pdf)|*.pdf"
            saveFileDialog1.Title = Title
            saveFileDialog1.InitialDirectory = filePath
            Dim result As DialogResult = saveFileDialog1.ShowDialog()

            If result = Windows.Forms.DialogResult.OK Then SaveAsPrompt = saveFileDialog1.FileName
        Catch ex As Exception
            SaveAsPrompt = ""
            ' Only the path-too-long exception gets this extra dialog; every exception also goes
            ' through YSUtil_MsgBox below.
            If ex.Message.Contains("The specified path, file name, or both are too long.") Then
                MessageBox.Show("The specified path, file name, or both are too long. PDF not saved.", "File Path and Name Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Dim myMsg As String
            myMsg = "Error occurred.  Reason: " + Err.Description
            YSUtil_MsgBox(myMsg, , "SaveAsPDFPro.SaveAsPrompt")
        End Try
    End Function
#End Region

End Class

End Namespace
