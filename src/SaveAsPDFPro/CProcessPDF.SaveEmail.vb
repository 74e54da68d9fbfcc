Imports System.IO
Imports System.Drawing.Imaging
Imports Redemption
Imports ElnetoShared.CYSUtil
Imports SaveAsPDFPro.SaveAsPDFShared.GlobalShared
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Word = Microsoft.Office.Interop.Word

Namespace SaveAsPDFPro
Partial Public Class CProcessPDF

    ''' <summary>
    ''' Saves the email as PDF as the rule asks and returns the PDF's full path, or "" on failure
    ''' with ProcessInfo.ErrorText set.
    ''' </summary>
    Public Function SaveEmailAsPDF(ByVal myRDOEmail As RDOMail) As String
        ' Any failure goes to PROC_ERR, including the Err.Raise below. That path records
        ' ErrorText, reports progress 0, closes Word and returns "" instead of a path.
        On Error GoTo PROC_ERR
        ' x records the last step reached, so the error message can report where processing
        ' stopped.
        Dim x As Integer = 10
        Dim myRule As SaveAsPDFShared.CRule = ProcessInfo.Rule
        Dim myPDF, myName, myFolder, myAtt, myOrig As String
        Dim i, k, n As Integer

        ' Each email starts with fresh lists. The attachment steps below read them, and the
        ' cleanup at the end deletes every file they list.
        ProcessInfo.ListOfAttachments = New ArrayList
        ProcessInfo.ListOfOriginalAttachments = New ArrayList
        ProcessInfo.ListOfFailedAttachments = New ArrayList
        ProcessInfo.ListOfOriginalFailedAttachments = New ArrayList
        ListOfPrintAttachments.Clear()
        If ProcessInfo.PDFEvents Then RaiseEvent ProgressName("Email: " & myRDOEmail.Subject)
        WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Working on " & myRDOEmail.Subject)

        x = 20
        ' With per-email folders wanted, FoldersFromData builds the folder from the mail, passing
        ' False for the email and True later for attachments. Otherwise the rule's fixed save
        ' folder is used.
        myFolder = If(myRule.PDFFileOptionsFolderWanted, FoldersFromData(myRDOEmail, myRule, False), myRule.PDFFileOptionsSaveFolder)
        My.Computer.FileSystem.CreateDirectory(myFolder)
        ' The name is chosen in this order: a name already in ProcessInfo.SavedFileName, then the
        ' rule's renaming, then the trimmed subject made valid as a file name, with "[no email
        ' subject]" for a blank subject.
        If ProcessInfo.SavedFileName <> "" Then
            myName = Path.GetFileName(ProcessInfo.SavedFileName)
        ElseIf myRule.PDFFileOptionsRenameWanted Then
            myName = RenameIt(myRDOEmail, ProcessInfo)
        Else
            myName = YSUtil_MakeValidFileName(If(Trim(myRDOEmail.Subject) = "", "[no email subject]", Trim(myRDOEmail.Subject)))
        End If
        ' The check ignores case, so "Report.PDF" keeps its name while "Report" becomes
        ' "Report.pdf".
        If Not myName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then myName &= ".pdf"
        myPDF = Path.Combine(myFolder, myName)
        ' Without overwrite, GetUniqueFileName picks a path not already in use; with overwrite, an
        ' existing file of that name is replaced.
        If Not myRule.PDFFileOptionsRenameOverwriteWanted Then myPDF = GetUniqueFileName(myPDF)
        WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Saving to " & myPDF)

        x = 30
        ' A False result is turned into an error with a code above vbObjectError, so the message
        ' reports step 30 together with the target path.
        If Not SaveMailBodyAsPDF(myRDOEmail, myPDF) Then Err.Raise(vbObjectError + 1, , "Could not save the email as PDF: " & myPDF)
        x = 40
        ' The PDF Word just wrote is reopened so its document information can be filled from the
        ' mail and saved in place.
        Dim myPDFDoc As New Gnostice.PDFOne.PDFDocument(m_licensePDFOne)
        myPDFDoc.Load(myPDF)
        FillDocInfo(myRDOEmail, myPDFDoc.DocInfo)
        myPDFDoc.Save()
        myPDFDoc.Close()
        myPDFDoc.Dispose()
        ' An index of -1 marks the email itself, so StampFooter prints ProcessInfo.BatesNumber
        ' rather than an attachment number.
        If myRule.ActionsWatermarkFooterWanted Then StampFooter(myPDF, -1)

        x = 50
        ' Any of the three options needs the attachments processed. The loops below read the lists
        ' that SaveAttachmentsAsPDF leaves in ProcessInfo.
        If myRule.PDFFileOptionsSaveAttachmentsWanted Or myRule.PDFFileOptionsSaveAllAsOneWanted Or myRule.PDFFileOptionsMonolithicFileWanted Then
            SaveAttachmentsAsPDF(myRDOEmail)
            ' myFolder now switches to the attachment folder, passing True to FoldersFromData, for
            ' the copies made below.
            myFolder = If(myRule.PDFFileOptionsFolderWanted, FoldersFromData(myRDOEmail, myRule, True), myRule.PDFFileOptionsSaveAttachmentsFolder)
            Dim myBefore As Boolean = (myRule.PDFFileOptionsIncludeEmailPosition = "before")
            n = ProcessInfo.ListOfAttachments.Count
            ' Merged one by one into the email's PDF; attachments that go before the email are taken last first.
            For k = 0 To n - 1
                x = 60
                ' When everything goes into one file and the position is not "before", k walks the
                ' list backwards; for example, n = 3 gives i = 2, 1, 0. In every other case i
                ' equals k.
                i = If(myRule.PDFFileOptionsSaveAllAsOneWanted And Not myBefore, n - 1 - k, k)
                myAtt = ProcessInfo.ListOfAttachments(i)
                ' ListOfOriginalAttachments can be shorter than ListOfAttachments. For an index
                ' past its end, the temp file's own name is used.
                myOrig = If(i < ProcessInfo.ListOfOriginalAttachments.Count, ProcessInfo.ListOfOriginalAttachments(i), Path.GetFileName(myAtt))
                ' The footer gets i, not k, so an attachment's Bates number follows its place in
                ' the list, not the merge order.
                If myRule.ActionsWatermarkFooterWanted Then StampFooter(myAtt, i)
                If myRule.PDFFileOptionsSaveAllAsOneWanted Then
                    ' When SaveEmailWithAttachment returns True, myAtt's file is copied over
                    ' myPDF, so the next round works on that result.
                    If SaveEmailWithAttachment(myPDF, myAtt, myRule.PDFFileOptionsIncludeEmailPosition, myRule.EmailSettingsCompressionLevel, myRule.EmailSettingsPDFVersion) Then File.Copy(myAtt, myPDF, True)
                Else
                    ' SaveEmailWithAttachment's result is not checked here, and the attachment is
                    ' copied out either way.
                    If myRule.PDFFileOptionsIncludeEmailWithAttachments Then SaveEmailWithAttachment(myPDF, myAtt, myRule.PDFFileOptionsIncludeEmailPosition, myRule.EmailSettingsCompressionLevel, myRule.EmailSettingsPDFVersion)
                    ListOfPrintAttachments.Add(CopyAttachmentOut(myRDOEmail, myAtt, myOrig, myFolder, True))
                End If
            Next
            ' ListOfOriginalFailedAttachments(i) is read without a bounds check, so it must line
            ' up with ListOfFailedAttachments.
            For i = 0 To ProcessInfo.ListOfFailedAttachments.Count - 1
                x = 70
                myAtt = ProcessInfo.ListOfFailedAttachments(i)
                WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Keeping as it is: " & ProcessInfo.ListOfOriginalFailedAttachments(i))
                If myRule.PDFFileOptionsSaveAllAsOneWanted Then
                    ' The raw file is copied under its original name into a folder named after its
                    ' temp path without the extension. For example, "C:\T\ab12.tmp" with
                    ' "report.xlsx" gives "C:\T\ab12\report.xlsx".
                    myOrig = Path.Combine(Path.ChangeExtension(myAtt, Nothing), ProcessInfo.ListOfOriginalFailedAttachments(i))
                    My.Computer.FileSystem.CreateDirectory(Path.GetDirectoryName(myOrig))
                    File.Copy(myAtt, myOrig, True)
                    ' On success, the file written to myPDF & "Att.PDF" replaces the email's PDF
                    ' and is then deleted. The temp folder is removed whether or not this
                    ' succeeds.
                    If SaveEmailWithRawAttachment(myPDF, myOrig) Then
                        File.Copy(myPDF & "Att.PDF", myPDF, True)
                        MyDeleteFile(myPDF & "Att.PDF")
                    End If
                    Directory.Delete(Path.GetDirectoryName(myOrig), True)
                Else
                    ' False keeps the attachment's original extension instead of ".pdf".
                    CopyAttachmentOut(myRDOEmail, myAtt, ProcessInfo.ListOfOriginalFailedAttachments(i), myFolder, False)
                End If
            Next
        End If

        x = 80
        ' With in-order completion, this loops while NextIndexToComplete is greater than this
        ' process's index. It checks every 200 ms and has no time limit.
        If ProcessInfo.CompleteInOrder Then
            WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Waiting for index " & ProcessInfo.index)
            Do While ProcessInfo.NextIndexToComplete > ProcessInfo.index
                Threading.Thread.Sleep(200)
            Loop
        End If
        x = 90
        ' Both steps run after that wait, so with CompleteInOrder set they are reached in index
        ' order.
        If myRule.PDFFileOptionsMonolithicFileWanted Then GenerateMonolithicFile(myPDF)
        If myRule.PDFFileOptionsPortfolioWanted Then CreatePDFPortfolioItext(myRule.PortfolioSettingsPDFPortfolioFileName, myPDF)

        x = 100
        If ProcessInfo.PDFEvents Then RaiseEvent ProgressCount(1)
        ' Word is closed after each email, so the next Word step starts a new instance through
        ' OpenWord.
        If ProcessInfo.WordApp IsNot Nothing Then CloseWord()
        ' Temp files are deleted only on this path; the error path leaves them on disk.
        For Each myAtt In ProcessInfo.ListOfAttachments
            MyDeleteFile(myAtt)
        Next
        For Each myAtt In ProcessInfo.ListOfFailedAttachments
            MyDeleteFile(myAtt)
        Next
        Return myPDF

