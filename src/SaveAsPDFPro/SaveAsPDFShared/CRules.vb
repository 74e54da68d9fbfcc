' Keeps an ordered in-memory list of CRule objects and persists it as one XML file. The file's
' location comes from a registry setting, with a default in the app-data folder. Load reads the
' file's FileVersion first. Older files go through ConvertRules and are then renamed to .old and
' rewritten in the current format; current files go through ReadSettingsFromXML. Both readers
' rebuild a list of distinct monitored folders, and ReadSettingsFromXML can correct folder ids
' through CheckAndFixFolder, setting m_SaveRules so that Load writes the file back. Save
' serializes through ToXML, which renumbers every RuleId to its list position. Errors are shown in
' message boxes and surface as False or Nothing rather than as exceptions.
Imports System.Collections.ObjectModel
Imports System.Xml
Imports System.Windows.Forms
Imports ElnetoShared.CYSUtil

Namespace SaveAsPDFPro.SaveAsPDFShared
''' <summary>
''' Rules are kept in insertion order, and after each ToXML a rule's position in the list and its
''' RuleId are the same number.
''' </summary>
Public Class CRules
    ''' <summary>
    ''' Ordered rule list that Item, Find, FindByTag and ToXML all walk by position. Load and the
    ''' two readers append to it without clearing it first, so loading twice leaves each rule in the
    ''' list twice.
    ''' </summary>
    Private m_rules As Collection(Of CRule)
    ''' <summary>
    ''' Distinct monitored folders across all rules, created fresh by ConvertRules or
    ''' ReadSettingsFromXML. It stays Nothing until one of them has run, and Add or RemoveByRuleId
    ''' do not update it.
    ''' </summary>
    Private m_uniqueFoldersList As COutlookFolders
    ''' <summary>
    ''' Set only when CheckAndFixFolder corrected a folder's ids during ReadSettingsFromXML; Load
    ''' checks it after reading and saves so the corrected ids reach the file.
    ''' </summary>
    Private m_SaveRules As Boolean = False

    ''' <summary>
    ''' Starts with an empty rule list and no unique-folder list; rules arrive through Add or Load.
    ''' </summary>
    Sub New()
        m_rules = New Collection(Of CRule)

    End Sub

    ''' <summary>
    ''' Number of rules currently held, including any added but not yet saved.
    ''' </summary>
    Function Count() As Integer
        Count = m_rules.Count
    End Function

    ''' <summary>
    ''' Appends at the end without checking for a repeated RuleId or Tag; the rule gets its position
    ''' as RuleId on the next Save.
    ''' </summary>
    Sub Add(rule As CRule)
        m_rules.Add(rule)
    End Sub

    ''' <summary>
    ''' Index is the zero-based list position, not the RuleId; a value outside 0 to Count - 1 raises
    ''' from the underlying collection.
    ''' </summary>
    Public Function Item(ByVal index As Integer) As CRule
        Item = m_rules(index)
    End Function

    ''' <summary>
    ''' Walks from the end so that RemoveAt never shifts an index still to be visited, and stops
    ''' after one removal. With duplicate ids only the last matching rule in the list is removed; an
    ''' unknown id leaves the list unchanged.
    ''' </summary>
    Public Sub RemoveByRuleId(ByVal ruleId As Integer)
        Dim i As Integer
        Dim tmpRule As CRule

        For i = m_rules.Count - 1 To 0 Step -1
            tmpRule = m_rules(i)
            If tmpRule.RuleId = ruleId Then
                m_rules.RemoveAt(i)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Linear scan from the front that returns the first rule whose RuleId matches, or Nothing.
    ''' Because ToXML renumbers by position, an id taken before a Save can name a different rule
    ''' afterwards, e.g. after removing id 0 the rule that had id 1 becomes id 0.
    ''' </summary>
    Public Function Find(ByVal lookForRuleId As Integer) As CRule
        On Error GoTo PROC_ERR
        'This routine looks for a given rule by ruleID

        Dim count As Integer
        Dim theRule As CRule

        ' Preset so that both the no-match path and the error path return Nothing.
        Find = Nothing
        For count = 0 To m_rules.Count - 1
            'Increment count.
            theRule = m_rules(count)
            If theRule.RuleId = lookForRuleId Then
                'Look for given value
                'Match found
                Find = theRule
                Exit For
            End If
            theRule = Nothing
        Next

        Exit Function
