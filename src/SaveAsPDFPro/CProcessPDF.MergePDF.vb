' Helpers for CProcessPDF that decide whether an Outlook or RDO item should be handled, and that
' build PDFs from pieces. IsItSignedOrEncrypted and MyAllowedMessageClass filter items by message
' class, MAPI message flags and a user-configured forms list. The merge helpers use the Gnostice
' libraries to combine an email PDF with attachment PDFs or with a running monolithic file, taking
' compression, version and file options from ProcessInfo.Rule. The header helpers rewrite an HTML
' file in place, and OpenWord starts Word into ProcessInfo.WordApp with retries. Most functions
' trap errors with On Error GoTo, show a message box and return a fixed fallback result.
Imports C1.C1Zip.C1ZipFile
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports ElnetoInterfaceEngine.CInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word
Imports System.Threading
Imports ElnetoShared
Imports Gnostice
Imports Gnostice.Core
Imports Gnostice.Core.DOM
Imports Gnostice.PDFOne
Imports Gnostice.Documents
Imports Gnostice.Documents.PDF
Imports Gnostice.Converter


Namespace SaveAsPDFPro
Partial Public Class CProcessPDF

    ''' <summary>
    ''' Decides in two stages. First it compares the lowercased message class against four signed or
    ''' secure classes. If none matches, MailItem and PostItem items fall back to the
    ''' PR_MESSAGE_FLAGS property. RDO items always get the flag check, even after a class match, so
    ''' for them the flag result replaces the class result.
    ''' </summary>
    Private Function IsItSignedOrEncrypted(ByVal olEmail As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim ReturnValue As Boolean = False
        Dim LocalMessageClass As String = olEmail.MessageClass
        ' Lowercasing makes the Select Case insensitive to case. For example, "IPM.Note.SMIME"
        ' becomes "ipm.note.smime" and matches.
        LocalMessageClass = LocalMessageClass.ToLower
        Select Case LocalMessageClass
            Case "ipm.note.smime.multipartsigned"
                ReturnValue = True
            Case "ipm.note.secure.sign"
                ReturnValue = True
            Case "ipm.note.secure"
                ReturnValue = True  ' this case seems spurious use of the message class but will be in use
            Case "ipm.note.smime"
                ReturnValue = True  ' This also seems spurious but with Auto Signing this is apt to be used.
            Case Else
                ReturnValue = False
        End Select
        WriteToLog("SignedOrEncrypted", "Process #" & ProcessInfo.ProcessNumber & " MessageClass: " & LocalMessageClass & "; Signed: " & ReturnValue)
        ' Items that are neither MailItem, PostItem nor an RDO type keep the result from the
        ' message class alone.
        If CYSUtil.OutlookTypeName(olEmail) = "MailItem" Or CYSUtil.OutlookTypeName(olEmail) = "PostItem" Then
            If ReturnValue = False Then
                Dim olAccess As Outlook.PropertyAccessor = olEmail.PropertyAccessor
                Const PR_MESSAGE_FLAGS As String = "http://schemas.microsoft.com/mapi/proptag/0x6E010003"


                ' Only bit value 2 decides the result; bit value 1 is logged as encrypted and
                ' nothing more. For example, flags 3 give True, while flags 1 log "Encrypted:
                ' True" but return False.
                Dim nFlags As Long = olAccess.GetProperty(PR_MESSAGE_FLAGS)
                WriteToLog("IsItSigned", "Process #" & ProcessInfo.ProcessNumber & " Original flag value is: " & nFlags.ToString)


                If (nFlags And 1) <> 0 Then
                    WriteToLog("IsItSigned", "Process #" & ProcessInfo.ProcessNumber & " Encrypted: True")
                End If
                If (nFlags And 2) <> 0 Then
                    WriteToLog("IsItSigned", "Process #" & ProcessInfo.ProcessNumber & " Signed: True")
                    ReturnValue = True
                Else
                    WriteToLog("IsItSigned", "Process #" & ProcessInfo.ProcessNumber & " Signed: False")
                    ReturnValue = False
                End If
                ' The PropertyAccessor is a separate COM object, so it is released explicitly here
                ' rather than left for the garbage collector.
                CYSUtil.YSUtil_DestroyComObject(olAccess)
                olAccess = Nothing
            End If
        ElseIf CYSUtil.OutlookTypeName(olEmail).StartsWith("RDO") Then
            Const PR_MESSAGE_FLAGS As String = "http://schemas.microsoft.com/mapi/proptag/0x6E010003"
            ' RDO items expose the same MAPI property through Fields, indexed by the same proptag
            ' string used by the Outlook branch.
            Dim nFlags As Long = olEmail.Fields(PR_MESSAGE_FLAGS)
            WriteToLog("IsItSignedRDO", "Process #" & ProcessInfo.ProcessNumber & " Original flag value is: " & nFlags.ToString)


            If (nFlags And 1) <> 0 Then
                WriteToLog("IsItSignedRDO", "Process #" & ProcessInfo.ProcessNumber & " Encrypted: True")
            End If
            If (nFlags And 2) <> 0 Then
                WriteToLog("IsItSignedRDO", "Process #" & ProcessInfo.ProcessNumber & " Signed: True")
                ReturnValue = True
            Else
                WriteToLog("IsItSignedRDO", "Process #" & ProcessInfo.ProcessNumber & " Signed: False")
                ReturnValue = False
            End If
        End If
        Return ReturnValue
ErrorHandler:
        ' Any error reports to the user and treats the item as not signed.
        CYSUtil.YSUtil_MsgBox("Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.IsItSignedOrEncrypted")
        Return False
    End Function

    ''' <summary>
    ''' Returns False when the class is listed in the "FormsList" setting, which is read with
    ''' GetSetting under the app title and a "SaveAsPDFPro" section. Entries are split on "; ". A
    ''' class is blocked if it equals an entry ignoring case, or, for "IPM.Note." classes, if its
    ''' suffix does. For example, with list "Invoice; Report", the class "IPM.Note.Report" yields
    ''' "Report" and is blocked. An empty setting allows everything.
    ''' </summary>
    Private Function MyAllowedMessageClass(ByVal messageClassName As String) As Boolean
        On Error GoTo ErrorHandler
        Dim ReturnValue As Boolean = True

        Dim TheForms As String = GetSetting(CYSUtil.YSUtil_GetAppTitle, "SaveAsPDFPro", "FormsList", "")
        Dim cMessageClasses As CKeywords
        Dim i As Integer
        Dim T As String
        Dim T2 As String
        If TheForms <> "" Then
            cMessageClasses = New CKeywords
            cMessageClasses.KeywordListDelimiter = "; "
            cMessageClasses.KeywordList = TheForms
            For i = 0 To cMessageClasses.PhraseCount - 1
                T = cMessageClasses.PhraseItem(i)
                WriteToLog("AllowedMessageClass", "Process #" & ProcessInfo.ProcessNumber & " Checking " & messageClassName & " vs " & T)
                If messageClassName.Equals(T, StringComparison.CurrentCultureIgnoreCase) Then Return False
                ' StartsWith and Replace here are case-sensitive. So "ipm.note.report" is compared
                ' only in full and never has its prefix stripped.
                If messageClassName.StartsWith("IPM.Note.") Then
                    T2 = messageClassName.Replace("IPM.Note.", "")
                    WriteToLog("AllowedMessageClass", "Process #" & ProcessInfo.ProcessNumber & " Checking " & T2 & " vs " & T)
                    If T2.Equals(T, StringComparison.CurrentCultureIgnoreCase) Then Return False
                End If
            Next
        End If


        Return ReturnValue
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.AllowedMessageClass")
        ' On error the class counts as allowed, which is the opposite fallback from
        ' IsItSignedOrEncrypted.
        Return True
    End Function

    ''' <summary>
    ''' Uses DocumentConverter to join every file in the list into one PDF. The output name and
    ''' folder come from monolithicFileName, and the extension is forced to "pdf". For example,
    ''' "C:\Out\All.pdf" splits into folder "C:\Out" and base name "All", giving "C:\Out\All.pdf". A
    ''' Nothing or empty list is only logged and returns False without any message box.
    ''' </summary>
    Public Function CreateMonolithicPDF(ByVal monolithicFileName As String, ByVal myListOfPDFs As List(Of String)) As Boolean
        On Error GoTo ErrorHandler

        ' LocalLineNumber records how far execution got, so the error handler can report the step
        ' that failed.
        Dim LocalLineNumber As Integer = 2
        Dim ReturnValue As Boolean = False
        If myListOfPDFs Is Nothing Then
            WriteToLog("CreateMonolithicPDF", "Process #" & ProcessInfo.ProcessNumber & " The list of files to convert is Nothing")
        Else
            If myListOfPDFs.Count = 0 Then
                WriteToLog("CreateMonolithicPDF", "Process #" & ProcessInfo.ProcessNumber & " The list of files to convert is empty")
            Else
                LocalLineNumber = 4
                LocalLineNumber = 8
                Dim converter As New DocumentConverter
                LocalLineNumber = 10
                Dim settings As New ConverterSettings()
                settings.PageRange = PageRange.All
                LocalLineNumber = 12
                Dim AppendWanted As Boolean = True

                Dim encoderSettings As PDFEncoderSettings = New PDFEncoderSettings()


                ' Portfolio creation is turned off so the inputs become pages of one ordinary PDF
                ' rather than files packaged into a portfolio.
                encoderSettings.PDFPortfolioSettings.PortfolioCreationMode = PortfolioCreationMode.Never
                Dim converterMode As ConversionMode = ConversionMode.ConvertToSingleFile
                LocalLineNumber = 16
                Dim ExtensionName As String = "pdf"
                Dim myDirectoryName As String = IO.Path.GetDirectoryName(monolithicFileName)
                ' A bare file name with no folder part is placed in the rule's PDF save folder.
                If myDirectoryName = "" Then myDirectoryName = ProcessInfo.Rule.PDFFileOptionsSaveFolder
                Dim FileNameWithoutExtention As String = System.IO.Path.GetFileNameWithoutExtension(monolithicFileName)
                LocalLineNumber = 18
                WriteToLog("CreateMonolithicPDF", "Process #" & ProcessInfo.ProcessNumber & " Monolithic File Name: " & monolithicFileName)
                WriteToLog("CreateMonolithicPDF", "Process #" & ProcessInfo.ProcessNumber & " Append Wanted: " & AppendWanted)


                LocalLineNumber = 20
                converter.ConvertToFile(myListOfPDFs, _
                        ExtensionName, myDirectoryName, _
                        FileNameWithoutExtention, converterMode, encoderSettings, _
                        settings, "")
                ReturnValue = True
                If Err.Number = 0 Then
                    Dim fileRun As String = Path.Combine(myDirectoryName, FileNameWithoutExtention) & "." & ExtensionName
                    WriteToLog("CreateMonolithicPDF", "Process #" & ProcessInfo.ProcessNumber & " Successfully created " & fileRun)
                End If
            End If
        End If
        Return ReturnValue
ErrorHandler:
        ' The error is both logged and shown. Err.LastDllError is appended to the message text.
        WriteToLog("CreateMonolithicPDF", "Process #" & ProcessInfo.ProcessNumber & " Error: occured at line " & LocalLineNumber & " " & Err.Description & "(" & Err.LastDllError & ")")
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & LocalLineNumber & " Process #" & ProcessInfo.ProcessNumber & ". Reason: " & Err.Description & "(" & Err.LastDllError & ")", MsgBoxStyle.OkOnly, "SaveAsPDFPro.CreateMonolithicPDF")
        Return False
    End Function


    ''' <summary>
    ''' Needs the exact marker with CRLF line endings. A file that uses only LF before
    ''' "&lt;/head&gt;" is reported as not containing it.
    ''' </summary>
    Private Function FileContainsCommentedOutHeader(ByVal path As String) As Boolean
        Dim fileText As String = File.ReadAllText(path)
        Dim Commented As String = "<![endif]--><!--[if !mso]><!-->" & vbCrLf & "</head>" & vbCrLf
        Return fileText.Contains(Commented)

    End Function


    ''' <summary>
    ''' Removes two conditional-comment fragments around the HTML header: the one just before
    ''' "&lt;/head&gt;" and the "&lt;!--&lt;![endif]--&gt;" after the "header end" comment. Each
    ''' fragment must match exactly, including CRLFs, or it is left in place. The file is deleted
    ''' and then rewritten with the edited text.
    ''' </summary>
    Private Sub RemoveCommentedOutOnHeader(ByVal path)
        Dim FilesRead As String
        FilesRead = My.Computer.FileSystem.ReadAllText(path)
        Dim Comment1 As String = "<![endif]--><!--[if !mso]><!-->" & vbCrLf & "</head>" & vbCrLf
        Dim Comment2 As String = "<!-- header end -->" + vbCrLf + vbCrLf + "<!--<![endif]-->" & vbCrLf

        FilesRead = FilesRead.Replace(Comment1, "</head>" & vbCrLf)
        FilesRead = FilesRead.Replace(Comment2, "<!-- header end -->" + vbCrLf + vbCrLf)
        My.Computer.FileSystem.DeleteFile(path)
        My.Computer.FileSystem.WriteAllText(path, FilesRead, False)

    End Sub
    ''' <summary>
    ''' Merges the email PDF with an attachment PDF, and the result always ends up at pdfFileName.
    ''' With "before", the email comes first: a copy of it gets the attachment merged onto its end,
    ''' and that copy is then copied over pdfFileName. Any other position loads the attachment and
    ''' merges the email after it, saving in place. The compressionLevel and pdfVersion arguments
    ''' are overwritten from ProcessInfo.Rule before use.
    ''' </summary>
    Private Function SaveEmailWithAttachment(ByVal myPDFEmailFilePath As String, ByVal pdfFileName As String, ByVal includeEmailPosition As String, ByVal compressionLevel As String, ByVal pdfVersion As String) As Boolean
        On Error GoTo ErrorHandler
        Dim ReturnValue As Boolean = False



        Dim LineNumber As Integer = 300

        Dim mypdf As New Gnostice.PDFOne.PDFDocument("YOUR-PDFONE-LICENSE-KEY")

        Dim ctrpdfMyfileList As New ArrayList
        'List of pdfFiles to be merged

        If includeEmailPosition = "before" Then

            WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Loading (before): " & myPDFEmailFilePath)
            WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Merging (before): " & pdfFileName)

            LineNumber = 310
            ' The email PDF is duplicated to a temp name by appending "before.PDF" to the full
            ' path, for example "mail.pdf" becomes "mail.pdfbefore.PDF". The merged result is
            ' written into that temp file and copied onward later, which leaves the email PDF
            ' itself unchanged.
            My.Computer.FileSystem.CopyFile(myPDFEmailFilePath, myPDFEmailFilePath & "before.PDF", True)


            mypdf.Load(myPDFEmailFilePath & "before.PDF")

            LineNumber = 320

            ctrpdfMyfileList.Add(pdfFileName)

            LineNumber = 330

            mypdf.Merge(ctrpdfMyfileList)
        Else

            WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Loading (after): " & pdfFileName)
            WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Merging (after): " & myPDFEmailFilePath)

            LineNumber = 340
            mypdf.Load(pdfFileName)


            LineNumber = 350
            ctrpdfMyfileList.Add(myPDFEmailFilePath)


            LineNumber = 360

            mypdf.Merge(ctrpdfMyfileList)

        End If


        LineNumber = 370
        compressionLevel = ProcessInfo.Rule.EmailSettingsCompressionLevel


        ' Only the four exact strings change compression. "Default" or any unrecognised value
        ' leaves the library's own setting.
        If compressionLevel <> "Default" Then

            If compressionLevel = "Best" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Best
            ElseIf compressionLevel = "Normal" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Normal

            ElseIf compressionLevel = "Low" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Low

            ElseIf compressionLevel = "Lowest" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Lowest
            End If

        End If

        LineNumber = 380
        pdfVersion = ProcessInfo.Rule.EmailSettingsPDFVersion

        ' Only "v1.4", "v1.5" and "v1.6" set a version. Anything else keeps the library default.
        If pdfVersion <> "Default" Then

            If pdfVersion = "v1.4" Then
                mypdf.Version = Gnostice.PDFOne.PDFVersion.v1_4

            ElseIf pdfVersion = "v1.5" Then
                mypdf.Version = Gnostice.PDFOne.PDFVersion.v1_5

            ElseIf pdfVersion = "v1.6" Then
                mypdf.Version = Gnostice.PDFOne.PDFVersion.v1_6

            End If

        End If

        ' Both branches save the same way; they differ only in the progress value reported if
        ' saving fails.
        If includeEmailPosition = "before" Then
            LineNumber = 390
            mypdf.Save()
        Else
            LineNumber = 394
            mypdf.Save()
        End If

        LineNumber = 400
        WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Successfully saved attachment with email as PDF: " & pdfFileName)


        LineNumber = 410
        ' The document is closed and disposed before the temp file is copied, so it no longer
        ' holds the file being read.
        mypdf.Close()


        mypdf.Dispose()
        mypdf = Nothing
        ReturnValue = True
        If includeEmailPosition = "before" Then
            LineNumber = 420
            ' Overwrites the attachment PDF with the merged file whose email pages come first,
            ' then removes the temp copy.
            My.Computer.FileSystem.CopyFile(myPDFEmailFilePath & "before.PDF", pdfFileName, True)
            SaveAsPDFShared.GlobalShared.MyDeleteFile(myPDFEmailFilePath & "before.PDF")
        End If
        Return True
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineNumber & " Process #" & ProcessInfo.ProcessNumber & " .  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveEmailWithAttachment")
        ' mypdf is set to Nothing after a normal dispose, so this cleanup runs only for failures
        ' before that point. ReturnValue is True once disposal has finished, so a failure in the
        ' final copy or delete still returns True.
        If mypdf IsNot Nothing Then
            mypdf.Close()
            mypdf.Dispose()
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Embeds the raw attachment as a file attachment inside a copy of the email PDF, rather than
    ''' merging pages. The result is then copied to the email path with "Att.PDF" appended, and the
    ''' temp copy is deleted. The email PDF at the original path is never modified. An error always
    ''' returns False, because ReturnValue is never set True.
    ''' </summary>
    Private Function SaveEmailWithRawAttachment(ByVal myPDFEmailFilePath As String, ByVal rawAttachmentName As String) As Boolean
        On Error GoTo ErrorHandler
        Dim ReturnValue As Boolean = False
        Dim LineNumber As Integer = 300
        Dim mypdf As New Gnostice.PDFOne.PDFDocument("YOUR-PDFONE-LICENSE-KEY")
        Dim ctrpdfMyfileList As New ArrayList
        WriteToLog("SaveEmailWithRawAttachment", "Process #" & ProcessInfo.ProcessNumber & " Loading: " & myPDFEmailFilePath)
        WriteToLog("SaveEmailWithRawAttachment", "Process #" & ProcessInfo.ProcessNumber & " Adding: " & rawAttachmentName)
        LineNumber = 310
        My.Computer.FileSystem.CopyFile(myPDFEmailFilePath, myPDFEmailFilePath & "before.PDF", True)
        mypdf.Load(myPDFEmailFilePath & "before.PDF")
        LineNumber = 320
        mypdf.AttachDocument(rawAttachmentName)

        LineNumber = 370
        Dim compressionLevel As String = ProcessInfo.Rule.EmailSettingsCompressionLevel


        If compressionLevel <> "Default" Then

            If compressionLevel = "Best" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Best
            ElseIf compressionLevel = "Normal" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Normal

            ElseIf compressionLevel = "Low" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Low

            ElseIf compressionLevel = "Lowest" Then
                mypdf.CompressionLevel = PDFCompressionLevel.Lowest
            End If

        End If

        LineNumber = 380
        Dim pdfVersion As String = ProcessInfo.Rule.EmailSettingsPDFVersion

        If pdfVersion <> "Default" Then

            If pdfVersion = "v1.4" Then
                mypdf.Version = Gnostice.PDFOne.PDFVersion.v1_4

            ElseIf pdfVersion = "v1.5" Then
                mypdf.Version = Gnostice.PDFOne.PDFVersion.v1_5

            ElseIf pdfVersion = "v1.6" Then
                mypdf.Version = Gnostice.PDFOne.PDFVersion.v1_6

            End If

        End If
        LineNumber = 390

        ' Save with no path writes back to the loaded temp copy, which is why that temp file is
        ' what gets copied to the "Att.PDF" name afterwards.
        mypdf.Save()
        mypdf.Close()
        mypdf.Dispose()
        mypdf = Nothing
        LineNumber = 420
        My.Computer.FileSystem.CopyFile(myPDFEmailFilePath & "before.PDF", myPDFEmailFilePath & "Att.PDF", True)
        SaveAsPDFShared.GlobalShared.MyDeleteFile(myPDFEmailFilePath & "before.PDF")
        Return True
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineNumber & " Process #" & ProcessInfo.ProcessNumber & " .  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveEmailWithRawAttachment")
        If mypdf IsNot Nothing Then
            mypdf.Close()
            mypdf.Dispose()
        End If
        Return ReturnValue
    End Function


    'Create the monolithic file
    Private Function GenerateMonolithicFile(ByVal myPDFEmailFilePath As String) As Boolean
        ' Grows the monolithic file named in the rule, one email PDF per call. If the file exists,
        ' the email PDF is merged onto its end and saved in place. Otherwise the folder is created
        ' and the email PDF is copied in as the first content. For example, the first call copies
        ' "a.pdf" to create the file, and the second appends "b.pdf" after it. An error returns
        ' False.
        On Error GoTo ErrorHandler

        Dim ReturnValue As Boolean = False
        Dim LineNumber As Integer = 2
        Dim monolithicFilePath As String

        monolithicFilePath = ProcessInfo.Rule.PDFFileOptionsMonolithicFileName

        LineNumber = 4
        If File.Exists(monolithicFilePath) Then
            LineNumber = 6
            Dim mypdf As New Gnostice.PDFOne.PDFDocument("YOUR-PDFONE-LICENSE-KEY")
            LineNumber = 8
            mypdf.Load(monolithicFilePath)
            LineNumber = 10
            Dim ctrpdfMyfileList As New ArrayList
            ctrpdfMyfileList.Add(myPDFEmailFilePath)

            LineNumber = 12
            mypdf.Merge(ctrpdfMyfileList)
            LineNumber = 14
            mypdf.Save()
            LineNumber = 16
            mypdf.Close()
            LineNumber = 18
            mypdf.Dispose()
            mypdf = Nothing
        Else
            LineNumber = 20
            My.Computer.FileSystem.CreateDirectory(System.IO.Path.GetDirectoryName(monolithicFilePath))
            ' Overwrite is False, but the File.Exists check above means the target is absent when
            ' this branch runs.
            File.Copy(myPDFEmailFilePath, monolithicFilePath, False)
            WriteToLog("GenerateMonothicFile", "Process #" & ProcessInfo.ProcessNumber & " Created initial file " & monolithicFilePath & " with " & myPDFEmailFilePath)
        End If

        Return True

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineNumber & " Process #" & ProcessInfo.ProcessNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.GenerateMonolithicFile")
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Starts Word with up to 20 attempts. "RPC server unavailable" and "application busy" errors
    ''' wait about a second and retry quietly. Any other error shows a message box and ends the
    ''' attempts. The worst case is roughly 20 seconds of waiting.
    ''' </summary>
    Private Function OpenWord() As Boolean
        Dim LineNumber As Integer
        Dim TryCount As Integer = 0
        Dim mErrorMessage As String = String.Empty

        OpenWord = False
        LineNumber = 10

        ' The loop ends after one success, 20 retryable failures, or the first error of any other
        ' kind.
        Do While Not OpenWord And TryCount < 20

            Try

                ' Each attempt creates a new Word instance and stores it in ProcessInfo.WordApp
                ' for later use by the caller.
                ProcessInfo.WordApp = New Word.Application
                LineNumber = 20
                Try
                    ' Macros, alerts, backups, autosave and live spelling and grammar checks are
                    ' all turned off for this automated instance. A failure while setting them is
                    ' shown to the user, but the start still counts as a success.
                    ProcessInfo.WordApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
                    LineNumber = 22
                    ProcessInfo.WordApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
                    ProcessInfo.WordApp.Options.CreateBackup = False
                    ProcessInfo.WordApp.Options.SaveInterval = 0
                    ProcessInfo.WordApp.Options.CheckSpellingAsYouType = False
                    ProcessInfo.WordApp.Options.CheckGrammarAsYouType = False
                    ProcessInfo.WordApp.Options.CheckGrammarWithSpelling = False

                Catch ex As Exception
                    CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineNumber & " Process #" & ProcessInfo.ProcessNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")
                End Try
                OpenWord = True
            Catch ex As Exception
                ' Retry decisions depend on the text of the exception message, so a message in
                ' another wording or language falls into the non-retry branch.
                If ex.Message.Contains("The RPC server is unavailable") Or ex.Message.Contains("The message filter indicated that the application is busy") Then
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    GC.Collect(GC.MaxGeneration)
                    mErrorMessage = ex.Message
                Else
                    CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineNumber & " Process #" & ProcessInfo.ProcessNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")
                    Exit Do
                End If
                ' Only retryable errors reach this increment, because the other branch leaves the
                ' loop first.
                TryCount += 1
            End Try
        Loop


        ' The Length is used as a Boolean, so any stored message counts as True. The stored
        ' message is also shown when an earlier retryable error was followed by a different error.
        ' In that case the user sees two message boxes.
        If Not OpenWord And mErrorMessage.Length Then
            CYSUtil.YSUtil_MsgBox("Error occurred at line " & LineNumber & " Process #" & ProcessInfo.ProcessNumber & ".  Reason: " & mErrorMessage, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")
        End If

        Return OpenWord
    End Function

End Class
End Namespace
