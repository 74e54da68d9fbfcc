' Shared helpers and module-wide state for saving Outlook mail as PDF: constants, counters, the
' progress form, the prompt-for-text dialog, a Redemption session, and the routines that turn a
' rule and a message into an output name and folder. RenameIt and FoldersFromData both take a
' keyword template from a CRule, replace each "<...>" token with data read from an RDOMail, and
' log each substitution through WriteToLog; date tokens get their format from GetDateTimeFormat.
' ExecuteProgram takes a finished file and either copies or moves it into a folder or launches a
' program on it through ProcessStart. Most routines report failure with a message box that carries
' a lastLineNumber marker instead of throwing, then return a default or partial value. The
' prompt-for-text step in FoldersFromData is serialised by PromptForTextLock, because its dialog
' and flag are shared module fields.
Imports System.Text
Imports InfoBox
Imports Microsoft.Office.Interop
Imports Redemption
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports System.Threading
Imports System.IO
Imports System.IO.Path
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace SaveAsPDFPro.SaveAsPDFShared
Public Module GlobalShared

  ''' <summary>
  ''' Section name that WriteToLog passes to CLog for every message written from this module.
  ''' </summary>
  Public Const m_section As String = "SaveAsPDFPro"
  Public Const m_friendlyName As String = "Save As PDF Pro"

  'OSGx
  Public Const m_licensePDFOne As String = "YOUR-PDFONE-LICENSE-KEY"
  Public Const m_licenseDocumentStudio As String = "YOUR-DOCUMENTSTUDIO-LICENSE-KEY"

  ''' <summary>
  ''' Module-wide counters; no method in this module reads or changes them.
  ''' </summary>
  Public _TotalPDFCount As Integer
  Public _TotalPDFErrorCount As Integer
  ''' <summary>
  ''' When set, FoldersFromData clears its TopMost while the prompt-for-text dialog is open and sets
  ''' it back afterwards, so the dialog is not hidden behind it.
  ''' </summary>
  Public m_FrmProgress As frmProgress

  Public Const m_oldOldHotkeyKeystroke As String = "OldHotkeyKeystroke"
  Public Const m_msgRefreshButton As String = "RefreshButton"
  Public Const m_msgRefreshHotkey As String = "RefreshHotkey"

  'Shortcut preferences
  Public Const m_prefExceptionSuppressWarningsWanted As String = "ExceptionSuppressWarningsWanted"
  Public Const m_prefExceptionSuppressSuccessWanted As String = "ExceptionSuppressSuccessWanted"

  Public Const m_prefLastSavedFilePath As String = "LastSavedFilePath"

  Public Const m_prefInitializeWanted As String = "InitializeWanted"

  Public m_FileNames As New List(Of String)
  Public m_ProcessorCount As Integer = 0
  ''' <summary>
  ''' The three post-processing choices are the plain integers 0, 1 and 2.
  ''' </summary>
  Public Const m_optPostProcessing_read As Integer = 0
  Public Const m_optPostProcessing_unread As Integer = 1
  Public Const m_optPostProcessing_delete As Integer = 2

  'Outlook timer interval (in seconds)
  Public Const m_prefTimerInterval As String = "TimerInterval"
  ''' <summary>
  ''' Default, in seconds, for the setting whose key is m_prefTimerInterval.
  ''' </summary>
  Public Const m_timerIntervalDefault As Integer = 5

  Public Const m_pdfFileFormatSeparate As String = "One PDF file per email"
  Public Const m_pdfFileFormatPortfolio As String = "PDF Portfolio"

  Public Const m_headerStyleRecipientNamesOnly As String = "recipient names only (Outlook default)"
  Public Const m_headerStyleRecipientNamesAndEmailAddresses As String = "recipient names with email addresses"

  Public Const m_ruleNameSaveAsPDFToolbarButton As String = "Save As PDF (toolbar button)"
  Public Const m_ruleNameSaveAsPDFPortfolioToolbarButton As String = "Save As PDF Portfolio (toolbar button)"
  Public Const m_ruleNameWindowsMonolithicConversionButton As String = "Windows Monolithic Conversion (options button)"
  Public Const m_ruleNameWindowsPDFPortfolioConversionButton As String = "Windows PDF Portfolio Conversion (options button)"
  Public Const m_ruleNameWindowsProcessNowConversionButton As String = "Windows PDF Process Now Conversion (options button)"
  Public Const m_ruleNameWindowsProcessMsgNowConversionButton As String = "Windows PDF Process MSG Now Conversion (options button)"

  ''' <summary>
  ''' Snapshot of Word application options, filled field by field by
  ''' WordSettting.GetUserWordSettings.
  ''' </summary>
  Public Structure WordStartup
    Public wordAppAutomationSecurity As Integer
    Public wordAppDisplayAlerts As Integer
    Public wordAppOptionsCreateBackup As Boolean
    Public wordAppOptionsSaveInterval As Integer
    Public wordAppOptionsCheckSpellingAsYouType As Boolean
    Public wordAppOptionsCheckGrammarAsYouType As Boolean
    Public wordAppOptionsCheckGrammarWithSpelling As Boolean
  End Structure

  ''' <summary>
  ''' Reads the user's current Word options into WordOptions.
  ''' </summary>
  Public Class WordSettting
    Public WordOptions As WordStartup

    ''' <summary>
    ''' Starts a separate Word instance just to read its options, then quits it in Finally, so the
    ''' instance is closed even when one of the property reads throws; in that case the fields read
    ''' before the failure keep their new values and the rest keep their old ones.
    ''' </summary>
    Public Sub GetUserWordSettings()
      Dim wordApp As New Word.Application
      Try
        WordOptions.wordAppAutomationSecurity = wordApp.AutomationSecurity
        WordOptions.wordAppDisplayAlerts = wordApp.DisplayAlerts
        WordOptions.wordAppOptionsCreateBackup = wordApp.Options.CreateBackup
        WordOptions.wordAppOptionsSaveInterval = wordApp.Options.SaveInterval
        WordOptions.wordAppOptionsCheckSpellingAsYouType = wordApp.Options.CheckSpellingAsYouType
        WordOptions.wordAppOptionsCheckGrammarAsYouType = wordApp.Options.CheckGrammarAsYouType
        WordOptions.wordAppOptionsCheckGrammarWithSpelling = wordApp.Options.CheckGrammarWithSpelling
      Finally
        wordApp.Quit()
      End Try
    End Sub
  End Class

  ''' <summary>
  ''' Separate WordStartup value from WordSettting.WordOptions; no method in this module fills it.
  ''' </summary>
  Public m_WordSetting As New WordStartup

  Public m_GetUniqueFileNameSeparator As String = "-"
  ''' <summary>
  ''' True means the next "&lt;prompt for text&gt;" token asks the user. FoldersFromData clears it
  ''' after an OK answer, so later items reuse that answer.
  ''' </summary>
  Public m_FolderPromptForText As Boolean
  ''' <summary>
  ''' Holds the dialog only while a prompt is open. Other callers wait in FoldersFromData until it
  ''' is back to Nothing.
  ''' </summary>
  Public m_DialogPromptForText As frmPromptForText
  ''' <summary>
  ''' Guards m_DialogPromptForText and m_FolderPromptForText inside FoldersFromData.
  ''' </summary>
  Private ReadOnly PromptForTextLock As New Object
  Public m_rdoSession As RDOSession
  Public m_CheckFolderList As Boolean = True
  Public m_CheckedFolderList As New List(Of String)

  ''' <summary>
  ''' Win32 call that returns the handle of the calling thread's active window;
  ''' FetchSaveAttachmentFolder passes it to the folder chooser as its owner.
  ''' </summary>
  Private Declare Function GetActiveWindow Lib "user32" () As Integer

  ''' <summary>
  ''' Replaces every character in badChars and in Path.GetInvalidPathChars with replacementChar,
  ''' folds each "\\" pair into one "\", and then puts back a drive colon. Example: "C:\a:b?\\c"
  ''' becomes "C-\a-b-\\c", then "C-\a-b-\c", then "C:\a-b-\c". Because On Error Resume Next is in
  ''' force, a failing step is skipped and the partly cleaned string is returned.
  ''' </summary>
  Public Function MakeValidPath(ByRef newDir As String, Optional ByRef replacementChar As String = "-") As String
    On Error Resume Next
    Dim badChars As String
    Dim index As Integer
    Dim result As String = newDir
    Dim hasDrive As Boolean = False

    ' The drive colon is detected before the loop below turns every ":" into replacementChar;
    ' without this check "C:\x" would come back as "C-\x".
    If Mid(result, 2, 1) = ":" Then
      hasDrive = True
    End If

    badChars = "#/:*?<>|"""
    Dim invalidChars() As Char
    Dim invalidChar As Char

    For index = 1 To Len(badChars)
      result = Replace(result, Mid(badChars, index, 1), replacementChar)
    Next

    invalidChars = Path.GetInvalidPathChars()
    For Each invalidChar In invalidChars
      result = Replace(result, CStr(invalidChar), replacementChar)
    Next

    ' Runs as a single pass, so a leading "\\" pair also becomes "\", and four backslashes in a
    ' row become two.
    result = result.Replace("\\", "\")

    If hasDrive Then
      Mid(result, 2, 1) = ":"
    End If

    Return result
  End Function

  ''' <summary>
  ''' Non-empty dosCommand: commandLine is a target directory and filepath is copied or moved into
  ''' it under its own file name. Empty dosCommand: filepath is a program, started with commandLine
  ''' as its argument. Only the launch branch returns True. The copy or move branch, a missing
  ''' directory and the error path all return the default False.
  ''' </summary>
  Public Function ExecuteProgram(filepath As String, commandLine As String, dosCommand As String) As Boolean

    Const klineToTrace As Integer = 2
    Dim lastLineNumber As Integer = klineToTrace
    On Error GoTo exception

    If dosCommand.Length > 0 Then
      lastLineNumber = 4
      Dim filename As String
      filename = System.IO.Path.GetFileName(filepath)

      lastLineNumber = 6
      If System.IO.Directory.Exists(commandLine) = True Then
        ' String.Contains is ordinal and case-sensitive, so only the exact text "Copy" selects
        ' copying; any other non-empty command moves the file.
        If dosCommand.Contains("Copy") = True Then
          CopyFileWithLogging(filepath, commandLine & "\" & filename, lastLineNumber)
        Else
          MoveFileWithLogging(filepath, commandLine & "\" & filename, lastLineNumber)
        End If
      Else
        WriteToLog("ExecuteProgram", "Executing  Directory not found " & commandLine)
      End If
    Else
      WriteToLog("ExecuteProgram", "Executing " & filepath & " " & commandLine)
      ' Strips a "%1" placeholder from the program path before it is launched.
      filepath = filepath.Replace("%1", "")
      ' Call discards ProcessStart's result; a failed start has already been reported by its
      ' message box.
      Call ProcessStart(filepath, commandLine, True)
      Return True
    End If
    Exit Function

exception:

      CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description,
                            MsgBoxResult.Ok, "SaveAsPDFPro.ExecuteProgram")
  End Function

  ''' <summary>
  ''' An existing destination is deleted first because FileSystem.CopyFile without the overwrite
  ''' flag throws when the target exists. lastLineNumber is only echoed in the error message, and
  ''' Err.Description carries the caught exception's text.
  ''' </summary>
  Private Function CopyFileWithLogging(source As String, destination As String, lastLineNumber As Integer) As Boolean
    Try
        WriteToLog("ExecuteProgram", "Executing Copy " & source & " " & destination)
        If System.IO.File.Exists(destination) = True Then
          MyDeleteFile(destination)
        End If
        My.Computer.FileSystem.CopyFile(source, destination)
      Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description,
                            MsgBoxResult.Ok, "SaveAsPDFPro.ExecuteProgram")
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Same delete-then-act order as CopyFileWithLogging, because MoveFile also throws when the
  ''' target exists; on success the source file is gone.
  ''' </summary>
  Private Function MoveFileWithLogging(source As String, destination As String, lastLineNumber As Integer) As Boolean
    Try
      WriteToLog("ExecuteProgram", "Executing Copy " & source & " " & destination)
      If System.IO.File.Exists(destination) = True Then
        MyDeleteFile(destination)
      End If
      My.Computer.FileSystem.MoveFile(source, destination)
    Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description,
                            MsgBoxResult.Ok, "SaveAsPDFPro.ExecuteProgram")
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Launches fn through the shell, with the folder PathParsing takes from fn as its working
  ''' directory. The Process object is disposed on both paths; disposing releases only the handle
  ''' and does not stop the started program.
  ''' </summary>
  Private Function ProcessStart(ByRef fn As String, ByRef commandline As String, ByRef Hidden As Boolean) As Boolean
    Dim strPath As String = String.Empty
    Dim strName As String = String.Empty
    Dim qu As String = """"
    Dim myProcess As New System.Diagnostics.Process

    PathParsing(fn, strPath, strName)

    Try
      If Hidden = True Then
        myProcess.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
      End If
      myProcess.StartInfo.FileName = fn
      ' Shell execute lets fn be a document as well as an executable, and ErrorDialog makes
      ' Windows show its own dialog when the start fails.
      myProcess.StartInfo.UseShellExecute = True
      myProcess.StartInfo.ErrorDialog = True
      ' The argument is wrapped in double quotes so that a path containing spaces reaches the
      ' program as one argument.
      myProcess.StartInfo.Arguments = qu & commandline & qu
      myProcess.StartInfo.WorkingDirectory = strPath
      myProcess.Start()
    Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,
                            MsgBoxResult.Ok, "SaveAsPDFPro.ProcessStart")

      myProcess.Dispose()
      Return False
    End Try

    myProcess.Dispose()
    Return True

  End Function

  ''' <summary>
  ''' Scans backward for the last "/" or "\" and splits there; strPath keeps the separator. Example:
  ''' "C:\Tools\app.exe" has its last "\" at index 8, giving strPath "C:\Tools\" and strName
  ''' "app.exe". Always returns True.
  ''' </summary>
  Public Function PathParsing(ByRef Path As String, ByRef strPath As String, ByRef strName As String) As Boolean
    'extract the data path
    Dim i As Integer
    For i = Path.Length - 1 To 1 Step -1
      If Path.Substring(i, 1) = "/" Or Path.Substring(i, 1) = "\" Then Exit For
    Next i
    strPath = Path.Substring(0, i + 1)

    'extract the file name
    Try
      strName = Path.Substring(i + 1)
    Catch ex As Exception
      strName = ""
    End Try
    Return True
  End Function

  Public Function ExecuteProgramOnPDF(ByVal pathName As String) As Boolean

      Const klineToTrace As Integer = 2
      Dim friendlyName As String = String.Empty
      Dim lastLineNumber As Integer = klineToTrace
      On Error GoTo exception

      CYSUtil.YSUtil_MsgBox("Error occurred.  Command not implemented: " & pathName, Nothing, "SaveAsPDFPro.ExecuteProgramOnPDF")

      Return True
exception:
    CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description,
                            MsgBoxResult.Ok, "SaveAsPDFPro.ExecuteProgram")

  End Function

  ''' <summary>
  ''' Falls back to My Documents when no start folder is given, then shows the folder chooser owned
  ''' by the active window. Returns the chosen folder, or "" after an error has been shown.
  ''' </summary>
  Public Function FetchSaveAttachmentFolder(ByVal startInFolder As String) As String

      On Error GoTo exception

      If startInFolder = "" Then
        startInFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
      End If

      'find the current active window handle that invokes the form
      Dim intWinHandle As Integer = GetActiveWindow()

      Dim strSaveFolder As String = YSUtil_ChooseFolder_Display(intWinHandle,
                                                            "Choose the folder where attachments PDF(s) should be saved:",
                                                            True, startInFolder)


    WriteToLog("FetchSaveFolder", "SaveFolder: " & strSaveFolder)

    Return strSaveFolder

    exception:
    CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,
                        MsgBoxStyle.OkOnly, "SaveAsPDFPro.FetchSaveAttachmentFolder")
    Return ""

  End Function

  Public Function XMLEncode(ByVal expression As String) As String

    XMLEncode = expression

    ' "&" must be replaced first. Done later, it would also hit the "&" of "&lt;" and "&gt;" and
    ' yield "&amp;lt;". Quotes are not encoded, so the result suits element text, not attribute
    ' values.
    XMLEncode = XMLEncode.Replace("&", "&amp;")
    XMLEncode = XMLEncode.Replace("<", "&lt;")
    XMLEncode = XMLEncode.Replace(">", "&gt;")

  End Function

  Public Function XMLDecode(ByVal expression As String) As String

    XMLDecode = expression

    ' "&amp;" is replaced last, the reverse of XMLEncode, so "&amp;lt;" gives back "&lt;".
    XMLDecode = XMLDecode.Replace("&lt;", "<")
    XMLDecode = XMLDecode.Replace("&gt;", ">")
    XMLDecode = XMLDecode.Replace("&amp;", "&")

  End Function

  '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
  '  MyDeleteFile (name as string)
  '
  '   Delete a file if it exists.
  '
  ' returns true on success, false on error
  '
  ' dependencies:
  '   return code: none
  '   external functions: none     
  '   UI: none
  '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
  Public Function MyDeleteFile(ByVal myFileName As String) As Boolean

    Const defaultLastLineNumber As Integer = 2
    Dim lastLineNumber As Integer = defaultLastLineNumber
    On Error Resume Next
    MyDeleteFile = False

    If My.Computer.FileSystem.FileExists(myFileName) = True Then

      lastLineNumber = 4
      My.Computer.FileSystem.DeleteFile(myFileName)

      lastLineNumber = 6
      Err.Clear()

      'check whether file was deleted successfully
      If My.Computer.FileSystem.FileExists(myFileName) = True Then
        lastLineNumber = 8
        'message the file

        WriteToLog("MyDeleteFile", "Failed to remove " & myFileName)

        ' A file that still exists is logged and then reported through the shared error message
        ' below, and the function returns False.
        GoTo exception
      Else
        lastLineNumber = 10
        MyDeleteFile = True 'file was deleted successfully
      End If
    End If
    Exit Function

exception:

      CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description,
                            MsgBoxStyle.OkOnly, "SaveAsPDFPro.MyDeleteFile")

  End Function

  ''' <summary>
  ''' DateTime.Ticks counts 100-nanosecond intervals, so each name carries its creation moment and
  ''' names created later sort after earlier ones.
  ''' </summary>
  Public Function GetUniqueXMLFileName() As String
    Return "PrinterRequest_" & Convert.ToString(DateTime.Now.Ticks) & ".xml"
  End Function

  ''' <summary>
  ''' Creates a new CLog for each message and writes it under m_section, tagged with the caller's
  ''' module name.
  ''' </summary>
  Public Sub WriteToLog(ByRef moduleName As String, ByRef message As String)

    Dim logger As New CLog

    logger.SaveMessage(m_section, moduleName, message, False)

    logger = Nothing

  End Sub

  ''' <summary>
  ''' Builds the output file name from the rule's rename template. Date tokens go first, then sender
  ''' and recipient tokens, subject and topic, attachment tokens and the Bates number; the whole
  ''' result is then sanitised, trimmed to 251 characters, and given ".pdf" unless native
  ''' attachments are kept. If an error occurs, the message is shown and whatever newFileName last
  ''' held is returned: empty, a formatted date, or the sanitised name.
  ''' </summary>
  Public Function RenameIt(ByVal myRDOEmail As Redemption.RDOMail, ByVal ProcessInfo As CProcessPDF.PassProccesStut, Optional ByVal attachmentName As String = "") As String

    ' rename the file based on user specifications

      Const klineToTrace As Integer = 2
      Dim lastLineNumber As Integer = klineToTrace
      On Error GoTo exception

      Dim RenameKeywords As String
      Dim newString As String
      Dim name As String
      Dim newFileName As String = ""
      Dim RDOAddress As RDOAddressEntry
      Dim newRDORecipients As RDORecipients
      Dim fieldText As String
      Dim i As Integer
      Dim MaxLength As Integer
      ' MaxLength limits the recipient lists and the subject or topic text, not the whole name;
      ' the whole name has its own 251-character cap near the end.
      If ProcessInfo.Rule.PDFFileOptionsRenameTruncateFields Then
        'Yeah we need to trim stuff.... 
        MaxLength = ProcessInfo.Rule.PDFFileOptionsRenameTruncateFieldsCount
      Else
        'No, probably about 250 should work..... we normally only like to trim file name
        MaxLength = 250
      End If

      lastLineNumber = 4
      Dim newDateStr As String
      Dim replacementDate As DateTime
      Dim number As Integer
      ' An attachment uses the attachment template. If that template contains "<append attachment
      ' name>", the email template is put in front of it, so the attachment's name is added after
      ' the email's own name.
      If attachmentName = "" Then
        RenameKeywords = ProcessInfo.Rule.PDFFileOptionsRenameKeywords
      Else
        RenameKeywords = ProcessInfo.Rule.PDFFileOptionsAttachmentsRenameKeywords
        number = RenameKeywords.IndexOf("<append attachment name>", StringComparison.OrdinalIgnoreCase)
        If number <> -1 Then
          RenameKeywords = ProcessInfo.Rule.PDFFileOptionsRenameKeywords & ProcessInfo.Rule.PDFFileOptionsAttachmentsRenameKeywords
        End If
      End If

      WriteToLog("RenameIt", "Rename Keywords: " & RenameKeywords)

      lastLineNumber = 6
      Dim newStringCountDate As Boolean = False
      ' Each pass replaces only the first "<received date...>" token and repeats until none is
      ' left, so several date tokens can each carry their own format. A token without its closing
      ' ">" is left as typed and ends the loop, since there is nothing to replace.
      While newStringCountDate = False
        If RenameKeywords.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
          Dim startingLetterCountDate As Integer = RenameKeywords.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase)
          Dim tempStringCountDate As String = RenameKeywords.Substring(startingLetterCountDate, RenameKeywords.Length - startingLetterCountDate)
          tempStringCountDate = tempStringCountDate.Substring(0, tempStringCountDate.IndexOf(">") + 1)
          If tempStringCountDate = "" Then Exit While
          ' For "<received date;yyyy-MM-dd>" the format is "yyyy-MM-dd". A token with no ";" gives
          ' "", and ToString("") then uses the general date format.
          newDateStr = GetDateTimeFormat(tempStringCountDate)

          replacementDate = myRDOEmail.ReceivedTime

          WriteToLog("RenameIt", "Replacement Date: " & replacementDate.ToString(newDateStr))

          ' Outlook reports an unset date as year 4501, so a message that was never received falls
          ' back to its sent time.
          If replacementDate.Year = 4501 Then
            replacementDate = myRDOEmail.SentOn
            WriteToLog("RenameIt", "New Replacement Date: " & replacementDate.ToString(newDateStr))
          End If

          ' Date separators "/" and ":" are replaced because they cannot appear in a file name.
          ' For example, the "HH:mm" format producing "14:05" ends up as "14-05".
          newFileName = replacementDate.ToString(newDateStr)
          newFileName = Replace(newFileName, "/", "-")
          newFileName = Replace(newFileName, ":", "-")
          ' Start is 1 and Count is omitted, so every identical token is replaced
          ' case-insensitively in this pass; a token with a different format remains for the next
          ' pass.
          RenameKeywords = Replace(RenameKeywords, tempStringCountDate, newFileName, 1, , vbTextCompare)

        Else
          newStringCountDate = True
        End If
      End While

      lastLineNumber = 8
      newStringCountDate = False
      While newStringCountDate = False
        If RenameKeywords.IndexOf("<client submit date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
          Dim startingLetterCountDate As Integer = RenameKeywords.IndexOf("<client submit date", StringComparison.InvariantCultureIgnoreCase)
          Dim tempStringCountDate As String = RenameKeywords.Substring(startingLetterCountDate, RenameKeywords.Length - startingLetterCountDate)
          tempStringCountDate = tempStringCountDate.Substring(0, tempStringCountDate.IndexOf(">") + 1)
          If tempStringCountDate = "" Then Exit While
          newDateStr = GetDateTimeFormat(tempStringCountDate)

          ' For the client submit date the sent time is used first, with the creation time as the
          ' fallback when it is unset.
          replacementDate = myRDOEmail.SentOn

          WriteToLog("RenameIt", "Replacement Date: " & replacementDate.ToString(newDateStr))

          If replacementDate.Year = 4501 Then
            replacementDate = myRDOEmail.CreationTime
            WriteToLog("RenameIt", "New Replacement Date: " & replacementDate.ToString(newDateStr))
          End If

          newFileName = replacementDate.ToString(newDateStr)
          newFileName = Replace(newFileName, "/", "-")
          newFileName = Replace(newFileName, ":", "-")
          RenameKeywords = Replace(RenameKeywords, tempStringCountDate, newFileName, 1, , vbTextCompare)

        Else
          newStringCountDate = True
        End If
      End While

      lastLineNumber = 10
      newStringCountDate = False
      While newStringCountDate = False
        If RenameKeywords.IndexOf("<today date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
          Dim startingLetterCountDate As Integer = RenameKeywords.IndexOf("<today date", StringComparison.InvariantCultureIgnoreCase)
          Dim tempStringCountDate As String = RenameKeywords.Substring(startingLetterCountDate, RenameKeywords.Length - startingLetterCountDate)
          tempStringCountDate = tempStringCountDate.Substring(0, tempStringCountDate.IndexOf(">") + 1)
          If tempStringCountDate = "" Then Exit While
          newDateStr = GetDateTimeFormat(tempStringCountDate)

          ' The "today" tokens use the local clock at the moment the name is built, so items
          ' processed across midnight can get different values.
          replacementDate = Date.Now

          WriteToLog("RenameIt", "Replacement Date: " & replacementDate.ToString(newDateStr))

          newFileName = replacementDate.ToString(newDateStr)
          newFileName = Replace(newFileName, "/", "-")
          newFileName = Replace(newFileName, ":", "-")
          RenameKeywords = Replace(RenameKeywords, tempStringCountDate, newFileName, 1, , vbTextCompare)

        Else
          newStringCountDate = True
        End If
      End While

      lastLineNumber = 12
      'store file path
      If InStr(1, RenameKeywords, "<sender name>", vbTextCompare) Then
        newString = myRDOEmail.SenderName()

        WriteToLog("RenameIt", "Sender Name: " & newString)

        RenameKeywords = Replace(RenameKeywords, "<sender name>", newString, 1, , vbTextCompare)
      End If

      If InStr(1, RenameKeywords, "<sender address>", vbTextCompare) Then
        ' Uses the sender entry's SMTP address when there is one, and otherwise the raw
        ' SenderEmailAddress.
        If IsNothing(myRDOEmail.Sender) = False Then
          RDOAddress = myRDOEmail.Sender
          newString = RDOAddress.SMTPAddress
          RDOAddress = Nothing
        Else
          newString = myRDOEmail.SenderEmailAddress
        End If

        WriteToLog("RenameIt", "Sender Address: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<sender address>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 14
      If InStr(1, RenameKeywords, "<to name>", vbTextCompare) Then
        newString = ""
        If myRDOEmail.To <> "" Then
          newString = myRDOEmail.To

          Dim sArray() As String
          ' Names are appended while the current length plus the next name stays under MaxLength;
          ' the first name is always kept. With MaxLength 20, "Ann Lee; Bob Stone; Carol Ray"
          ' gives "Ann Lee" (7), then 7+9=16 gives "Ann Lee; Bob Stone" (18), then 18+9=27 stops.
          sArray = newString.Split(New String() {"; "}, StringSplitOptions.RemoveEmptyEntries)
          newString = ""
          For i = 0 To sArray.GetLength(0) - 1
            If newString.Length = 0 Then
              newString = sArray(i)
            ElseIf (newString.Length + sArray(i).Length) < MaxLength Then
              newString = newString & "; " & sArray(i)
            Else
              Exit For
            End If

          Next

        End If

        WriteToLog("RenameIt", "To Name: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<to name>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 16
      If InStr(1, RenameKeywords, "<to address>", vbTextCompare) Then
        newString = ""
        If myRDOEmail.To <> "" Then
          ' Addresses come from the whole Recipients collection, which is 1-based and holds every
          ' recipient, not just the names in the To text; the same MaxLength rule applies.
          newRDORecipients = myRDOEmail.Recipients
          For i = 1 To newRDORecipients.Count
            If newString.Length = 0 Then
              newString = newRDORecipients.Item(i).SMTPAddress
            Else
              Dim holderString As String
              holderString = newRDORecipients.Item(i).SMTPAddress
              If (newString.Length + holderString.Length) < MaxLength Then
                newString = newString & "; " & holderString
              Else
                Exit For
              End If

            End If
          Next
        End If

        WriteToLog("RenameIt", "To Address: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<to address>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 18
      If InStr(1, RenameKeywords, "<sent on behalf of name>", vbTextCompare) Then
        newString = ""
        ' The on-behalf-of name and address are read only when the To line is non-empty; otherwise
        ' the token becomes empty.
        If myRDOEmail.To <> "" Then
          RDOAddress = myRDOEmail.SentOnBehalfOf
          newString = RDOAddress.Name
          RDOAddress = Nothing
        End If

        WriteToLog("RenameIt", "Sent On Behalf Of Name: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<sent on behalf of name>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 20
      If InStr(1, RenameKeywords, "<sent on behalf of address>", vbTextCompare) Then
        newString = ""
        If myRDOEmail.To <> "" Then
          RDOAddress = myRDOEmail.SentOnBehalfOf
          newString = RDOAddress.SMTPAddress
          RDOAddress = Nothing
        End If

        WriteToLog("RenameIt", "Sent On Behalf Of Address: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<sent on behalf of address>", newString, 1, , vbTextCompare)

      End If

      'get subject
      lastLineNumber = 22
      If InStr(1, RenameKeywords, "<subject>", vbTextCompare) Then
        lastLineNumber = 24
        fieldText = myRDOEmail.Subject()
        lastLineNumber = 26
        ' An empty subject, or one that YSUtil_MakeValidFileName reduces to nothing, becomes a
        ' fixed placeholder. A longer subject is cut to MaxLength - 1 characters, so a limit of 20
        ' leaves 19.
        If fieldText = "" Then
          fieldText = "[no email subject]"
        Else
          lastLineNumber = 28
          fieldText = YSUtil_MakeValidFileName(fieldText)
          If fieldText = "" Then
            fieldText = "[no email subject]"
          End If

          lastLineNumber = 30
          If fieldText.Length > MaxLength Then
            fieldText = fieldText.Substring(0, MaxLength - 1)
          End If
        End If

        WriteToLog("RenameIt", "Subject: " & fieldText)

        RenameKeywords = Replace(RenameKeywords, "<subject>", fieldText, 1, , vbTextCompare)
      End If

      ' Follows the same placeholder and truncation rules as "<subject>", but reads the
      ' conversation topic and writes no log entry.
      If InStr(1, RenameKeywords, "<conversation topic>", vbTextCompare) Then
        lastLineNumber = 16
        fieldText = myRDOEmail.ConversationTopic
        If fieldText = "" Then
          fieldText = "[no email subject]"
        Else
          lastLineNumber = 28
          fieldText = YSUtil_MakeValidFileName(fieldText)
          If fieldText = "" Then
            fieldText = "[no email subject]"
          End If

          lastLineNumber = 30
          If fieldText.Length > MaxLength Then
            fieldText = fieldText.Substring(0, MaxLength - 1)
          End If
        End If
        RenameKeywords = Replace(RenameKeywords, "<conversation topic>", fieldText, 1, , vbTextCompare)
      End If

      lastLineNumber = 32
      If attachmentName <> "" Then

        ' The three attachment tokens are checked only when an attachment name was passed;
        ' otherwise any of them stays in the text as typed.
        number = RenameKeywords.IndexOf("<append attachment name>", StringComparison.OrdinalIgnoreCase)
        If number <> -1 Then
          ' Only the base name is inserted here, so the attachment's extension does not end up in
          ' the middle of the new name.
          fieldText = Path.GetFileNameWithoutExtension(attachmentName)
          name = YSUtil_MakeValidFileName(fieldText)

          WriteToLog("RenameIt", "Replacement attachment save: " & name)

          RenameKeywords = Replace(RenameKeywords, "<append attachment name>", name, 1, , vbTextCompare)
        End If
      End If

      lastLineNumber = 34
      If attachmentName <> "" Then
        number = RenameKeywords.IndexOf("<attachment name no ext>", StringComparison.OrdinalIgnoreCase)
        If number <> -1 Then
          fieldText = Path.GetFileNameWithoutExtension(attachmentName)
          name = YSUtil_MakeValidFileName(fieldText)

          WriteToLog("RenameIt", "Replacement attachment save: " & name)
          RenameKeywords = Replace(RenameKeywords, "<attachment name no ext>", name, 1, , vbTextCompare)
        End If
      End If

      lastLineNumber = 36
      If attachmentName <> "" Then
        number = RenameKeywords.IndexOf("<attachment name>", StringComparison.OrdinalIgnoreCase)
        If number <> -1 Then
          name = YSUtil_MakeValidFileName(attachmentName)

          WriteToLog("RenameIt", "Replacement attachment save: " & name)
          RenameKeywords = Replace(RenameKeywords, "<attachment name>", name, 1, , vbTextCompare)
        End If
      End If

      lastLineNumber = 38
      number = RenameKeywords.IndexOf("<bates number>", StringComparison.OrdinalIgnoreCase)
      If number <> -1 Then
        ' The Bates number is taken as given from ProcessInfo and cleaned only by the whole-name
        ' sanitising below.
        name = ProcessInfo.BatesNumber
        WriteToLog("ShowRenameIt", "bates number: " & name)
        RenameKeywords = Replace(RenameKeywords, "<bates number>", name, 1, , vbTextCompare)
      End If

      lastLineNumber = 40
      newFileName = YSUtil_MakeValidFileName(RenameKeywords)
      ' 251 characters plus ".pdf" totals 255, the usual limit for one file name component. Trim
      ' removes any space left at the cut.
      If newFileName.Length > 251 Then

        WriteToLog("RenameIt", "Trim File Name " & newFileName.Length.ToString)
        newFileName = newFileName.Substring(0, 251).Trim

        WriteToLog("RenameIt", "New File Name Size " & newFileName.Length.ToString)

      End If

      If attachmentName = "" Then
        Return newFileName & ".pdf"
      Else
        ' A kept native attachment gets no extension here; its name is returned exactly as the
        ' template produced it.
        If ProcessInfo.Rule.PDFFileOptionsNativeAttachmentsAlwaysWanted = False Then
          Return newFileName & ".pdf"
        Else
          Return newFileName
        End If
      End If

      exception:

      CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description,
                            MsgBoxResult.Ok, "SaveAsPDFPro.RenameIt")

      Return newFileName

  End Function

  ''' <summary>
  ''' Expands the rule's folder template the same way RenameIt expands the name template, but with
  ''' folder tokens, and then places the result after the rule's save folder or attachment folder.
  ''' If an error occurs, the message is shown and path is returned, which is still "" unless the
  ''' failure came after it was assigned.
  ''' </summary>
  Public Function FoldersFromData(ByVal myRDOEmail As Redemption.RDOMail, Rule As CRule, Attachment As Boolean) As String

    ' build the folder path based on user specifications
      Dim path As String = ""
      Dim name As String
      Dim newFileName As String = ""
      Dim RenameKeywords As String
      Const klineToTrace As Integer = 2
      Dim MaxLength As Integer
      ' Without truncation the limit is 32000, which in practice lets the conversation topic
      ' through at full length.
      If Rule.PDFFileOptionsFolderTruncateFields Then
        'Yeah we need to trim stuff.... 
        MaxLength = Rule.PDFFileOptionsFolderTruncateFieldsCount
      Else
        'No, probably about 32000 should work..... we normally work with full paths
        MaxLength = 32000
      End If
      Dim lastLineNumber As Integer = klineToTrace
      On Error GoTo exception

      RenameKeywords = Rule.PDFFileOptionsFolderKeywords
      name = RenameKeywords

      Dim newString As String
      Dim replacementDate As DateTime
      Dim number As Integer

      WriteToLog("FoldersFromData", "FoldersFromData Keywords: " & RenameKeywords)

      lastLineNumber = 4
      Dim newDateStr As String
      Dim newStringCountDate As Boolean = False
      While newStringCountDate = False
        If RenameKeywords.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
          Dim startingLetterCountDate As Integer = RenameKeywords.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase)
          Dim tempStringCountDate As String = RenameKeywords.Substring(startingLetterCountDate, RenameKeywords.Length - startingLetterCountDate)
          tempStringCountDate = tempStringCountDate.Substring(0, tempStringCountDate.IndexOf(">") + 1)
          If tempStringCountDate = "" Then Exit While
          newDateStr = GetDateTimeFormat(tempStringCountDate)

          replacementDate = myRDOEmail.ReceivedTime

          WriteToLog("FoldersFromData", "Replacement Date: " & replacementDate.ToString(newDateStr))

          If replacementDate.Year = 4501 Then
            replacementDate = myRDOEmail.SentOn
            WriteToLog("FoldersFromData", "New Replacement Date: " & replacementDate.ToString(newDateStr))
          End If

          newFileName = replacementDate.ToString(newDateStr)
          newFileName = Replace(newFileName, "/", "-")
          newFileName = Replace(newFileName, ":", "-")
          RenameKeywords = Replace(RenameKeywords, tempStringCountDate, newFileName, 1, , vbTextCompare)
        Else
          newStringCountDate = True
        End If
      End While

      lastLineNumber = 6
      newStringCountDate = False
      While newStringCountDate = False
        If RenameKeywords.IndexOf("<client submit date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
          Dim startingLetterCountDate As Integer = RenameKeywords.IndexOf("<client submit date", StringComparison.InvariantCultureIgnoreCase)
          Dim tempStringCountDate As String = RenameKeywords.Substring(startingLetterCountDate, RenameKeywords.Length - startingLetterCountDate)
          tempStringCountDate = tempStringCountDate.Substring(0, tempStringCountDate.IndexOf(">") + 1)
          If tempStringCountDate = "" Then Exit While
          newDateStr = GetDateTimeFormat(tempStringCountDate)

          replacementDate = myRDOEmail.SentOn

          WriteToLog("FoldersFromData", "Replacement Date: " & replacementDate.ToString(newDateStr))

          If replacementDate.Year = 4501 Then
            replacementDate = myRDOEmail.CreationTime
            WriteToLog("FoldersFromData", "New Replacement Date: " & replacementDate.ToString(newDateStr))
          End If


          newFileName = replacementDate.ToString(newDateStr)
          newFileName = Replace(newFileName, "/", "-")
          newFileName = Replace(newFileName, ":", "-")
          RenameKeywords = Replace(RenameKeywords, tempStringCountDate, newFileName, 1, , vbTextCompare)
        Else
          newStringCountDate = True
        End If
      End While

      lastLineNumber = 8
      newStringCountDate = False
      While newStringCountDate = False
        If RenameKeywords.IndexOf("<today date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
          Dim startingLetterCountDate As Integer = RenameKeywords.IndexOf("<today date", StringComparison.InvariantCultureIgnoreCase)
          Dim tempStringCountDate As String = RenameKeywords.Substring(startingLetterCountDate, RenameKeywords.Length - startingLetterCountDate)
          tempStringCountDate = tempStringCountDate.Substring(0, tempStringCountDate.IndexOf(">") + 1)
          If tempStringCountDate = "" Then Exit While
          newDateStr = GetDateTimeFormat(tempStringCountDate)

          replacementDate = Date.Now

          WriteToLog("FoldersFromData", "Replacement Date: " & replacementDate.ToString(newDateStr))

          newFileName = replacementDate.ToString(newDateStr)
          newFileName = Replace(newFileName, "/", "-")
          newFileName = Replace(newFileName, ":", "-")
          RenameKeywords = Replace(RenameKeywords, tempStringCountDate, newFileName, 1, , vbTextCompare)
        Else
          newStringCountDate = True
        End If
      End While

      lastLineNumber = 10
      ' For a folder path like "\\Mailbox\Inbox\Sub", IndexOf("\", 3) finds the backslash at index
      ' 9. Taking the part before it gives "\\Mailbox", which MakeValidPath then turns into
      ' "\Mailbox".
      If InStr(1, RenameKeywords, "<mailbox name>", vbTextCompare) Then
        Dim newFolder As RDOFolder
        newFolder = myRDOEmail.Parent
        newString = newFolder.FolderPath

        If newString.StartsWith("\\") Then
          Dim newSlash As Integer
          newSlash = newString.IndexOf("\"c, 3)
          newString = newString.Substring(0, newSlash)
        End If

        newString = MakeValidPath(newString, "-")

        WriteToLog("FoldersFromData", "Mailbox Name: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<mailbox name>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 12
      ' Same split as "<mailbox name>" but keeps the part after the store, so
      ' "\\Mailbox\Inbox\Sub" gives "\Inbox\Sub" and the output mirrors the Outlook folder tree.
      If InStr(1, RenameKeywords, "<mimic outlook folder>", vbTextCompare) Then
        Dim newFolder As RDOFolder
        Dim newFolder2 As RDOFolder2
        newFolder = myRDOEmail.Parent
        newFolder2 = newFolder

        newString = newFolder2.FolderPath

        If newString.StartsWith("\\") Then
          Dim newSlash As Integer
          newSlash = newString.IndexOf("\"c, 3)
          newString = newString.Substring(newSlash)
        End If

        newString = MakeValidPath(newString, "-")

        WriteToLog("FoldersFromData", "Mimic Outlook Folder: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<mimic outlook folder>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 14
      If InStr(1, RenameKeywords, "<conversation topic>", vbTextCompare) Then
        lastLineNumber = 16
        newString = myRDOEmail.ConversationTopic
        newString = YSUtil_MakeValidFileName(newString)
        If newString.Length > MaxLength Then
          newString = newString.Substring(0, MaxLength - 1)
        End If

        WriteToLog("FoldersFromData", "Conversation Topic: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<conversation topic>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 18
      ' Hashing the conversation index gives a fixed 32-character hex folder name for each
      ' conversation, however long the index is.
      If InStr(1, RenameKeywords, "<conversation id MD5 hash>", vbTextCompare) Then
        newString = myRDOEmail.ConversationIndex
        newString = GetMD5FromString(newString)

        WriteToLog("FoldersFromData", "Conversation Topic Hash: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<conversation id MD5 hash>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 20
      ' The raw conversation index is inserted without any sanitising here.
      If InStr(1, RenameKeywords, "<conversation id>", vbTextCompare) Then
        newString = myRDOEmail.ConversationIndex
        WriteToLog("FoldersFromData", "Conversation ID: " & newString)
        RenameKeywords = Replace(RenameKeywords, "<conversation id>", newString, 1, , vbTextCompare)
      End If

      lastLineNumber = 22
      If InStr(1, RenameKeywords, "<prompt for text>", vbTextCompare) Then
        ' m_DialogPromptForText and m_FolderPromptForText are shared by the workers, so only one at a
        ' time may wait, ask or reuse the text. DoEvents keeps messages pumping, and the short sleep
        ' stops the wait from busy-spinning.
        SyncLock PromptForTextLock
        While m_DialogPromptForText IsNot Nothing
          Application.DoEvents()
          Threading.Thread.Sleep(10)
        End While

        ' m_FolderPromptForText means "ask now". After OK, the answer is saved on the rule and the
        ' flag is cleared, so later items reuse the same text without asking again. After Cancel,
        ' this item takes the rule's saved text and the next item asks again.
        If m_FolderPromptForText Then
          m_DialogPromptForText = New frmPromptForText
          If Not m_FrmProgress Is Nothing Then
            'we dont want the message box showing behind the window.... hides it
            m_FrmProgress.TopMost = False
          End If
          ' The dialog opens pre-filled with the text the rule saved last time.
          m_DialogPromptForText.PromptForText = Rule.PDFFileOptionsFolderPromptForText
          ' ShowDialog is modal, so this thread stays here, still holding PromptForTextLock, until
          ' the user closes the dialog.
          m_DialogPromptForText.ShowDialog()

          If m_DialogPromptForText.DialogResult = DialogResult.OK Then
            newString = m_DialogPromptForText.PromptForText
            Rule.PDFFileOptionsFolderPromptForText = newString
            WriteToLog("FoldersFromData", "Prompt For Text: " & newString)
            RenameKeywords = Replace(RenameKeywords, "<prompt for text>", newString, 1, , vbTextCompare)
            m_FolderPromptForText = False
            m_DialogPromptForText = Nothing
          Else
            RenameKeywords = Replace(RenameKeywords, "<prompt for text>", Rule.PDFFileOptionsFolderPromptForText, 1, , vbTextCompare)
            m_DialogPromptForText = Nothing
          End If

          If Not m_FrmProgress Is Nothing Then
            'its been closed, we dont want the message box showing behind the window.... hides it
            m_FrmProgress.TopMost = True
          End If

        Else
          newString = Rule.PDFFileOptionsFolderPromptForText
          WriteToLog("FoldersFromData", "Prompt For Text: " & newString)
          RenameKeywords = Replace(RenameKeywords, "<prompt for text>", newString, 1, , vbTextCompare)
        End If
        End SyncLock

      End If

      WriteToLog("FoldersFromData", "New Path: " & RenameKeywords)

      ' The base folder and the expanded template are joined exactly as they are, so any separator
      ' between them must come from one of the two.
      If Attachment = True Then
        path = Rule.PDFFileOptionsSaveAttachmentsFolder & RenameKeywords
      Else
        path = Rule.PDFFileOptionsSaveFolder & RenameKeywords
      End If

    Return YSUtil_FixPath(path)

    exception:

      CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description,
                            MsgBoxResult.Ok, "SaveAsPDFPro.FoldersFromData")

      Return path

  End Function

  ''' <summary>
  ''' Splits a date token on ";" and drops the closing "&gt;" from the second part, so "&lt;today
  ''' date;yyyyMMdd&gt;" gives "yyyyMMdd". A token without a ";", or with more than one, gives "",
  ''' so a format cannot itself contain ";".
  ''' </summary>
  Private Function GetDateTimeFormat(ByVal SorceText As String) As String

    Dim dateFormat As String = String.Empty
    Dim words() As String = SorceText.Split(New Char() {";"c})

    If words.GetLength(0) = 2 Then
      dateFormat = words(1).Substring(0, words(1).Length - 1)
    Else
      dateFormat = String.Empty
    End If

    Return dateFormat
  End Function


  ''' <summary>
  ''' Hashes the UTF-8 bytes of the text and writes each of the 16 hash bytes as two lowercase hex
  ''' digits, giving 32 characters.
  ''' </summary>
  Private Function GetMD5FromString(ByVal MD5Str As String) As String
    Dim md5Provider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
    Dim md5Hash() As Byte = md5Provider.ComputeHash(Encoding.UTF8.GetBytes(MD5Str))
    Dim builder As StringBuilder = New StringBuilder
    Dim i As Integer

    For i = 0 To md5Hash.Length - 1
      builder.Append(md5Hash(i).ToString("x2"))
    Next i

    Return builder.ToString
  End Function

  ''' <summary>
  ''' Collects the expanded recipient addresses plus the sender's SMTP address, and returns True as
  ''' soon as one of them does not contain Domain. The match is a case-sensitive substring test. It
  ''' returns False when every address matches, and also after an error has been shown.
  ''' </summary>
  Public Function CheckForInvaildDomain(Domain As String, myRDOEmail As Object) As Boolean
    CheckForInvaildDomain = False
    Try
    Dim rdoRecipients As RDORecipients = myRDOEmail.Recipients

    Dim myEmailRecipientsString As List(Of String) = ExpandAllDls(rdoRecipients)

      Dim RDOAddress As RDOAddressEntry
      RDOAddress = myRDOEmail.Sender
      myEmailRecipientsString.Add(RDOAddress.SMTPAddress)
      RDOAddress = Nothing

    Dim i As Integer
    For i = 0 To myEmailRecipientsString.Count - 1
      Dim recipientAddress As String = myEmailRecipientsString(i)
      If recipientAddress.Contains(Domain) Then
        CheckForInvaildDomain = False
      Else
        CheckForInvaildDomain = True
        Exit For
      End If
    Next
    Catch ex As Exception
      YSUtil_MsgBox("Error Reason: " & Err.Description,
                                MsgBoxResult.Ok, "SaveAsPDFPro.CheckForInvaildDomain")
    End Try

  End Function

  ''' <summary>
  ''' Walks the recipients from last to first and keeps only those whose Type is 1. A non-zero
  ''' DisplayType with Members is expanded one level, keeping only members whose DisplayType is 0.
  ''' Any other recipient adds its own address. The list therefore comes out in reverse recipient
  ''' order.
  ''' </summary>
  Public Function ExpandAllDls(ByVal myRecipients As RDORecipients) As List(Of String)
    Dim i As Integer
    Dim j As Integer
    Dim lastLineNumber As Integer
    Dim emailAddresses As New List(Of String)

    Try
      lastLineNumber = 6
      Try
        For i = myRecipients.Count To 1 Step -1
          If myRecipients(i).Type = 1 Then
            lastLineNumber = 8
            If myRecipients(i).AddressEntry.DisplayType <> 0 Then
              lastLineNumber = 10
              If myRecipients(i).AddressEntry.Members IsNot Nothing Then
                lastLineNumber = 12
                For j = 1 To myRecipients(i).AddressEntry.Members.Count
                  lastLineNumber = 14
                  If myRecipients(i).AddressEntry.Members.Item(j).DisplayType = 0 Then
                    lastLineNumber = 16
                    Try
                      ' When reading the SMTP address throws, the entry's plain Address is used in
                      ' its place; the same fallback applies at each address read below.
                      emailAddresses.Add(myRecipients(i).AddressEntry.Members.Item(j).SMTPAddress)
                    Catch ex As Exception
                      emailAddresses.Add(myRecipients(i).AddressEntry.Members.Item(j).Address)
                    End Try
                    lastLineNumber = 18
                    WriteToLog("ExpandAllDls", "Email Address " & myRecipients(i).AddressEntry.Members.Item(j).Name)
                  End If
                Next
                lastLineNumber = 24
                WriteToLog("ExpandAllDls", "Email Contact Group Deleted " & myRecipients(i).Name)
                lastLineNumber = 30
              Else
                Try
                  emailAddresses.Add(myRecipients(i).AddressEntry.SMTPAddress)
                Catch ex As Exception
                  emailAddresses.Add(myRecipients(i).AddressEntry.Address)
                End Try
              End If
            Else
              Try
                emailAddresses.Add(myRecipients(i).AddressEntry.SMTPAddress)
              Catch ex As Exception
                emailAddresses.Add(myRecipients(i).AddressEntry.Address)
              End Try
            End If
          End If
        Next
      Catch ex As Exception
        ' An error ends the loop early, and the addresses gathered so far are still returned. Here
        ' i names the recipient that failed; the log call is guarded because reading that
        ' recipient's name may fail again.
        Try
          WriteToLog("ExpandAllDls", "Email Contact Group Deleted " & myRecipients(i).Name)
        Catch logEx As Exception
        End Try
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description,
                      MsgBoxResult.Ok, "SaveAsPDFPro.ExpandAllDls")
      End Try
      lastLineNumber = 32
    Catch ex As Exception
      YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description,
                    MsgBoxResult.Ok, "SaveAsPDFPro.ExpandAllDls")
    End Try

    Return emailAddresses
  End Function

End Module
End Namespace