' The error is shown to the user rather than rethrown, so the caller only sees Nothing.
PROC_ERR:
        Dim strError As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(strError, MsgBoxResult.Ok, "SaveAsPDFPro.CRules.Find")
        Exit Function
    End Function

    ''' <summary>
    ''' Same scan as Find but matching on Tag with VB string equality; if two rules share a tag, the
    ''' one earlier in the list wins. Each comparison is written to the log, so log output grows
    ''' with the number of rules.
    ''' </summary>
    Public Function FindByTag(ByVal lookForTag As String) As CRule
        On Error GoTo PROC_ERR
        Dim count As Integer
        Dim theRule As CRule
        Dim strProcName As String = "FindByTag"

        WriteToLog(strProcName, "Rule count = " & m_rules.Count)

        ' Preset so that a missing tag or an error both give Nothing.
        FindByTag = Nothing
        For count = 0 To m_rules.Count - 1
            'Increment count.
            theRule = m_rules(count)
            WriteToLog(strProcName, "Rule Tag = " & theRule.Tag & " Looking for Tag " & lookForTag)
            If theRule.Tag = lookForTag Then
                'Look for given value
                'Match found
                WriteToLog(strProcName, "Tag found " & lookForTag)
                FindByTag = theRule
                Exit For
            End If
            theRule = Nothing
        Next

        Exit Function
PROC_ERR:
        Dim strError As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(strError, MsgBoxResult.Ok, "SaveAsPDFPro.CRules.FindByTag")
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the folder list built by the last read; it is Nothing before any file has been
    ''' parsed.
    ''' </summary>
    Public Function UniqueMonitoredFolders() As COutlookFolders
        UniqueMonitoredFolders = m_uniqueFoldersList
    End Function

    ''' <summary>
    ''' Reads the FileSettingsLocation value from the VB registry settings under the app title and
    ''' the section SaveAsPDFPro, falling back to SaveAsPDFProRules.xml in the app-data folder. Save
    ''' builds the same path inline, so the two must change together. Being Shared, it can be called
    ''' without a CRules instance.
    ''' </summary>
    Public Shared Function FetchRulesLocation() As String
        'By default rules are stored in appdata folder
        Dim myDefault As String = YSUtil_GetAppDataFolder(False) & "SaveAsPDFProRules.xml"
        'See if our Reg Setting file exists
        Dim fileLocation As String = GetSetting(YSUtil_GetAppTitle, "SaveAsPDFPro", "FileSettingsLocation", myDefault)
        FetchRulesLocation = fileLocation
    End Function

    ''' <summary>
    ''' Loads available rules into an array.
    ''' </summary>
    ''' <returns></returns>
    Public Function Load(Optional backupFullPathName As String = "") As Boolean
        On Error GoTo PROC_ERR
        Dim fileContents As String
        Dim fileReader As System.IO.StreamReader

        ' Stays False when the resolved path is empty, since that branch assigns nothing else.
        Load = False

        Dim strFullPath As String

        ' A non-empty argument overrides the configured location, so a copy stored elsewhere can
        ' be read the same way.
        If backupFullPathName <> "" Then
            strFullPath = backupFullPathName
        Else
            strFullPath = CRules.FetchRulesLocation
        End If

        Dim strProcName As String = "LoadXMLFile"
        WriteToLog(strProcName, "Fetching file from: " & strFullPath)

        ' An empty path skips all reading and returns False.
        If strFullPath <> "" Then
            If System.IO.File.Exists(strFullPath) Then
                fileReader = New System.IO.StreamReader(strFullPath)
                'Read the contents as string value
                fileContents = fileReader.ReadToEnd

                ' GetXMLFileVersion returns 0 when the root's first child is not FileVersion or
                ' the text cannot be parsed, so such files take the conversion path.
                Dim fileVersion As Double = GetXMLFileVersion(fileContents)
                ' Example: a file stamped 7.0, or one with no version, is converted; a file
                ' stamped 7.1, which is what ToXML writes, or anything higher is read directly.
                If fileVersion < 7.1 Then    ' XML 7.1 added terminate processing after timed rule runs
                    ' The XML file is outdated.  Convert it to new format.
                    Load = ConvertRules(fileContents)
                    ' The reader is closed before the file is renamed, because the open handle
                    ' would keep the rename from succeeding.
                    fileReader.Close()
                    ' Any earlier .old copy is deleted first, since RenameFile raises when the new
                    ' name already exists.
                    If System.IO.File.Exists(strFullPath & ".old") Then
                        System.IO.File.Delete(strFullPath & ".old")
                    End If
                    ' RenameFile takes only a new file name, so the copy stays in the same folder,
                    ' e.g. SaveAsPDFProRules.xml becomes SaveAsPDFProRules.xml.old. The converted
                    ' rules are then written back to the original path in the current format. Both
                    ' steps run whatever ConvertRules returned.
                    My.Computer.FileSystem.RenameFile(strFullPath, (System.IO.Path.GetFileName(strFullPath) & ".old"))
                    Save(strFullPath)
                Else
                    ' Current-format files are read directly; folder checks inside may set
                    ' m_SaveRules.
                    Load = ReadSettingsFromXML(fileContents)

                    fileReader.Close()
                End If

                ' Count here includes any rules that were already in the list before this Load,
                ' since reading appends.
                WriteToLog(strProcName, "Read " & m_rules.Count & " rule settings successfully: " & Load)

                fileReader.Close()
                fileReader.Dispose()
                fileReader = Nothing

                ' Save is called with no argument, so it writes to the configured location and not
                ' to backupFullPathName, even when the rules were read from a backup path.
                If m_SaveRules = True Then
                    Save()
                End If
            Else
                ' A missing file is not an error: Load returns True with no rules added, which is
                ' the first-run case.
                Load = True
            End If
        End If

        Exit Function
' Failures opening, reading, deleting or renaming the file land here; rules already appended stay
' in m_rules, and the result is False.
PROC_ERR:
        Dim strError As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(strError, MsgBoxResult.Ok, "SaveAsPDFPro.CRules.Load")
        Return False
    End Function

    ''' <summary>
    ''' Serializes every rule and overwrites the target file, returning True only after the write
    ''' has completed.
    ''' </summary>
    Public Function Save(Optional backupFullPathName As String = "") As Boolean
        On Error GoTo PROC_ERR
        Dim strFullPath As String
        Dim strError As String

        Save = False

        Dim xmlString As String
        ' ToXML runs before the path is chosen and renumbers every RuleId even if the write later
        ' fails. If ToXML itself hits an error it returns an empty string, and that empty text is
        ' still written.
        xmlString = ToXML()

        ' A non-empty argument writes to that path; otherwise the path is resolved exactly as
        ' FetchRulesLocation does it.
        If backupFullPathName <> "" Then
            strFullPath = backupFullPathName
        Else
            Dim myDefault As String = YSUtil_GetAppDataFolder(False) & "SaveAsPDFProRules.xml"
            strFullPath = GetSetting(YSUtil_GetAppTitle, "SaveAsPDFPro", "FileSettingsLocation", myDefault)
        End If

        Dim fileContents As System.IO.StreamWriter
        ' Passing False means overwrite rather than append, so the file ends up holding only the
        ' new XML.
        fileContents = My.Computer.FileSystem.OpenTextFileWriter(strFullPath, False)

        fileContents.Write(xmlString)

        fileContents.Flush()

        fileContents.Close()


        Save = True

        Exit Function
' The user gets two messages, one through YSUtil_MsgBox and one plain MsgBox, both naming the
' path; Save then returns False.
PROC_ERR:
        strError = Err.Description
        Dim strErrMsg As String = "Warning: Could not write to file '" & strFullPath & "'.  Reason: " & strError
        YSUtil_MsgBox(strErrMsg, MsgBoxResult.Ok, "SaveAsPDFPro.CRules.Save")

        Err.Clear()
        MsgBox("Could not write to file '" & strFullPath & "'.  Reason: " & strError, vbOKOnly, "Save As PDF Pro")

        Exit Function
    End Function

    ''' <summary>
    ''' Produces XML equivalent of CRules
    ''' </summary>
    ''' <returns></returns>
    Private Function ToXML() As String
        On Error GoTo PROC_ERR
        ' Preset so that an error leaves the result empty; the real value is assigned only after
        ' every rule has been serialized.
        ToXML = ""

        ' The document is built by string concatenation: declaration, root element, FileVersion,
        ' each rule's own AsXML in list order, then the closing root tag.
        Dim xmlString As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & "<SaveAsPDFRules>" & vbNewLine
        ' FileVersion must stay the root's first child, because GetXMLFileVersion looks only
        ' there; without it the next Load would treat the file as old and convert it.
        xmlString += vbTab & "<FileVersion>7.1</FileVersion>" & vbNewLine
        Dim rulesXML As String = ""
        Dim footerXML As String

        Dim iIndex As Integer
        Dim thisRule As CRule
        For iIndex = 0 To m_rules.Count - 1
            thisRule = m_rules(iIndex)
            ' RuleId is rewritten to the position before serializing, so saved ids run from 0 to
            ' Count - 1 and the in-memory rules change too. For example, rules with ids 3, 7 and 9
            ' are saved, and kept, as 0, 1 and 2.
            thisRule.RuleId = iIndex

            ' Each rule contributes its own fragment; nothing is added between fragments here.
            rulesXML += thisRule.AsXML

            thisRule = Nothing
        Next

        ' The closing tag has no trailing newline, so the file ends right after it.
        footerXML = "</SaveAsPDFRules>"
        ToXML = xmlString & rulesXML & footerXML

        Exit Function
' The message is shown, and the function returns the empty string set at the start.
PROC_ERR:
        Dim strMsg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(strMsg, MsgBoxResult.Ok, "SaveAsPDFProCRule.ToXML")

        Exit Function
    End Function

    ''' <summary>
    ''' Converts rules in older format to the new format
    ''' </summary>
    ''' <param name="theXMLString"></param>
    ''' <returns></returns>
    Private Function ConvertRules(ByVal theXMLString As String) As Boolean
        ' These three hold old settings that have no matching rule field. They are collected while
        ' a rule's tags are read and folded into the folder and rename keywords once that rule is
        ' complete.
        Dim mimicOutlookWanted As Boolean
        Dim mailboxNameWanted As Boolean
        Dim renameDateTimeFormat As String = String.Empty
        On Error GoTo PROC_ERR
        ConvertRules = False

        ' The unique folder list is built from this file alone, replacing any earlier one.
        m_uniqueFoldersList = New COutlookFolders()
        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' errLineNumber is a progress marker reported by the error handler: 2 while parsing, 10
        ' once parsing succeeded, and 500 once folder reading has started.
        Dim errLineNumber As Integer = 2
        xmlDoc.LoadXml(theXMLString)
        errLineNumber = 10
        Dim rulesNodeList As XmlNodeList = xmlDoc.GetElementsByTagName("SaveAsPDFRules")
        ' Only the first SaveAsPDFRules element is used; without one, rulesNode is Nothing and the
        ' loop raises into the handler.
        Dim rulesNode As XmlNode = rulesNodeList.Item(0)
        Dim countRuleNode As Integer
        ' As in ReadSettingsFromXML, only Rule elements become rules; FileVersion and any other
        ' root children are skipped.
        For countRuleNode = 0 To rulesNode.ChildNodes.Count - 1
            Dim childNode As XmlNode
            ' A new CRule is made for every root child, but only children named Rule are added to
            ' the list.
            Dim thisRule As CRule = New CRule()
            childNode = rulesNode.ChildNodes.Item(countRuleNode)
            If childNode.Name <> "Rule" Then Continue For
            Dim ruleNodeList As XmlNodeList = childNode.ChildNodes
            Dim iCount As Integer
            For iCount = 0 To ruleNodeList.Count - 1
                Dim tagName As String = ruleNodeList.Item(iCount).Name
                ' This is the same node as ruleNodeList.Item(iCount). InnerText joins all nested
                ' text, which is why the MonitoredFolders case walks the child nodes instead of
                ' using tagValue.
                Dim tagValue As String = childNode.ChildNodes.Item(iCount).InnerText
                WriteToLog("ReadSettingsFromXML", tagName & ": " & tagValue)

                If tagName = "RuleId" Then
                    ' The stored id is ignored. The rule takes the index of its element among all
                    ' root children, e.g. with the children FileVersion, Rule, Rule the ids become
                    ' 1 and 2. A rule without a RuleId element keeps the CRule default, and Load's
                    ' Save then renumbers all of them to list positions.
                    thisRule.RuleId = countRuleNode
                ElseIf tagName = "Enabled" Then
                    ' CBool accepts True or False text and numeric text; anything else raises and
                    ' ends the conversion through the handler.
                    thisRule.Enabled = CBool(tagValue)
                ElseIf tagName = "RuleLocked" Then
                    thisRule.RuleLocked = CBool(tagValue)
                ElseIf tagName = "Tag" Then
                    thisRule.Tag = XMLDecode(tagValue)
                ElseIf tagName = "DateCreated" Then
                    Dim dateData As String = XMLDecode(tagValue)
                    If dateData <> "" Then
                        ' CDate parses using the current culture; an empty date leaves the CRule
                        ' default.
                        thisRule.DateCreated = CDate(dateData)
                    End If
                ElseIf tagName = "DateModified" Then
                    Dim dateData As String = XMLDecode(tagValue)
                    If dateData <> "" Then
                        thisRule.DateModified = CDate(dateData)
                    End If
                ElseIf tagName = "DateLastUsed" Then
                    Dim dateData As String = XMLDecode(tagValue)
                    If dateData <> "" Then
                        thisRule.DateLastUsed = CDate(dateData)
                    End If
                ElseIf tagName = "ConditionTypeAllWanted" Then
                    thisRule.ConditionTypeAllWanted = CBool(tagValue)
                ElseIf tagName = "ConditionTypeToWanted" Then
                    thisRule.ConditionTypeToWanted = CBool(tagValue)
                ElseIf tagName = "ConditionTypeSubjectWanted" Then
                    thisRule.ConditionTypeSubjectWanted = CBool(tagValue)
                ElseIf tagName = "ConditionTypeSenderWanted" Then
                    thisRule.ConditionTypeSenderWanted = CBool(tagValue)
                ElseIf tagName = "ConditionTypeBodyWanted" Then
                    thisRule.ConditionTypeBodyWanted = CBool(tagValue)
                ElseIf tagName = "ConditionToValue" Then
                    thisRule.ConditionToValue = XMLDecode(tagValue)
                ElseIf tagName = "ConditionSubjectValue" Then
                    thisRule.ConditionSubjectValue = XMLDecode(tagValue)
                ElseIf tagName = "ConditionSenderValue" Then
                    thisRule.ConditionSenderValue = XMLDecode(tagValue)
                ElseIf tagName = "ConditionBodyValue" Then
                    thisRule.ConditionBodyValue = XMLDecode(tagValue)
                ElseIf tagName = "MonitoredFolders" Then
                    ' The element itself is taken, not its text, so that each folder child can be
                    ' read with its attributes.
                    Dim monitoredFoldersNode As XmlNode = childNode.ChildNodes.Item(iCount)
                    Dim monitoredFoldersNodeList As XmlNodeList = monitoredFoldersNode.ChildNodes
                    errLineNumber = 500
                    WriteToLog("ReadSettingsFromXML", monitoredFoldersNode.Name & ": " & monitoredFoldersNodeList.Count & " folders")
                    Dim folderCount As Integer
                    For folderCount = 0 To monitoredFoldersNodeList.Count - 1
                        Dim monitorFolder As COutlookFolder = New COutlookFolder
                        Dim thisFolder As XmlNode = monitoredFoldersNodeList.Item(folderCount)
                        ' EntryId and StoreId are read by attribute position, not by name, so the
                        ' attribute order in the file matters; a folder element with fewer than
                        ' two attributes raises.
                        monitorFolder.EntryId = thisFolder.Attributes.Item(0).InnerText
                        monitorFolder.StoreId = thisFolder.Attributes.Item(1).InnerText
                        ' The folder's path is the element's decoded text content.
                        monitorFolder.FullPathName = XMLDecode(thisFolder.InnerText)
                        WriteToLog("ReadSettingsFromXML", "Folder " & folderCount & ": " & monitorFolder.FullPathName)
                        ' The same COutlookFolder object goes into the rule's list and, if new,
                        ' into the unique list.
                        thisRule.MonitoredFolderList.Add(monitorFolder)
                        'CheckUniqueFolders
                        If m_uniqueFoldersList.Find(monitorFolder) = False Then
                            m_uniqueFoldersList.Add(monitorFolder)
                        End If
                        thisFolder = Nothing
                        monitorFolder = Nothing
                    Next

                    monitoredFoldersNodeList = Nothing
                    monitoredFoldersNode = Nothing

                ElseIf tagName = "ActionsAutoPrintProRule" Then
                    thisRule.ActionsAutoPrintProRule = XMLDecode(tagValue)
                ElseIf tagName = "ActionsCategoriesFailure" Then
                    thisRule.ActionsCategoriesFailure = XMLDecode(tagValue)
                ElseIf tagName = "ActionsCategoriesSuccessful" Then
                    thisRule.ActionsCategoriesSuccessful = XMLDecode(tagValue)
                ElseIf tagName = "ActionsCategoryFailureWanted" Then
                    thisRule.ActionsCategoryFailureWanted = CBool(tagValue)
                ElseIf tagName = "ActionsCategorySuccessfulWanted" Then
                    thisRule.ActionsCategorySuccessfulWanted = CBool(tagValue)
                ElseIf tagName = "ActionsExecuteBuiltInCommand" Then
                    thisRule.ActionsExecuteBuiltInCommand = XMLDecode(tagValue)
                ElseIf tagName = "ActionsExecuteBuiltInFolder" Then
                    thisRule.ActionsExecuteBuiltInFolder = XMLDecode(tagValue)
                ElseIf tagName = "ActionsExecuteCustom" Then
                    thisRule.ActionsExecuteCustom = XMLDecode(tagValue)
                ElseIf tagName = "ActionsExecuteCustomWanted" Then
                    thisRule.ActionsExecuteCustomWanted = CBool(tagValue)
                ElseIf tagName = "ActionsExecuteProgramWanted" Then
                    thisRule.ActionsExecuteProgramWanted = CBool(tagValue)
                ElseIf tagName = "ActionsMoveToFolderEntryId" Then
                    thisRule.ActionsMoveToFolderEntryId = XMLDecode(tagValue)
                ElseIf tagName = "ActionsMoveToFolderName" Then
                    thisRule.ActionsMoveToFolderName = XMLDecode(tagValue)
                ElseIf tagName = "ActionsMoveToFolderStoreId" Then
                    thisRule.ActionsMoveToFolderStoreId = XMLDecode(tagValue)
                ElseIf tagName = "ActionsMoveToFolderWanted" Then
                    thisRule.ActionsMoveToFolderWanted = CBool(tagValue)
                ElseIf tagName = "ActionsPostProcessEmail" Then
                    ' CInt raises on non-numeric text, which ends the conversion through the
                    ' handler.
                    thisRule.ActionsPostProcessEmail = CInt(tagValue)
                ElseIf tagName = "ActionsPrintWanted" Then
                    thisRule.ActionsPrintWanted = CBool(tagValue)
                ElseIf tagName = "EmailSettingsCompressionLevel" Then
                    thisRule.EmailSettingsCompressionLevel = XMLDecode(tagValue)
                ElseIf tagName = "EmailSettingsHeaderStyle" Then
                    thisRule.EmailSettingsHeaderStyle = XMLDecode(tagValue)
                ElseIf tagName = "EmailSettingsIncludeAccountNameWanted" Then
                    thisRule.EmailSettingsIncludeAccountNameWanted = CBool(tagValue)
                ElseIf tagName = "EmailSettingsIncludeHeaderWanted" Then
                    thisRule.EmailSettingsIncludeHeaderWanted = CBool(tagValue)
                ElseIf tagName = "EmailSettingsPageNumberPosition" Then
                    thisRule.EmailSettingsPageNumberPosition = XMLDecode(tagValue)
                ElseIf tagName = "EmailSettingsPageNumbersAlignment" Then
                    thisRule.EmailSettingsPageNumbersAlignment = XMLDecode(tagValue)
                ElseIf tagName = "EmailSettingsPageNumbersWanted" Then
                    thisRule.EmailSettingsPageNumbersWanted = CBool(tagValue)
                ElseIf tagName = "EmailSettingsPaperSizeLetter" Then
                    thisRule.EmailSettingsPaperSizeLetter = CInt(tagValue)
                ElseIf tagName = "EmailSettingsPDFVersion" Then
                    thisRule.EmailSettingsPDFVersion = XMLDecode(tagValue)
                ElseIf tagName = "ExceptionsIncludeFailedAttachmentsWanted" Then
                    thisRule.ExceptionsIncludeFailedAttachmentsWanted = CBool(tagValue)
                ElseIf tagName = "ExceptionsMoveWanted" Then
                    thisRule.ExceptionsMoveWanted = CBool(tagValue)
                ElseIf tagName = "ExceptionsMoveToFolderName" Then
                    thisRule.ExceptionsMoveToFolderName = XMLDecode(tagValue)
                ElseIf tagName = "ExceptionsMoveToFolderEntryId" Then
                    thisRule.ExceptionsMoveToFolderEntryId = XMLDecode(tagValue)
                ElseIf tagName = "ExceptionsMoveToFolderStoreId" Then
                    thisRule.ExceptionsMoveToFolderStoreId = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsIncludeEmailWithAttachments" Then
                    thisRule.PDFFileOptionsIncludeEmailWithAttachments = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsIncludeEmailPosition" Then
                    thisRule.PDFFileOptionsIncludeEmailPosition = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsFolderWanted" Then
                    thisRule.PDFFileOptionsFolderWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsMonolithicFileWanted" Then
                    thisRule.PDFFileOptionsMonolithicFileWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsMonolithicFileName" Then
                    thisRule.PDFFileOptionsMonolithicFileName = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsNativeAttachmentsAlwaysWanted" Then
                    thisRule.PDFFileOptionsNativeAttachmentsAlwaysWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsPortfolioWanted" Then
                    thisRule.PDFFileOptionsPortfolioWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsRenameWanted" Then
                    thisRule.PDFFileOptionsRenameWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsRenameKeywords" Then
                    thisRule.PDFFileOptionsRenameKeywords = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsRenameOverwriteWanted" Then
                    thisRule.PDFFileOptionsRenameOverwriteWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsAttachmentsRenameKeywords" Then
                    thisRule.PDFFileOptionsAttachmentsRenameKeywords = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsRenameDateFormat" Then
                    thisRule.PDFFileOptionsRenameDateFormat = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsRenameTimeFormat" Then
                    thisRule.PDFFileOptionsRenameTimeFormat = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsRenameOverwriteWanted" Then
                    thisRule.PDFFileOptionsRenameOverwriteWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsIncludeMailboxNameWanted" Then
                    mailboxNameWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsMimicWanted" Then
                    mimicOutlookWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsRenameDateTimeFormat" Then
                    renameDateTimeFormat = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsSaveAllAsOneWanted" Then
                    thisRule.PDFFileOptionsSaveAllAsOneWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsSaveEmailWanted" Then
                    thisRule.PDFFileOptionsSaveEmailWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsSaveAttachmentsWanted" Then
                    thisRule.PDFFileOptionsSaveAttachmentsWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsSaveAsPDFFormatWanted" Then
                    thisRule.PDFFileOptionsSaveAsPDFFormatWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsSaveAsTIFFormatWanted" Then
                    thisRule.PDFFileOptionsSaveAsTIFFormatWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsSaveFolder" Then
                    thisRule.PDFFileOptionsSaveFolder = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsSaveAttachmentsFolder" Then
                    thisRule.PDFFileOptionsSaveAttachmentsFolder = XMLDecode(tagValue)
                ElseIf tagName = "PDFFileOptionsPromptBeforeFolderSaveWanted" Then
                    thisRule.PDFFileOptionsPromptBeforeFolderSaveWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted" Then
                    thisRule.PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted = CBool(tagValue)
                ElseIf tagName = "PDFFileOptionsPromptBeforeFolderSavePortfolioWanted" Then
                    thisRule.PDFFileOptionsPromptBeforeFolderSavePortfolioWanted = CBool(tagValue)
                ElseIf tagName = "PortfolioSettingsPassword" Then
                    thisRule.PortfolioSettingsPassword = XMLDecode(tagValue)
                ElseIf tagName = "PortfolioSettingsPDFPortfolioFileName" Then
                    thisRule.PortfolioSettingsPDFPortfolioFileName = XMLDecode(tagValue)
                ElseIf tagName = "PortfolioSettingsPDFPortfolioLayout" Then
                    thisRule.PortfolioSettingsPDFPortfolioLayout = XMLDecode(tagValue)
                Else
                    ' Unknown tags are logged and skipped rather than failing the conversion.
                    WriteToLog("ReadSettingsFromXML", "*** Warning: Unmapped field => " & tagName)
                End If
            Next
            ' Either legacy flag turns on folder naming. Both flags give "<mailbox name> - <mimic
            ' outlook folder>", the mailbox flag alone gives "<mailbox name>", and the mimic flag
            ' alone leaves PDFFileOptionsFolderKeywords at whatever the rule already holds.
            If mimicOutlookWanted = True Or mailboxNameWanted = True Then
                thisRule.PDFFileOptionsFolderWanted = True
                If mimicOutlookWanted = True And _
                    mailboxNameWanted = True Then
                    thisRule.PDFFileOptionsFolderKeywords = "<mailbox name> - <mimic outlook folder>"
                ElseIf mailboxNameWanted = True Then
                    thisRule.PDFFileOptionsFolderKeywords = "<mailbox name>"
                End If
            End If

            ' The old separate date-time format is folded into the received-date keyword. For
            ' example, keywords "<subject>_<received date>" with the format "yyyyMMdd" become
            ' "<subject>_<received date;yyyyMMdd>".
            If thisRule.PDFFileOptionsRenameKeywords.Length > 0 Then
                Dim newRenameKeywords As String = thisRule.PDFFileOptionsRenameKeywords
                If newRenameKeywords.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    ' IndexOf ignores case here, so "<Received Date>" is found as well.
                    Dim beginDateKeyword As Integer = newRenameKeywords.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase)
                    Dim receivedDateKeyword As String = newRenameKeywords.Substring(beginDateKeyword)
                    ' The text up to, but not including, the first ">" is the keyword. A
                    ' "<received date" with no later ">" keeps the rest of the text as the
                    ' keyword, so the format is still folded in.
                    If receivedDateKeyword.IndexOf(">") >= 0 Then receivedDateKeyword = receivedDateKeyword.Substring(0, receivedDateKeyword.IndexOf(">"))
                    Dim replacementKeyword As String = receivedDateKeyword & ";" & renameDateTimeFormat
                    ' Replace, with start 1, count -1 and text comparison, changes every
                    ' occurrence of the keyword regardless of case, not just the first one found.
                    ' An empty format still appends the ";".
                    newRenameKeywords = Replace(newRenameKeywords, receivedDateKeyword, replacementKeyword, 1, -1, CompareMethod.Text)
                    thisRule.PDFFileOptionsRenameKeywords = newRenameKeywords
                End If
            End If
            ' Added even if none of its tags were recognised.
            m_rules.Add(thisRule)

            childNode = Nothing
            ruleNodeList = Nothing
            thisRule = Nothing
        Next
        rulesNodeList = Nothing
        rulesNode = Nothing
        xmlDoc = Nothing

        Return True