PROC_ERR:
        ' ErrorText carries the reason back to callers, who receive "" as the path.
        ProcessInfo.ErrorText = Err.Description
        YSUtil_MsgBox("Error occurred at line " & x & ". Process #" & ProcessInfo.ProcessNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveEmailAsPDF")
        If ProcessInfo.PDFEvents Then RaiseEvent ProgressCount(0)
        If ProcessInfo.WordApp IsNot Nothing Then CloseWord()
        Return ""
    End Function

    ''' <summary>
    ''' The mail's body through Word into pdfPath, with the rule's header, account name, page
    ''' numbers, margins, paper size, compression and version. False when Word can't open it.
    ''' </summary>
    Private Function SaveMailBodyAsPDF(ByVal myRDOEmail As RDOMail, ByVal pdfPath As String) As Boolean
        Dim myRule As SaveAsPDFShared.CRule = ProcessInfo.Rule
        ' Replacing ".tmp" with ".htm" makes Word open the file as HTML, and OpenWordDoc opens
        ' .htm files editable whatever the read-only setting.
        Dim myHTML As String = YSUtil_GetTempFileNameGUID("TEMP").Replace(".tmp", ".htm")
        myRDOEmail.SaveAs(myHTML, rdoSaveAsType.olHTML)
        If FileContainsCommentedOutHeader(myHTML) Then RemoveCommentedOutOnHeader(myHTML)
        ' Word is started only when needed and is reused by later calls until CloseWord.
        If ProcessInfo.WordApp Is Nothing Then OpenWord()
        Dim myWordDoc As Word.Document = OpenWordDoc(myHTML, True)
        ' If Word cannot open the file, the HTML temp is deleted and no PDF is created.
        If myWordDoc Is Nothing Then
            MyDeleteFile(myHTML)
            Return False
        End If
        ' The header is removed before the account name is inserted at the top, because
        ' RemoveEmailHeader examines the document's first sentences.
        If Not myRule.EmailSettingsIncludeHeaderWanted Then RemoveEmailHeader(myWordDoc)
        If myRule.EmailSettingsIncludeAccountNameWanted Then PrependAccountName(myRDOEmail, myWordDoc)
        If myRule.EmailSettingsPageNumbersWanted Then AddPageNumbers(myWordDoc)
        ' Margins are left unchanged when the body contains embedded Excel content.
        If Not ContainsEmbeddedExcel(myWordDoc) Then ChangeMargins(myWordDoc)
        Dim mySaved As Boolean = SafeSaveAsPDF(myWordDoc, pdfPath, myRule.EmailSettingsPaperSizeLetter)
        ' Marking the document saved and closing with False discards the edits without any prompt
        ' from Word.
        myWordDoc.Saved = True
        myWordDoc.Close(False)
        YSUtil_DestroyComObject(myWordDoc)
        MyDeleteFile(myHTML)
        ' Compression and version are changed only after a successful save. Their result is
        ' ignored, so a failure there still returns True.
        If mySaved Then AdjustCompressionLevelAndPDFVersion(pdfPath, myRule.EmailSettingsCompressionLevel, myRule.EmailSettingsPDFVersion)
        Return mySaved
    End Function

    ''' <summary>
    ''' Copies a converted (isPDF) or raw attachment into folder under its rule name and returns the path.
    ''' </summary>
    Private Function CopyAttachmentOut(ByVal myRDOEmail As RDOMail, ByVal source As String, ByVal originalName As String, ByVal folder As String, ByVal isPDF As Boolean) As String
        ' The default name is the original name without its extension. The rule's rename replaces
        ' it, and a trailing ".pdf" is stripped so the extension is added only once below.
        Dim myName As String = Path.GetFileNameWithoutExtension(originalName)
        If ProcessInfo.Rule.PDFFileOptionsRenameWanted Then
            myName = RenameIt(myRDOEmail, ProcessInfo, originalName)
            If myName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then myName = myName.Substring(0, myName.Length - 4)
        End If
        ' For example, "scan.tif" gives folder\scan.pdf when isPDF is True and folder\scan.tif
        ' when it is False.
        myName = Path.Combine(folder, myName & If(isPDF, ".pdf", Path.GetExtension(originalName)))
        If Not ProcessInfo.Rule.PDFFileOptionsRenameOverwriteWanted Then myName = GetUniqueFileName(myName)
        My.Computer.FileSystem.CreateDirectory(folder)
        ' Overwrite is True here, so GetUniqueFileName above alone decides whether an existing
        ' file survives.
        File.Copy(source, myName, True)
        WriteToLog("SaveEmailAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Saved attachment " & originalName & " as " & myName)
        Return myName
    End Function

    ''' <summary>
    ''' Stamps the rule's footer texts on every page. attachmentIndex is -1 for the email; it picks
    ''' the attachment's Bates number from AttchmentBates ("first;next") when the rule numbers them.
    ''' </summary>
    Private Sub StampFooter(ByVal pdfPath As String, ByVal attachmentIndex As Integer)
        Dim myRule As SaveAsPDFShared.CRule = ProcessInfo.Rule
        Dim myBates As String = ProcessInfo.BatesNumber
        ' Attachment numbers are used only when AttchmentBates contains ";". Appending "" turns
        ' Nothing into an empty string before the check.
        If attachmentIndex >= 0 And myRule.PDFFileOptionsIncrementBatesAttachments And InStr(ProcessInfo.AttchmentBates & "", ";") > 0 Then
            Dim myFirst As String = Split(ProcessInfo.AttchmentBates, ";")(0)
            ' The result keeps the width of the first value; "000120" with index 2 gives "000122".
            ' A non-numeric first part makes CLng throw, and there is no handler here, so the
            ' error goes to the caller.
            myBates = (CLng(myFirst) + attachmentIndex).ToString("D" & myFirst.Length)
        End If
        Dim myTexts() As String = {myRule.ActionsWatermarkFooterLeft, myRule.ActionsWatermarkFooterCenter, myRule.ActionsWatermarkFooterRight}
        ' Each footer position holds either a keyword or literal text. "Bates Number" is replaced
        ' by the number, text matching custom...1 or custom...2 in any case by the custom texts,
        ' and "-None-" by nothing. Any other text is printed as written.
        For i As Integer = 0 To 2
            If myTexts(i) = "Bates Number" Then
                myTexts(i) = myBates
            ElseIf LCase(myTexts(i)) Like "*custom*1*" Then
                myTexts(i) = myRule.ActionsWatermarkFooterCustomText1
            ElseIf LCase(myTexts(i)) Like "*custom*2*" Then
                myTexts(i) = myRule.ActionsWatermarkFooterCustomText2
            ElseIf myTexts(i) = "-None-" Then
                myTexts(i) = ""
            End If
        Next
        Dim myFontName As String = If(myRule.ActionsWatermarkFooterFontBold, If(myRule.ActionsWatermarkFooterFontItalic, BaseFont.HELVETICA_BOLDOBLIQUE, BaseFont.HELVETICA_BOLD), If(myRule.ActionsWatermarkFooterFontItalic, BaseFont.HELVETICA_OBLIQUE, BaseFont.HELVETICA))
        ' Val of an empty or non-numeric size gives 0, so the font falls back to 10 points.
        Dim myFontSize As Single = Val(myRule.ActionsWatermarkFooterFontSize & "")
        Dim myFont As New iTextSharp.text.Font(BaseFont.CreateFont(myFontName, BaseFont.WINANSI, BaseFont.NOT_EMBEDDED), If(myFontSize > 0, myFontSize, 10))
        Dim myOutput As New MemoryStream
        ' The reader works from a copy of the bytes, so pdfPath can be overwritten with the
        ' stamped output at the end.
        _pdfFileReader = New PdfReader(File.ReadAllBytes(pdfPath))
        Dim myStamper As New PdfStamper(_pdfFileReader, myOutput)
        For myPage As Integer = 1 To _pdfFileReader.NumberOfPages
            ' The rotated page size is used so text sits along the visible bottom edge. Texts are
            ' placed 36 points in from each side and 18 points above the bottom.
            Dim mySize As iTextSharp.text.Rectangle = _pdfFileReader.GetPageSizeWithRotation(myPage)
            Dim myContent As PdfContentByte = myStamper.GetOverContent(myPage)
            ColumnText.ShowTextAligned(myContent, Element.ALIGN_LEFT, New Phrase(myTexts(0), myFont), mySize.Left + 36, mySize.Bottom + 18, 0)
            ColumnText.ShowTextAligned(myContent, Element.ALIGN_CENTER, New Phrase(myTexts(1), myFont), (mySize.Left + mySize.Right) / 2, mySize.Bottom + 18, 0)
            ColumnText.ShowTextAligned(myContent, Element.ALIGN_RIGHT, New Phrase(myTexts(2), myFont), mySize.Right - 36, mySize.Bottom + 18, 0)
        Next
        ' The stamper must be closed before myOutput holds the complete PDF.
        myStamper.Close()
        _pdfFileReader.Close()
        File.WriteAllBytes(pdfPath, myOutput.ToArray())
        WriteToLog("StampFooter", "Process #" & ProcessInfo.ProcessNumber & " Footer on " & pdfPath & ": " & Join(myTexts, " | "))
    End Sub

    ''' <summary>
    ''' .htm, .html, .rtf, .doc, .docx and .docm through Word into a temp PDF added to ListOfAttachments.
    ''' </summary>
    Private Function SaveDOCAsPDF(ByVal wordDOCFileName As String) As Boolean
        On Error GoTo PROC_ERR
        Dim x As Integer = 10
        If ProcessInfo.WordApp Is Nothing Then OpenWord()
        ' A Nothing result is only logged here, because OpenWordDoc has already shown its own
        ' message.
        Dim myWordDoc As Word.Document = OpenWordDoc(wordDOCFileName)
        If myWordDoc Is Nothing Then
            WriteToLog("SaveDOCAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Could not open " & wordDOCFileName)
            Return False
        End If
        x = 20
        Dim tName As String = YSUtil_GetTempFileNameGUID("TEMP").Replace(".tmp", ".pdf")
        ' The positional arguments are the file name, the PDF format and False for
        ' AddToRecentFiles.
        myWordDoc.SaveAs(tName, Word.WdSaveFormat.wdFormatPDF, , , False)
        x = 30
        myWordDoc.Saved = True
        myWordDoc.Close(False)
        YSUtil_DestroyComObject(myWordDoc)
        ' Only the temp PDF path is added to the list; ListOfOriginalAttachments is not changed
        ' here.
        ProcessInfo.ListOfAttachments.Add(tName)
        Return True
PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & x & ". Process #" & ProcessInfo.ProcessNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveDOCAsPDF")
        Return False
    End Function

    ''' <summary>
    ''' One image (each frame of a multi-page image) a page, into a temp PDF added to
    ''' ListOfAttachments. False when the image can't be read.
    ''' </summary>
    Private Function SaveIMGAsPDF(ByVal graphicsIMGFileName As String) As Boolean
        On Error GoTo PROC_ERR
        Dim x As Integer = 10
        Dim myImage As System.Drawing.Image = System.Drawing.Image.FromFile(graphicsIMGFileName)
        ' Frames are counted along the image's first frame dimension, so a single-frame image
        ' gives one page.
        Dim myDimension As New FrameDimension(myImage.FrameDimensionsList(0))
        Dim tName As String = YSUtil_GetTempFileNameGUID("TEMP").Replace(".tmp", ".pdf")
        ' Letter size with 36-point margins leaves 540 by 720 points, the limits used for scaling
        ' below.
        Dim myDoc As New Document(PageSize.LETTER, 36, 36, 36, 36)
        x = 20
        Dim myStream As New FileStream(tName, FileMode.Create)
        PdfWriter.GetInstance(myDoc, myStream)
        myDoc.Open()
        For i As Integer = 0 To myImage.GetFrameCount(myDimension) - 1
            x = 30
            myImage.SelectActiveFrame(myDimension, i)
            Dim myJpeg As New MemoryStream
            ' Each frame is re-encoded as JPEG before iTextSharp reads it.
            myImage.Save(myJpeg, ImageFormat.Jpeg)
            Dim myPicture As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(myJpeg.ToArray())
            ' ScaleToFit keeps the aspect ratio: 1000 by 500 becomes 540 by 270, while 300 by 200
            ' keeps its size.
            If myPicture.Width > 540 Or myPicture.Height > 720 Then myPicture.ScaleToFit(540, 720)
            myDoc.NewPage()
            myDoc.Add(myPicture)
        Next
        x = 40
        myDoc.Close()
        myStream.Close()
        myImage.Dispose()
        ProcessInfo.ListOfAttachments.Add(tName)
        Return True
PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & x & ". Process #" & ProcessInfo.ProcessNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveIMGAsPDF")
        ' myStream and myImage are still Nothing when the failure happens before they are created.
        If myStream IsNot Nothing Then myStream.Close()
        If myImage IsNot Nothing Then myImage.Dispose()
        Return False
    End Function

    ''' <summary>
    ''' Converts a saved message, its attachments merged after it and failed ones embedded, into a
    ''' temp PDF; adds the PDF to ListOfAttachments and originalName to ListOfOriginalAttachments.
    ''' </summary>
    Private Function SaveMSGAsPDF(ByVal msgFileName As String, ByVal originalName As String) As Boolean
        On Error GoTo PROC_ERR
        Dim x As Integer = 10
        Dim myLists() As ArrayList = Nothing
        Dim myMail As RDOMail = ProcessInfo.RdoSession.GetMessageFromMsgFile(msgFileName, False)
        Dim tName As String = YSUtil_GetTempFileNameGUID("TEMP").Replace(".tmp", ".pdf")
        WriteToLog("SaveMSGAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Converting " & originalName)
        ' An early return here needs no restore, because the lists have not been swapped yet.
        If Not SaveMailBodyAsPDF(myMail, tName) Then Return False
        x = 20
        ' The outer lists are set aside and the nested message gets empty ones, because
        ' SaveAttachmentsAsPDF is read back through ProcessInfo's lists. They are restored at the
        ' end and on error.
        myLists = {ProcessInfo.ListOfAttachments, ProcessInfo.ListOfOriginalAttachments, ProcessInfo.ListOfFailedAttachments, ProcessInfo.ListOfOriginalFailedAttachments}
        ProcessInfo.ListOfAttachments = New ArrayList
        ProcessInfo.ListOfOriginalAttachments = New ArrayList
        ProcessInfo.ListOfFailedAttachments = New ArrayList
        ProcessInfo.ListOfOriginalFailedAttachments = New ArrayList
        SaveAttachmentsAsPDF(myMail)
        x = 30
        ' Converted attachments are merged after the message body, and files that failed
        ' conversion are embedded as file attachments.
        If ProcessInfo.ListOfAttachments.Count + ProcessInfo.ListOfFailedAttachments.Count > 0 Then
            Dim myPDFDoc As New Gnostice.PDFOne.PDFDocument(m_licensePDFOne)
            myPDFDoc.Load(tName)
            If ProcessInfo.ListOfAttachments.Count > 0 Then myPDFDoc.Merge(ProcessInfo.ListOfAttachments)
            For Each myFile As String In ProcessInfo.ListOfFailedAttachments
                myPDFDoc.AttachDocument(myFile)
            Next
            myPDFDoc.Save()
            myPDFDoc.Close()
            myPDFDoc.Dispose()
        End If
        x = 40
        ' The nested temp files are deleted before the outer lists come back, so only the combined
        ' PDF remains.
        For Each myFile As String In ProcessInfo.ListOfAttachments
            MyDeleteFile(myFile)
        Next
        For Each myFile As String In ProcessInfo.ListOfFailedAttachments
            MyDeleteFile(myFile)
        Next
        ProcessInfo.ListOfAttachments = myLists(0)
        ProcessInfo.ListOfOriginalAttachments = myLists(1)
        ProcessInfo.ListOfFailedAttachments = myLists(2)
        ProcessInfo.ListOfOriginalFailedAttachments = myLists(3)
        ' The combined PDF and originalName are added at the same position, which keeps the two
        ' outer lists aligned.
        ProcessInfo.ListOfAttachments.Add(tName)
        ProcessInfo.ListOfOriginalAttachments.Add(originalName)
        Return True
PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & x & ". Process #" & ProcessInfo.ProcessNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveMSGAsPDF")
        ' myLists is still Nothing when the failure happens before the swap, and then nothing
        ' needs restoring.
        If myLists IsNot Nothing Then
            ProcessInfo.ListOfAttachments = myLists(0)
            ProcessInfo.ListOfOriginalAttachments = myLists(1)
            ProcessInfo.ListOfFailedAttachments = myLists(2)
            ProcessInfo.ListOfOriginalFailedAttachments = myLists(3)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Adds one PDF as an embedded file of the portfolio's collection, keeping those it holds; a
    ''' missing portfolio is made with a cover page.
    ''' </summary>
    Public Function CreatePDFPortfolioItext(ByVal pdfPortfolioName As String, ByVal sourceFile As String) As Boolean
        On Error GoTo PROC_ERR
        Dim x As Integer = 10
        Dim myName As String = Path.GetFileName(sourceFile)
        Dim myOutput As New MemoryStream
        WriteToLog("CreatePDFPortfolioItext", "Process #" & ProcessInfo.ProcessNumber & " Adding " & sourceFile & " to " & pdfPortfolioName)
        ' For an existing portfolio, the stamper keeps its pages and embedded files and adds one
        ' more file under the source's file name.
        If File.Exists(pdfPortfolioName) Then
            x = 20
            _pdfFileReader = New PdfReader(File.ReadAllBytes(pdfPortfolioName))
            Dim myStamper As New PdfStamper(_pdfFileReader, myOutput)
            myStamper.AddFileAttachment(myName, PdfFileSpecification.FileEmbedded(myStamper.Writer, sourceFile, myName, Nothing))
            myStamper.Close()
            _pdfFileReader.Close()
        Else
            x = 30
            My.Computer.FileSystem.CreateDirectory(Path.GetDirectoryName(pdfPortfolioName))
            ' A new portfolio gets a cover page with its name and creation time. The collection
            ' uses the Tile layout when the rule asks for it and Details otherwise.
            Dim myDoc As New Document(PageSize.LETTER)
            _pdfWriter = PdfWriter.GetInstance(myDoc, myOutput)
            myDoc.Open()
            myDoc.Add(New Paragraph("PDF Portfolio: " & Path.GetFileNameWithoutExtension(pdfPortfolioName), FontFactory.GetFont(FontFactory.HELVETICA_BOLD, 18)))
            myDoc.Add(New Paragraph("Created " & Now.ToString() & ". The files it holds are in its attachments."))
            _pdfWriter.Collection = New iTextSharp.text.pdf.collection.PdfCollection(If(ProcessInfo.Rule IsNot Nothing AndAlso ProcessInfo.Rule.PortfolioSettingsPDFPortfolioLayout = "Tile", iTextSharp.text.pdf.collection.PdfCollection.TILE, iTextSharp.text.pdf.collection.PdfCollection.DETAILS))
            _pdfWriter.AddFileAttachment(myName, PdfFileSpecification.FileEmbedded(_pdfWriter, sourceFile, myName, Nothing))
            myDoc.Close()
        End If
        x = 40
        ' The output is built in memory and written only at this point, so an error before here
        ' leaves an existing portfolio file unchanged.
        File.WriteAllBytes(pdfPortfolioName, myOutput.ToArray())
        Return True
PROC_ERR:
        ProcessInfo.ErrorText = Err.Description
        YSUtil_MsgBox("Error occurred at line " & x & ". Process #" & ProcessInfo.ProcessNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.CreatePDFPortfolioItext")
        Return False
    End Function

End Class
End Namespace
