' Seeds per-user default registry settings and Save-As-PDF rules on the first run, and answers
' engine messages through the module API. EnsureDefaultSettings reads a flag under the application
' title and m_section. While the flag is still set, it clears it and then branches on Me.User to
' write registry switches and build CRule objects. The monitored folders of those rules are copied
' from Outlook default folders reached through m_engine.olApp. Each rule list is loaded with
' CRules.Load, extended, and written back with CRules.Save, and only when the load succeeded.
' SendMessage starts the timed-rule timer when asked and uses the shared flag
' m_TimedRuleTimerRunning so the timer is started at most once.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports Microsoft.Office.Interop
Imports ElnetoInterfaceEngine
Imports ElnetoShared

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements ElnetoInterfaceEngine.IModuleAPI



    ''' <summary>
    ''' Can run on every start: after the first successful flag read, the flag is False and the
    ''' method does nothing more than that registry read. Any error in the body jumps to LocalErr,
    ''' which shows a message box and clears the error instead of passing it to the caller.
    ''' </summary>
    Private Sub EnsureDefaultSettings()
        On Error GoTo LocalErr

        ' Stage marker reported by the error handler; it tells which step failed, not which source
        ' line. For example, a failure while reloading rules in the second user branch reports 16.
        ' The third and fourth user branches never update it, so their errors report 4.
        Dim iLoc As Integer = 2
        ' The default CStr(True) makes a missing key read as "True", so a profile with no stored
        ' flag always initializes; CBool converts the stored text back to a Boolean.
        If (CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "InitializeWanted", CStr(True)))) Then
            iLoc = 4
            ' The flag is cleared before any rule work, so if a later step fails, the handler runs
            ' and the next start does not retry the initialization.
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "InitializeWanted", CStr(False))
            ' One Outlook application reference serves every branch; it is used to reach the MAPI
            ' namespace and its default folders.
            Dim outlookApp As Microsoft.Office.Interop.Outlook.Application = m_engine.olApp
            WriteToLog("EnsureDefaultSettings", "Initializing default settings for " & Me.User)

            ' Each recognised user name selects a fixed set of defaults; any other name falls into
            ' the empty Else, so only the flag clearing above takes effect.
            If (Me.User = "PribeVan") Then
                iLoc = 6
                ' The AllowOnOff switch is written for this user only.
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AllowOnOff", "True")

                ' Builds a single enabled rule, RuleId 1, that saves to the root of the H drive
                ' and monitors only the Inbox.
                Dim rule As New SaveAsPDFShared.CRule
                rule.RuleId = 1
                rule.Tag = "Original Default Rule"
                rule.Enabled = True
                rule.PDFFileOptionsSaveFolder = "H:\"

                Dim [nameSpace] As Microsoft.Office.Interop.Outlook.NameSpace = outlookApp.GetNamespace("MAPI")
                ' The Inbox is taken from the MAPI namespace, so its entry and store IDs belong to
                ' the user's default store.
                Dim rootFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = [nameSpace].GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

                Dim outlookFolders As SaveAsPDFShared.COutlookFolders = rule.MonitoredFolderList
                Dim outlookFolder As New SaveAsPDFShared.COutlookFolder
                ' Copies the name, entry ID, store ID and path, so the rule holds the Inbox by its
                ' identifiers and path rather than by a live COM object.
                outlookFolder.Name() = rootFolder.Name()
                outlookFolder.EntryId() = rootFolder.EntryID()
                outlookFolder.StoreId() = rootFolder.StoreID()
                outlookFolder.FullPathName() = rootFolder.FolderPath()

                rule.MonitoredFolderList.Add(outlookFolder)

                ' The new rule is appended to the rules already stored; if Load returns False,
                ' nothing is added or saved and this user's rule list stays as it was.
                Dim rules As New SaveAsPDFShared.CRules
                If (rules.Load("")) Then
                    rules.Add(rule)
                    rules.Save("")
                End If

                ' Drops the COM references held in locals once their values have been copied into
                ' the rule.
                outlookFolder = Nothing
                rootFolder = Nothing
                [nameSpace] = Nothing

            ElseIf (Me.User = "EllaVex LLC") Then
                ' These switches are written as text, matching the text form that GetSetting reads
                ' back.
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ExceptionSuppressWarningsWanted", "False")
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ExceptionSuppressSuccessWanted", "False")

                iLoc = 8
                ' The list is loaded twice in this branch. The first load deletes any earlier
                ' copies of the two locked rules by tag and saves; the second load, below, adds
                ' fresh copies, so repeated initialization does not pile up duplicates of these
                ' tags.
                Dim rules As New SaveAsPDFShared.CRules
                Dim bOK As Boolean = rules.Load("")

                'Remove the Sent Mail ?XXXXXXX and Sent Mail RXXXXXXX Default Rules
                iLoc = 10
                If (bOK) Then
                    ' FindByTag yields Nothing when no rule carries the tag; each lookup here
                    ' removes at most one rule for its tag.
                    Dim rule2 As SaveAsPDFShared.CRule = rules.FindByTag("Sent Mail ?XXXXXXX Default Rule")
                    If (rule2 IsNot Nothing) Then
                        iLoc = 14
                        rules.RemoveByRuleId(rule2.RuleId)
                    End If

                    rule2 = rules.FindByTag("Sent Mail RXXXXXXX Default Rule")
                    If (rule2 IsNot Nothing) Then
                        iLoc = 14
                        rules.RemoveByRuleId(rule2.RuleId)
                    End If

                    ' Saved even when neither tag was found, which writes the list back unchanged.
                    rules.Save("")

                End If

                Dim [nameSpace] As Microsoft.Office.Interop.Outlook.NameSpace
                Dim rootFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
                Dim outlookFolder As SaveAsPDFShared.COutlookFolder

                iLoc = 16
                ' Reloads from storage, so the additions below start from the list just saved with
                ' the two tags removed.
                bOK = rules.Load("")
                If (bOK) Then
                    iLoc = 18
                    ' First locked rule, RuleId 0. It watches Sent Items and Inbox and matches on
                    ' subject; its save, archive, portfolio and attachment paths all point into
                    ' one shared network folder.
                    Dim rule As New SaveAsPDFShared.CRule
                    rule.RuleId = 0
                    rule.Tag = "Sent Mail ?XXXXXXX Default Rule"
                    rule.Enabled = True
                    ' RuleLocked is set on both rules built in this branch and on no rule in the
                    ' other branches.
                    rule.RuleLocked = True
                    rule.PDFFileOptionsSaveFolder = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)"
                    rule.PDFFileOptionsMonolithicFileName = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)\ExportedEmails"

                    'Prepare an Outlook Folder Object
                    [nameSpace] = outlookApp.GetNamespace("MAPI")
                    ' Sent Items is added first and Inbox second, so MonitoredFolderList ends with
                    ' two entries in that order.
                    rootFolder = [nameSpace].GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail)

                    'Add it to the rule
                    Dim outlookFolders As SaveAsPDFShared.COutlookFolders = rule.MonitoredFolderList
                    outlookFolder = New SaveAsPDFShared.COutlookFolder
                    outlookFolder.Name() = rootFolder.Name()
                    outlookFolder.EntryId() = rootFolder.EntryID()
                    outlookFolder.StoreId() = rootFolder.StoreID()
                    outlookFolder.FullPathName() = rootFolder.FolderPath()
                    rule.MonitoredFolderList.Add(outlookFolder)

                    'Prepare an Outlook Folder Object
                    rootFolder = [nameSpace].GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

                    'Add it to the rule
                    outlookFolders = rule.MonitoredFolderList
                    outlookFolder = New SaveAsPDFShared.COutlookFolder
                    outlookFolder.Name() = rootFolder.Name()
                    outlookFolder.EntryId() = rootFolder.EntryID()
                    outlookFolder.StoreId() = rootFolder.StoreID()
                    outlookFolder.FullPathName() = rootFolder.FolderPath()
                    rule.MonitoredFolderList.Add(outlookFolder)

                    ' Only the subject condition is on; the To value below is stored but switched
                    ' off by ConditionTypeToWanted = False.
                    rule.ConditionTypeAllWanted = False
                    rule.ConditionTypeSubjectWanted = True
                    rule.ConditionTypeToWanted = False

                    ' The pattern matches one of the letters D, Y, T, E, A, C, X or Z followed by
                    ' exactly seven digits, and it has no anchors. For example, "D1234567" matches
                    ' through the first group, while "D123456", with six digits, fails every
                    ' group.
                    rule.ConditionSubjectValue = "(D[0-9]{7})|(Y[0-9]{7})|(T[0-9]{7})|(E[0-9]{7})|(A[0-9]{7})|(C[0-9]{7})|(X[0-9]{7}|(Z[0-9]{7}))"
                    rule.ConditionToValue = "brasavia.com"

                    ' Renaming of output files is on, and overwriting during a rename is off.
                    rule.PDFFileOptionsRenameOverwriteWanted = False
                    rule.PDFFileOptionsRenameWanted = True

                    ' Added to the reloaded list only; nothing is written until the single Save
                    ' after the second rule.
                    rules.Add(rule)

                    rootFolder = Nothing
                    [nameSpace] = Nothing

                    ' Second locked rule, RuleId 1; it uses the same folders and paths as the
                    ' first and differs in its tag and subject pattern.
                    rule = New SaveAsPDFShared.CRule
                    rule.RuleId = 1
                    rule.Tag = "Sent Mail RXXXXXXX Default Rule"
                    rule.Enabled = True
                    rule.RuleLocked = True
                    rule.PDFFileOptionsSaveFolder = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)"
                    rule.PDFFileOptionsMonolithicFileName = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = "N:\USERS\Image Import Requests\Firm Correspondence (outgoing)\ExportedEmails"

                    'Prepare an Outlook Folder Object
                    [nameSpace] = outlookApp.GetNamespace("MAPI")
                    rootFolder = [nameSpace].GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail)

                    'Add it to the rule
                    outlookFolders = rule.MonitoredFolderList
                    outlookFolder = New SaveAsPDFShared.COutlookFolder
                    outlookFolder.Name() = rootFolder.Name()
                    outlookFolder.EntryId() = rootFolder.EntryID()
                    outlookFolder.StoreId() = rootFolder.StoreID()
                    outlookFolder.FullPathName() = rootFolder.FolderPath()
                    rule.MonitoredFolderList.Add(outlookFolder)

                    'Prepare an Outlook Folder Object
                    rootFolder = [nameSpace].GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

                    'Add it to the rule
                    outlookFolders = rule.MonitoredFolderList
                    outlookFolder = New SaveAsPDFShared.COutlookFolder
                    outlookFolder.Name() = rootFolder.Name()
                    outlookFolder.EntryId() = rootFolder.EntryID()
                    outlookFolder.StoreId() = rootFolder.StoreID()
                    outlookFolder.FullPathName() = rootFolder.FolderPath()
                    rule.MonitoredFolderList.Add(outlookFolder)

                    rule.ConditionTypeAllWanted = False
                    rule.ConditionTypeSubjectWanted = True
                    rule.ConditionTypeToWanted = False

                    ' Matches R followed by exactly seven letters or digits. For example,
                    ' "RA1B2C3D" matches, while "R12345" has only five characters after the R and
                    ' fails.
                    rule.ConditionSubjectValue = "(R[0-9a-zA-Z]{7})"
                    rule.ConditionToValue = "brasavia.com"

                    rule.PDFFileOptionsRenameOverwriteWanted = False
                    rule.PDFFileOptionsRenameWanted = True

                    rules.Add(rule)

                    rootFolder = Nothing
                    [nameSpace] = Nothing

                    ' One Save writes both new rules; if the reload failed, neither rule is added,
                    ' and the earlier Save stays the last write.
                    rules.Save("")
                End If
                ' Clears the branch locals; the variables declared outside the If are reset even
                ' when the If body did not run.
                rules = Nothing
                outlookFolder = Nothing
                rootFolder = Nothing
                [nameSpace] = Nothing

            ElseIf (Me.User = "RalvoRix") Then
                WriteToLog("EnsureDefaultSettings", "Initializing 'CustomActionVisible' Setting")
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "CustomActionVisable", "True")
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ExceptionSuppressWarningsWanted", "False")
                ' This user gets success notices suppressed (True), while warnings stay enabled
                ' (False).
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ExceptionSuppressSuccessWanted", "True")

                'Add the default rules
                Dim rules As New SaveAsPDFShared.CRules
                ' Each of the seven rules below is added only when no rule with its tag exists
                ' yet, so re-running this branch keeps any matching rule already stored.
                If (rules.Load("")) Then
                    Dim [nameSpace] As Microsoft.Office.Interop.Outlook.NameSpace
                    Dim rootFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
                    Dim folders As Microsoft.Office.Interop.Outlook.Folders

                    'Initialize Original Default Rule
                    Dim rule As SaveAsPDFShared.CRule = rules.FindByTag("Original Default Rule")
                    ' The original rule, RuleId 1, is created disabled and monitors the Inbox; all
                    ' its paths sit under ExportedEmails inside the user's Documents folder
                    ' (SpecialFolder.Personal).
                    If (rule Is Nothing) Then
                        rule = New SaveAsPDFShared.CRule
                        rule.RuleId = 1
                        rule.Tag = "Original Default Rule"
                        rule.Enabled = False
                        rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                        rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                        rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                        'Prepare an Outlook Folder Object
                        [nameSpace] = outlookApp.GetNamespace("MAPI")
                        rootFolder = [nameSpace].GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

                        'Add it to the rule
                        Dim outlookFolders As SaveAsPDFShared.COutlookFolders = rule.MonitoredFolderList
                        Dim outlookFolder As New SaveAsPDFShared.COutlookFolder
                        outlookFolder.Name() = rootFolder.Name
                        outlookFolder.EntryId() = rootFolder.EntryID
                        outlookFolder.StoreId() = rootFolder.StoreID
                        outlookFolder.FullPathName() = rootFolder.FolderPath

                        rule.MonitoredFolderList.Add(outlookFolder)

                        folders = rootFolder.Folders
                        outlookFolder = Nothing
                        rootFolder = Nothing

                        rules.Add(rule)
                    End If

                    ' Initialize Save As PDF (toolbar button) (IF it doesn't exist)
                    rule = rules.FindByTag("Save As PDF (toolbar button)")
                    ' RuleId 2 has no monitored folder and sets save-all-as-one.
                    If (rule Is Nothing) Then
                        rule = New SaveAsPDFShared.CRule
                        rule.RuleId = 2
                        rule.Tag = "Save As PDF (toolbar button)"
                        rule.Enabled = True
                        rule.PDFFileOptionsSaveAllAsOneWanted = True
                        rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                        rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                        rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rules.Add(rule)
                    End If

                    'Initialize Save As PDF Portfolio (toolbar button) (IF it doesn't exist)
                    rule = rules.FindByTag("Save As PDF Portfolio (toolbar button)")
                    ' RuleId 3 turns save-all-as-one off and asks for a portfolio instead.
                    If (rule Is Nothing) Then
                        rule = New SaveAsPDFShared.CRule
                        rule.RuleId = 3
                        rule.Tag = "Save As PDF Portfolio (toolbar button)"
                        rule.Enabled = True
                        rule.PDFFileOptionsSaveAllAsOneWanted = False
                        rule.PDFFileOptionsPortfolioWanted = True
                        rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                        rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                        rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rules.Add(rule)
                    End If

                    rule = rules.FindByTag("Windows Monolithic Conversion (options button)")
                    ' RuleIds 4 and 5 both set save-all-as-one; rule 4 adds a monolithic file and
                    ' rule 5 adds a portfolio.
                    If (rule Is Nothing) Then
                        rule = New SaveAsPDFShared.CRule
                        rule.RuleId = 4
                        rule.Tag = "Windows Monolithic Conversion (options button)"
                        rule.Enabled = True
                        rule.PDFFileOptionsSaveAllAsOneWanted = True
                        rule.PDFFileOptionsMonolithicFileWanted = True
                        rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                        rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                        rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rules.Add(rule)
                    End If

                    rule = rules.FindByTag("Windows PDF Portfolio Conversion (options button)")
                    If (rule Is Nothing) Then
                        rule = New SaveAsPDFShared.CRule
                        rule.RuleId = 5
                        rule.Tag = "Windows PDF Portfolio Conversion (options button)"
                        rule.Enabled = True
                        rule.PDFFileOptionsSaveAllAsOneWanted = True
                        rule.PDFFileOptionsPortfolioWanted = True
                        rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                        rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                        rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rules.Add(rule)
                    End If

                    rule = rules.FindByTag("Windows PDF Process Now Conversion (options button)")
                    ' RuleIds 6 and 7 carry only the Enabled flag and the shared path settings.
                    If (rule Is Nothing) Then
                        rule = New SaveAsPDFShared.CRule
                        rule.RuleId = 6
                        rule.Tag = "Windows PDF Process Now Conversion (options button)"
                        rule.Enabled = True
                        rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                        rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                        rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rules.Add(rule)
                    End If

                    rule = rules.FindByTag("Windows PDF Process MSG Now Conversion (options button)")
                    If (rule Is Nothing) Then
                        rule = New SaveAsPDFShared.CRule
                        rule.RuleId = 7
                        rule.Tag = "Windows PDF Process MSG Now Conversion (options button)"
                        rule.Enabled = True
                        rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                        rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                        rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                        rules.Add(rule)
                    End If
                    rootFolder = Nothing
                    folders = Nothing
                    [nameSpace] = Nothing
                    ' One Save writes whichever of the seven rules were missing; when all of them
                    ' already exist, it writes the list back unchanged.
                    rules.Save("")
                End If
                ' If Load failed, no rule is touched and nothing is saved.
                rules = Nothing
            ElseIf (Me.User = "SolleRen") Then
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ExceptionSuppressWarningsWanted", "False")
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ExceptionSuppressSuccessWanted", "True")

                'Add the default rules
                Dim rules As New SaveAsPDFShared.CRules
                ' Nothing below runs unless the stored list loads.
                If (rules.Load("")) Then
                    'Initialize Original Default Rule
                    'This section runs each time, as the rule
                    'path may change with each user logging in.
                    Dim rule As New SaveAsPDFShared.CRule
                    rule.RuleId = 1
                    rule.Tag = "Original Default Rule"
                    rule.Enabled = False
                    rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                    rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                    'Prepare an Outlook Folder Object
                    Dim [nameSpace] As Microsoft.Office.Interop.Outlook.NameSpace = outlookApp.GetNamespace("MAPI")
                    Dim rootFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = [nameSpace].GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

                    'Add it to the rule
                    Dim outlookFolders As SaveAsPDFShared.COutlookFolders = rule.MonitoredFolderList
                    Dim outlookFolder As New SaveAsPDFShared.COutlookFolder
                    outlookFolder.Name() = rootFolder.Name
                    outlookFolder.EntryId() = rootFolder.EntryID
                    outlookFolder.StoreId() = rootFolder.StoreID
                    outlookFolder.FullPathName() = rootFolder.FolderPath

                    rule.MonitoredFolderList.Add(outlookFolder)

                    Dim folders As Microsoft.Office.Interop.Outlook.Folders
                    ' The Inbox's subfolder collection is kept after the Inbox reference is
                    ' dropped, because it is searched and possibly extended below.
                    folders = rootFolder.Folders
                    outlookFolder = Nothing
                    rootFolder = Nothing

                    'Use the 'ExportedEmails' folder as the move-to folder
                    Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = FindOutlookFolderInFolders(folders, "ExportedEmails")
                    rule.ActionsMoveToFolderWanted = True
                    If (folder IsNot Nothing) Then
                        rule.ActionsMoveToFolderName = folder.FullFolderPath
                        rule.ActionsMoveToFolderEntryId = folder.EntryID
                        rule.ActionsMoveToFolderStoreId = folder.StoreID
                    Else
                        ' Create it, and save off the details
                        folder = folders.Add("ExportedEmails", Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

                        rule.ActionsMoveToFolderName = folder.FullFolderPath
                        rule.ActionsMoveToFolderEntryId = folder.EntryID
                        rule.ActionsMoveToFolderStoreId = folder.StoreID
                    End If
                    ' The same folder's path, entry ID and store ID are copied into RuleIds 2
                    ' through 6 below, so folder must stay set until those rules are built.
                    rules.Add(rule)

                    'Initialize Save As PDF (toolbar button)
                    rule = New SaveAsPDFShared.CRule
                    rule.RuleId = 2
                    rule.Tag = "Save As PDF (toolbar button)"
                    rule.Enabled = True
                    rule.PDFFileOptionsSaveAllAsOneWanted = True
                    rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                    rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                    ' Each toolbar and options rule repeats the move-to settings of the original
                    ' rule, so every converted item is moved into the same ExportedEmails folder.
                    rule.ActionsMoveToFolderWanted = True
                    rule.ActionsMoveToFolderName = folder.FullFolderPath
                    rule.ActionsMoveToFolderEntryId = folder.EntryID
                    rule.ActionsMoveToFolderStoreId = folder.StoreID

                    rules.Add(rule)

                    'Initialize Save As PDF Portfolio (toolbar button)
                    rule = New SaveAsPDFShared.CRule
                    rule.RuleId = 3
                    rule.Tag = "Save As PDF Portfolio (toolbar button)"
                    rule.Enabled = True
                    rule.PDFFileOptionsSaveAllAsOneWanted = False
                    rule.PDFFileOptionsPortfolioWanted = True
                    rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                    rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                    rule.ActionsMoveToFolderWanted = True
                    rule.ActionsMoveToFolderName = folder.FullFolderPath
                    rule.ActionsMoveToFolderEntryId = folder.EntryID
                    rule.ActionsMoveToFolderStoreId = folder.StoreID

                    rules.Add(rule)

                    rule = New SaveAsPDFShared.CRule
                    rule.RuleId = 4
                    rule.Tag = "Windows Monolithic Conversion (options button)"
                    rule.Enabled = True
                    rule.PDFFileOptionsSaveAllAsOneWanted = True
                    rule.PDFFileOptionsMonolithicFileWanted = True
                    rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                    rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                    rule.ActionsMoveToFolderWanted = True
                    rule.ActionsMoveToFolderName = folder.FullFolderPath
                    rule.ActionsMoveToFolderEntryId = folder.EntryID
                    rule.ActionsMoveToFolderStoreId = folder.StoreID

                    rules.Add(rule)


                    rule = New SaveAsPDFShared.CRule
                    rule.RuleId = 5
                    rule.Tag = "Windows PDF Portfolio Conversion (options button)"
                    rule.Enabled = True
                    rule.PDFFileOptionsSaveAllAsOneWanted = True
                    rule.PDFFileOptionsPortfolioWanted = True
                    rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                    rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                    rule.ActionsMoveToFolderWanted = True
                    rule.ActionsMoveToFolderName = folder.FullFolderPath
                    rule.ActionsMoveToFolderEntryId = folder.EntryID
                    rule.ActionsMoveToFolderStoreId = folder.StoreID

                    rules.Add(rule)

                    rule = New SaveAsPDFShared.CRule
                    rule.RuleId = 6
                    rule.Tag = "Windows PDF Process Now Conversion (options button)"
                    rule.Enabled = True
                    rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                    rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                    rule.ActionsMoveToFolderWanted = True
                    rule.ActionsMoveToFolderName = folder.FullFolderPath
                    rule.ActionsMoveToFolderEntryId = folder.EntryID
                    rule.ActionsMoveToFolderStoreId = folder.StoreID
                    rules.Add(rule)


                    ' RuleId 7 gets the shared path settings but no move-to action.
                    rule = New SaveAsPDFShared.CRule
                    rule.RuleId = 7
                    rule.Tag = "Windows PDF Process MSG Now Conversion (options button)"
                    rule.Enabled = True
                    rule.PDFFileOptionsSaveFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"
                    rule.PDFFileOptionsMonolithicFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Archive.PDF"
                    rule.PortfolioSettingsPDFPortfolioFileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails\Portfolio.PDF"
                    rule.PDFFileOptionsSaveAttachmentsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\ExportedEmails"

                    rules.Add(rule)

                    ' folder is cleared only after its last use by RuleId 6.
                    folder = Nothing

                    folders = Nothing
                    [nameSpace] = Nothing
                    ' Saves the list with all seven rules appended to whatever was loaded.
                    rules.Save("")
                End If
                rules = Nothing
            Else

            End If

            ' Releases the application reference after every branch, including the empty Else.
            outlookApp = Nothing
        End If

        ' Exit Sub keeps the normal path from falling into the error handler below.
        Exit Sub

LocalErr:
        ' The message reports the stage marker iLoc, not a source line, together with the runtime
        ' error text.
        Dim sMsg As String = "Error occurred at line " & iLoc & ".  Reason:" & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, 0, "SaveAsPDFPro.EnsureDefaultSettings")
        ' Clearing the error ends handling here, so the caller never sees a failure.
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Handles text messages sent through the module API; only "CheckTimer" has an effect, and the
    ''' return text tells the sender whether the call ran without error. theMessage is passed ByRef
    ''' but is never changed.
    ''' </summary>
    Private Function SendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        On Error GoTo LocalErr

        If (theMessage = "CheckTimer") Then
            ' While the flag is True, further "CheckTimer" messages do nothing, so StartTimer is
            ' not called twice.
            If (Not (m_TimedRuleTimerRunning)) Then
                StartTimer()
                ' Set after StartTimer returns, so a start that throws leaves the flag False, and
                ' the next "CheckTimer" tries again.
                m_TimedRuleTimerRunning = True
            End If
        End If

        ' Any message that completes without an error, including one other than "CheckTimer", gets
        ' "noerror".
        SendMessage = "noerror"

        Exit Function

LocalErr:
        ' On the error path the return value is never assigned, so the caller receives Nothing
        ' instead of "noerror" once the message box is dismissed.
        Dim sMsg As String = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, MsgBoxResult.Ok, "SaveAsPDFPro.SendMessage")
    End Function
End Class
End Namespace