' Reached only on error, because Return True comes first. The result stays False, rules added
' before the error remain in m_rules, and the whole file text is shown in a second message.
PROC_ERR:
        Dim strMsg As String = "Error occurred at line " & errLineNumber & ".  Reason: " & Err.Description
        YSUtil_MsgBox(strMsg, 0, "SaveAsPDFPro.ReadSettingsFromXML")
        strMsg = "XML Contents:" & theXMLString
        YSUtil_MsgBox(strMsg, MsgBoxResult.Ok, "SaveAsPDFPro.ReadSettingsFromXML")

    End Function

    ''' <summary>
    ''' Reads a file in the current format. Unlike ConvertRules, it keeps the stored RuleId, maps
    ''' the newer tags, and can check each monitored folder against the mail store.
    ''' </summary>
    Private Function ReadSettingsFromXML(ByVal theXMLString As String) As Boolean
        On Error GoTo PROC_ERR
        ReadSettingsFromXML = False
        ' Built from this file alone, replacing any list from an earlier read.
        m_uniqueFoldersList = New COutlookFolders()

        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' Same progress marker as in ConvertRules: 2, 10 or 500 in the error message shows how far
        ' reading got.
        Dim errLineNumber As Integer = 2
        xmlDoc.LoadXml(theXMLString)
        errLineNumber = 10
        Dim rulesNodeList As XmlNodeList = xmlDoc.GetElementsByTagName("SaveAsPDFRules")
        Dim rulesNode As XmlNode = rulesNodeList.Item(0)
        Dim countRuleNode As Integer
        For countRuleNode = 0 To rulesNode.ChildNodes.Count - 1
            Dim childNode As XmlNode
            Dim ruleNodeList As XmlNodeList
            Dim thisRule As CRule = New CRule()
            childNode = rulesNode.ChildNodes.Item(countRuleNode)
            If childNode.Name = "Rule" Then
                ruleNodeList = childNode.ChildNodes
                Dim iCount As Integer
                For iCount = 0 To ruleNodeList.Count - 1
                    Dim tagName As String = ruleNodeList.Item(iCount).Name
                    ' Equal to ruleNodeList.Item(iCount); only elements whose text is their value
                    ' are read through tagValue.
                    Dim tagValue As String = childNode.ChildNodes.Item(iCount).InnerText
                    WriteToLog("ReadSettingsFromXML", tagName & ": " & tagValue)

                    Select Case tagName
                        Case "RuleId"
                            ' The id comes from the file here. Since ToXML writes positions, a
                            ' file saved by this class holds ids from 0 to n - 1.
                            thisRule.RuleId = CInt(tagValue)
                        Case "Enabled"
                            thisRule.Enabled = CBool(tagValue)
                        Case "RuleLocked"
                            thisRule.RuleLocked = CBool(tagValue)
                        Case "EnabledTimedRuleWanted"
                            thisRule.EnabledTimedRuleWanted = CBool(tagValue)
                        Case "Tag"
                            thisRule.Tag = XMLDecode(tagValue)
                        Case "DateCreated"
                            Dim dateData As String = XMLDecode(tagValue)
                            If dateData <> "" Then
                                thisRule.DateCreated = CDate(dateData)
                            End If
                        Case "DateModified"
                            Dim dateData As String = XMLDecode(tagValue)
                            If dateData <> "" Then
                                thisRule.DateModified = CDate(dateData)
                            End If
                        Case "DateLastUsed"
                            Dim dateData As String = XMLDecode(tagValue)
                            If dateData <> "" Then
                                thisRule.DateLastUsed = CDate(dateData)
                            End If
                        Case "ConditionTypeAllWanted"
                            thisRule.ConditionTypeAllWanted = CBool(tagValue)
                        Case "ConditionTypeToWanted"
                            thisRule.ConditionTypeToWanted = CBool(tagValue)
                        Case "ConditionTypeSubjectWanted"
                            thisRule.ConditionTypeSubjectWanted = CBool(tagValue)
                        Case "ConditionTypeSenderWanted"
                            thisRule.ConditionTypeSenderWanted = CBool(tagValue)
                        Case "ConditionTypeBodyWanted"
                            thisRule.ConditionTypeBodyWanted = CBool(tagValue)
                        Case "ConditionToValue"
                            thisRule.ConditionToValue = XMLDecode(tagValue)
                        Case "ConditionSubjectValue"
                            thisRule.ConditionSubjectValue = XMLDecode(tagValue)
                        Case "ConditionSenderValue"
                            thisRule.ConditionSenderValue = XMLDecode(tagValue)
                        Case "ConditionBodyValue"
                            thisRule.ConditionBodyValue = XMLDecode(tagValue)
                        Case "ConditionSeriesInfo"
                            thisRule.ConditionSeriesInfo = XMLDecode(tagValue)
                        Case "TimedRuleNextOccurrence"
                            thisRule.TimedRuleNextOccurrence = XMLDecode(tagValue)
                        Case "MonitoredFolders"
                            ' Each child of this element is one folder, with the ids in its
                            ' attributes and the path as its text.
                            Dim monitoredFoldersNode As XmlNode = childNode.ChildNodes.Item(iCount)
                            Dim monitoredFoldersNodeList As XmlNodeList = monitoredFoldersNode.ChildNodes
                            errLineNumber = 500
                            WriteToLog("ReadSettingsFromXML", monitoredFoldersNode.Name & ": " & monitoredFoldersNodeList.Count & " folders")
                            Dim folderCount As Integer
                            For folderCount = 0 To monitoredFoldersNodeList.Count - 1
                                Dim monitorFolder As COutlookFolder = New COutlookFolder
                                Dim thisFolder As XmlNode = monitoredFoldersNodeList.Item(folderCount)
                                ' As in ConvertRules, the first attribute becomes EntryId and the
                                ' second StoreId, by position; fewer than two attributes raises.
                                monitorFolder.EntryId = thisFolder.Attributes.Item(0).InnerText
                                monitorFolder.StoreId = thisFolder.Attributes.Item(1).InnerText
                                monitorFolder.FullPathName = XMLDecode(thisFolder.InnerText)
                                WriteToLog("ReadSettingsFromXML", "Folder " & folderCount & ": " & monitorFolder.FullPathName)
                                ' Only while m_CheckFolderList is True. CheckAndFixFolder may
                                ' overwrite EntryId and StoreId in place before the folder is
                                ' stored, so both the rule and the unique list receive the
                                ' corrected ids. thisRule.Tag is filled only if the Tag element
                                ' came before MonitoredFolders in this rule.
                                If m_CheckFolderList = True Then
                                    Dim bFixedIt As Boolean = False
                                    CheckAndFixFolder(monitorFolder, bFixedIt, thisRule.Tag)

                                    If bFixedIt = True Then
                                        ' Makes Load write the file back after reading finishes.
                                        m_SaveRules = True
                                    End If
                                End If
                                ' Added whether or not the folder was found in the store; a
                                ' missing folder keeps the ids read from the file.
                                thisRule.MonitoredFolderList.Add(monitorFolder)

                                'CheckUniqueFolders
                                If m_uniqueFoldersList.Find(monitorFolder) = False Then
                                    m_uniqueFoldersList.Add(monitorFolder)
                                End If

                                thisFolder = Nothing
                                monitorFolder = Nothing
                            Next

                            monitoredFoldersNodeList = Nothing
                            monitoredFoldersNode = Nothing
                        Case "ActionsAutoPrintProRule"
                            thisRule.ActionsAutoPrintProRule = XMLDecode(tagValue)
                        Case "ActionsCategoriesFailure"
                            thisRule.ActionsCategoriesFailure = XMLDecode(tagValue)
                        Case "ActionsCategoriesSuccessful"
                            thisRule.ActionsCategoriesSuccessful = XMLDecode(tagValue)
                        Case "ActionsCategoryFailureWanted"
                            thisRule.ActionsCategoryFailureWanted = CBool(tagValue)
                        Case "ActionsCategorySuccessfulWanted"
                            thisRule.ActionsCategorySuccessfulWanted = CBool(tagValue)
                        Case "ActionsExecuteBuiltInCommand"
                            thisRule.ActionsExecuteBuiltInCommand = XMLDecode(tagValue)
                        Case "ActionsExecuteBuiltInFolder"
                            thisRule.ActionsExecuteBuiltInFolder = XMLDecode(tagValue)
                        Case "ActionsExecuteCustom"
                            thisRule.ActionsExecuteCustom = XMLDecode(tagValue)
                        Case "ActionsExecuteCustomWanted"
                            thisRule.ActionsExecuteCustomWanted = CBool(tagValue)
                        Case "ActionsExecuteProgramWanted"
                            thisRule.ActionsExecuteProgramWanted = CBool(tagValue)
                        Case "ActionsMoveToFolderEntryId"
                            thisRule.ActionsMoveToFolderEntryId = XMLDecode(tagValue)
                        Case "ActionsMoveToFolderName"
                            thisRule.ActionsMoveToFolderName = XMLDecode(tagValue)
                        Case "ActionsMoveToFolderStoreId"
                            thisRule.ActionsMoveToFolderStoreId = XMLDecode(tagValue)
                        Case "ActionsMoveToFolderWanted"
                            thisRule.ActionsMoveToFolderWanted = CBool(tagValue)
                        Case "ActionsPostProcessEmail"
                            ' CInt raises on non-numeric text, which ends the read through the
                            ' handler.
                            thisRule.ActionsPostProcessEmail = CInt(tagValue)
                        Case "ActionsPrintWanted"
                            thisRule.ActionsPrintWanted = CBool(tagValue)
                        Case "ActionsWatermarkFooterWanted"
                            thisRule.ActionsWatermarkFooterWanted = CBool(tagValue)
                        Case "ActionsWatermarkFooterLeft"
                            thisRule.ActionsWatermarkFooterLeft = XMLDecode(tagValue)
                        Case "ActionsWatermarkFooterCenter"
                            thisRule.ActionsWatermarkFooterCenter = XMLDecode(tagValue)
                        Case "ActionsWatermarkFooterRight"
                            thisRule.ActionsWatermarkFooterRight = XMLDecode(tagValue)
                        Case "ActionsWatermarkFooterFont"
                            thisRule.ActionsWatermarkFooterFont = XMLDecode(tagValue)
                        Case "ActionsWatermarkFooterFontSize"
                            thisRule.ActionsWatermarkFooterFontSize = XMLDecode(tagValue)
                        Case "ActionsWatermarkFooterCustomText1"
                            thisRule.ActionsWatermarkFooterCustomText1 = XMLDecode(tagValue)
                        Case "ActionsWatermarkFooterCustomText2"
                            thisRule.ActionsWatermarkFooterCustomText2 = XMLDecode(tagValue)
                        Case "ActionsWatermarkFooterFontBold"
                            thisRule.ActionsWatermarkFooterFontBold = CBool(tagValue)
                        Case "ActionsWatermarkFooterFontItalic"
                            thisRule.ActionsWatermarkFooterFontItalic = CBool(tagValue)
                        Case "EmailSettingsCompressionLevel"
                            thisRule.EmailSettingsCompressionLevel = XMLDecode(tagValue)
                        Case "EmailSettingsHeaderStyle"
                            thisRule.EmailSettingsHeaderStyle = XMLDecode(tagValue)
                        Case "EmailSettingsIncludeAccountNameWanted"
                            thisRule.EmailSettingsIncludeAccountNameWanted = CBool(tagValue)
                        Case "EmailSettingsIncludeHeaderWanted"
                            thisRule.EmailSettingsIncludeHeaderWanted = CBool(tagValue)
                        Case "EmailSettingsPageNumberPosition"
                            thisRule.EmailSettingsPageNumberPosition = XMLDecode(tagValue)
                        Case "EmailSettingsPageNumbersAlignment"
                            thisRule.EmailSettingsPageNumbersAlignment = XMLDecode(tagValue)
                        Case "EmailSettingsPageNumbersWanted"
                            thisRule.EmailSettingsPageNumbersWanted = CBool(tagValue)
                        Case "EmailSettingsPaperSizeLetter"
                            thisRule.EmailSettingsPaperSizeLetter = CInt(tagValue)
                        Case "EmailSettingsPDFVersion"
                            thisRule.EmailSettingsPDFVersion = XMLDecode(tagValue)
                        Case "ExceptionsIncludeFailedAttachmentsWanted"
                            thisRule.ExceptionsIncludeFailedAttachmentsWanted = CBool(tagValue)
                        Case "ExceptionsMoveWanted"
                            thisRule.ExceptionsMoveWanted = CBool(tagValue)
                        Case "ExceptionsMoveToFolderName"
                            thisRule.ExceptionsMoveToFolderName = XMLDecode(tagValue)
                        Case "ExceptionsMoveToFolderEntryId"
                            thisRule.ExceptionsMoveToFolderEntryId = XMLDecode(tagValue)
                        Case "ExceptionsMoveToFolderStoreId"
                            thisRule.ExceptionsMoveToFolderStoreId = XMLDecode(tagValue)
                        Case "PDFFileOptionsIncludeEmailWithAttachments"
                            thisRule.PDFFileOptionsIncludeEmailWithAttachments = CBool(tagValue)
                        Case "PDFFileOptionsIncludeEmailPosition"
                            thisRule.PDFFileOptionsIncludeEmailPosition = XMLDecode(tagValue)
                        Case "PDFFileOptionsFolderWanted"
                            thisRule.PDFFileOptionsFolderWanted = CBool(tagValue)
                        Case "PDFFileOptionsFolderKeywords"
                            thisRule.PDFFileOptionsFolderKeywords = XMLDecode(tagValue)
                        Case "PDFFileOptionsFolderTruncateFields"
                            thisRule.PDFFileOptionsFolderTruncateFields = CBool(tagValue)
                        Case "PDFFileOptionsFolderTruncateFieldsCount"
                            thisRule.PDFFileOptionsFolderTruncateFieldsCount = XMLDecode(tagValue)
                        Case "PDFFileOptionsFolderPromptForText"
                            thisRule.PDFFileOptionsFolderPromptForText = XMLDecode(tagValue)
                        Case "PDFFileOptionsMonolithicFileWanted"
                            thisRule.PDFFileOptionsMonolithicFileWanted = CBool(tagValue)
                        Case "PDFFileOptionsMonolithicFileName"
                            thisRule.PDFFileOptionsMonolithicFileName = XMLDecode(tagValue)
                        Case "PDFFileOptionsNativeAttachmentsAlwaysWanted"
                            thisRule.PDFFileOptionsNativeAttachmentsAlwaysWanted = CBool(tagValue)
                        Case "PDFFileOptionsPortfolioWanted"
                            thisRule.PDFFileOptionsPortfolioWanted = CBool(tagValue)
                        Case "PDFFileOptionsRenameWanted"
                            thisRule.PDFFileOptionsRenameWanted = CBool(tagValue)
                        Case "PDFFileOptionsBates"
                            ' Stored as raw text without XMLDecode, unlike the other text fields.
                            thisRule.PDFFileOptionsBates = tagValue
                        Case "PDFFileOptionsRenameKeywords"
                            thisRule.PDFFileOptionsRenameKeywords = XMLDecode(tagValue)
                        Case "PDFFileOptionsIncrementBatesAttachments"
                            thisRule.PDFFileOptionsIncrementBatesAttachments = CBool(tagValue)
                        Case "PDFFileOptionsRenameOverwriteWanted"
                            thisRule.PDFFileOptionsRenameOverwriteWanted = CBool(tagValue)
                        Case "PDFFileOptionsRenameTruncateFields"
                            thisRule.PDFFileOptionsRenameTruncateFields = CBool(tagValue)
                        Case "PDFFileOptionsRenameTruncateFieldsCount"
                            thisRule.PDFFileOptionsRenameTruncateFieldsCount = XMLDecode(tagValue)
                        Case "PDFFileOptionsAttachmentsRenameKeywords"
                            thisRule.PDFFileOptionsAttachmentsRenameKeywords = XMLDecode(tagValue)
                        Case "PDFFileOptionsRenameDateFormat"
                            thisRule.PDFFileOptionsRenameDateFormat = XMLDecode(tagValue)
                        Case "PDFFileOptionsRenameTimeFormat"
                            thisRule.PDFFileOptionsRenameTimeFormat = XMLDecode(tagValue)
                        Case "PDFFileOptionsSaveAllAsOneWanted"
                            thisRule.PDFFileOptionsSaveAllAsOneWanted = CBool(tagValue)
                        Case "PDFFileOptionsSaveEmailWanted"
                            thisRule.PDFFileOptionsSaveEmailWanted = CBool(tagValue)
                        Case "PDFFileOptionsSaveAttachmentsWanted"
                            thisRule.PDFFileOptionsSaveAttachmentsWanted = CBool(tagValue)
                        Case "PDFFileOptionsSaveAsPDFFormatWanted"
                            thisRule.PDFFileOptionsSaveAsPDFFormatWanted = CBool(tagValue)
                        Case "PDFFileOptionsSaveAsTIFFormatWanted"
                            thisRule.PDFFileOptionsSaveAsTIFFormatWanted = CBool(tagValue)
                        Case "PDFFileOptionsSaveFolder"
                            thisRule.PDFFileOptionsSaveFolder = XMLDecode(tagValue)
                        Case "PDFFileOptionsSaveAttachmentsFolder"
                            thisRule.PDFFileOptionsSaveAttachmentsFolder = XMLDecode(tagValue)
                        Case "PDFFileOptionsPromptBeforeFolderSaveWanted"
                            thisRule.PDFFileOptionsPromptBeforeFolderSaveWanted = CBool(tagValue)
                        Case "PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted"
                            thisRule.PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted = CBool(tagValue)
                        Case "PDFFileOptionsPromptBeforeFolderSavePortfolioWanted"
                            thisRule.PDFFileOptionsPromptBeforeFolderSavePortfolioWanted = CBool(tagValue)
                        Case "PortfolioSettingsPassword"
                            thisRule.PortfolioSettingsPassword = XMLDecode(tagValue)
                        Case "PortfolioSettingsPDFPortfolioFileName"
                            thisRule.PortfolioSettingsPDFPortfolioFileName = XMLDecode(tagValue)
                        Case "PortfolioSettingsPDFPortfolioLayout"
                            thisRule.PortfolioSettingsPDFPortfolioLayout = XMLDecode(tagValue)
                        Case "CustomActionsWanted"
                            thisRule.CustomActionsWanted = CBool(tagValue)
                        Case "CustomActionsDebuggingWanted"
                            thisRule.CustomActionsDebuggingWanted = CBool(tagValue)
                        Case "CustomActionsURL"
                            thisRule.CustomActionsURL = XMLDecode(tagValue)
                        Case "CustomActionsInsertClaimURL"
                            thisRule.CustomActionsInsertClaimURL = XMLDecode(tagValue)
                        Case "CustomActionsSystemID"
                            thisRule.CustomActionsSystemID = XMLDecode(tagValue)
                        Case "CustomActionsUserID"
                            thisRule.CustomActionsUserID = XMLDecode(tagValue)
                        Case "CustomActionsPassword"
                            thisRule.CustomActionsPassword = XMLDecode(tagValue)
                        Case "CustomActionsErrorEmailAddress"
                            thisRule.CustomActionsErrorEmailAddress = XMLDecode(tagValue)
                        Case Else
                            ' Unknown tags are logged and skipped, so a file with extra elements
                            ' still loads.
                            WriteToLog("ReadSettingsFromXML", "*** Warning: Unmapped field => " & tagName)
                    End Select
                Next
                'add the rule 
                m_rules.Add(thisRule)
            End If
            childNode = Nothing
            ruleNodeList = Nothing
            thisRule = Nothing
        Next
        rulesNodeList = Nothing
        rulesNode = Nothing
        xmlDoc = Nothing
        ' Reached only on success, so folder checking covers one complete read; after an error the
        ' flag keeps its value and the next read checks again.
        m_CheckFolderList = False
        Return True
PROC_ERR:
        ' The result stays False, rules read before the error remain in m_rules, and the full XML
        ' is shown in a second message.
        Dim strMsg As String = "Error occurred at line " & errLineNumber & ".  Reason: " & Err.Description
        YSUtil_MsgBox(strMsg, 0, "SaveAsPDFPro.ReadSettingsFromXML")
        strMsg = "XML Contents:" & theXMLString
        YSUtil_MsgBox(strMsg, MsgBoxResult.Ok, "SaveAsPDFPro.ReadSettingsFromXML")

    End Function

    ''' <summary>
    ''' Returns the rule whose Tag equals ruleName, loading from the configured file first if the
    ''' list is empty. If no file exists the list stays empty, so every call tries Load again. When
    ''' no rule matches, the user gets two messages and the result is Nothing.
    ''' </summary>
    Public Function LoadButtonRule(ByVal ruleName As String) As CRule
        On Error GoTo PROC_ERR
        LoadButtonRule = Nothing

        ' Uses the list only when it is empty; rules already held are not reloaded, so changes
        ' made to the file since then are not seen.
        If m_rules.Count = 0 Then
            Load()
        End If

        Dim theRule As CRule = FindByTag(ruleName)

        If theRule Is Nothing Then
            ' The shown count is the number of rules searched, which helps tell an empty or
            ' missing file apart from a misspelled name.
            MsgBox("Error: Rule " & ruleName & " was not found in " & m_rules.Count & " rules.  Create a rule with this name and try again.", vbOKOnly, "Save As PDF Pro")
            Dim strError As String = "Error: Rule " & ruleName & " was not found.  Create a rule with this name and try again."
            YSUtil_MsgBox(strError, 0, "SaveAsPDFPro.Rules.LoadButtonRule")
        End If

        ' Return comes before the handler label, so the handler runs only when an error was
        ' raised.
        Return theRule

PROC_ERR:
        Dim strErrorMsg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(strErrorMsg, 0, "SaveAsPDFPro.CRules.LoadPDFButtonRule")
        Exit Function
    End Function

    ''' <summary>
    ''' Parses the whole document just to read the version, so Load parses the file twice.
    ''' </summary>
    Private Function GetXMLFileVersion(ByVal xmlString As String) As Double
        On Error GoTo PROC_ERR
        Dim errLineNumber As Integer = 2
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.LoadXml(xmlString)
        errLineNumber = 4
        ' As in the readers, only the first SaveAsPDFRules element counts; without one, the next
        ' line raises and the result is 0.
        Dim rulesNodeList As XmlNodeList = xmlDoc.GetElementsByTagName("SaveAsPDFRules")
        Dim rulesNode As XmlNode = rulesNodeList.Item(0)
        Dim rulesTop As XmlNodeList = rulesNode.ChildNodes
        rulesNode = Nothing
        rulesNodeList = Nothing

        errLineNumber = 6
        ' Only the root's first child is checked. LoadXml drops whitespace-only text between
        ' elements by default, so indentation does not hide FileVersion, but a comment or any
        ' other node placed first makes the result 0. An empty FileVersion element has no text
        ' child and raises.
        If rulesTop.Item(0).Name = "FileVersion" Then
            ' Example: <FileVersion>7.1</FileVersion> gives 7.1, so the file is read directly.
            GetXMLFileVersion = CType(rulesTop.Item(0).ChildNodes(0).InnerText, Double)
        Else
            GetXMLFileVersion = 0
        End If

        rulesNode = Nothing
        rulesNodeList = Nothing
        xmlDoc = Nothing

        Exit Function
' Errors show a message and return 0, the Double default, which Load treats as an old file.
PROC_ERR:
        Dim strMsg As String = "Error occurred at line " & errLineNumber & ".  Reason: " & Err.Description
        YSUtil_MsgBox(strMsg, MsgBoxResult.Ok, "SaveAsPDFPro.GetXMLFileVersion")
    End Function

    ''' <summary>
    ''' Looks a folder up by its full path through the Redemption session and, if the stored EntryId
    ''' or StoreId differs from what the store reports, overwrites both on myFolder and sets
    ''' FixedIt. Returns True only when both ids already matched; a fix, a missing folder, a skipped
    ''' path or an error all return False, so callers read FixedIt instead.
    ''' </summary>
    Private Function CheckAndFixFolder(ByVal myFolder As COutlookFolder, ByRef FixedIt As Boolean _
                                       , ByVal Tag As String) As Boolean
        On Error GoTo PROC_ERR
        Dim strAppTitle As String = YSUtil_GetAppTitle()
        Dim FullPath As String = myFolder.FullPathName
        Dim rdoFolder As Redemption.RDOFolder

        ' An empty path is never looked up and returns False without touching FixedIt.
        If FullPath.Length = 0 Then 'if we somehoww ended up here but we're looking at an ad in a dialog and not our full list, then skip
            Exit Function
        End If
        ' The path is recorded before the lookup, so a missing or failing folder is not looked up
        ' again. Later folders with the same path, in this rule or any other, skip the lookup and
        ' keep the ids read from the file.
        If Not m_CheckedFolderList.Contains(FullPath) Then
            m_CheckedFolderList.Add(FullPath)   'we only want to check a folder path once, all instances in all rules will update at the same time
            'First check for the folder path then update ids
            rdoFolder = m_rdoSession.GetFolderFromPath(FullPath)

            If rdoFolder IsNot Nothing Then
                ' Both ids must match for the folder to count as found; And evaluates both
                ' comparisons.
                If rdoFolder.EntryID = myFolder.EntryId And rdoFolder.StoreID = myFolder.StoreId Then
                    WriteToLog("CheckAndFixFolder", "Folder " & FullPath & " in rule " & Tag & " found.")
                    Return True
                Else
                    ' not a match, msguser that we are fixing it, Fix it 
                    YSUtil_MsgBox("Folder " & FullPath & " in rule " & Tag & " fixed.", MsgBoxResult.Ok, "SaveAsPDFPro.CheckAndFixFolder")
                    ' The object is changed in place, so the rule that holds it sees the new ids
                    ' at once.
                    myFolder.EntryId = rdoFolder.EntryID
                    myFolder.StoreId = rdoFolder.StoreID
                    ' FixedIt is only ever set to True here, never cleared, so the caller starts
                    ' with False. A missing folder leaves FixedIt and the stored ids unchanged.
                    FixedIt = True

                End If
            Else
                ' A missing folder is reported twice, once through YSUtil_MsgBox and once in a
                ' warning dialog, and its ids are left as they were read.
                YSUtil_MsgBox("Folder " & FullPath & " in rule " & Tag & " missing.", MsgBoxResult.Ok, "SaveAsPDFPro.CheckAndFixFolder")
                System.Windows.Forms.MessageBox.Show("Folder " & FullPath & " in rule " & Tag & " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            End If
        Else

        End If
        Exit Function
PROC_ERR:
        ' rdoFolder is still Nothing if GetFolderFromPath raised, so a failed lookup shows the
        ' same missing-folder messages before the error text.
        If rdoFolder Is Nothing Then
            YSUtil_MsgBox("Folder " & FullPath & " in rule " & Tag & " missing.", MsgBoxResult.Ok, "SaveAsPDFPro.CheckAndFixFolder")
            System.Windows.Forms.MessageBox.Show("Folder " & FullPath & " in rule " & Tag & " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        Dim strError As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(strError, MsgBoxResult.Ok, "SaveAsPDFPro.CheckAndFixFolder")
        Exit Function
    End Function
    End Class
End Namespace
