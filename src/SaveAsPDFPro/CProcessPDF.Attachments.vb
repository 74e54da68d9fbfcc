' Converts each visible attachment of an Outlook message, read through Redemption, into PDF where
' its extension has a converter, and records every outcome in the shared ProcessInfo lists for
' later steps to attach. SaveAttachmentsAsPDF dispatches on the lower-cased extension to a
' per-type Save*AsPDF routine, handing it a temp copy of the attachment. A False result, or the
' rule option that always wants native attachments, sends the temp copy to ListOfFailedAttachments
' so it is attached unchanged. ListOfFailedAttachments and ListOfOriginalFailedAttachments are
' appended together in every branch, keeping them index-aligned. The other helpers drive Word and
' Excel through COM.
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports Redemption
Imports System.IO
Imports HookLibrary
Imports Microsoft.Office.Interop
Imports RecurrenceGenerator
Imports ElnetoShared
Imports SaveAsPDFPro.SaveAsPDFShared

Namespace SaveAsPDFPro
Partial Public Class CProcessPDF

    ''' <summary>
    ''' Walks the attachments in order and returns True once all have been handled. Any error not
    ''' trapped locally jumps to PROC_ERR, which shows the step number reached and returns False,
    ''' leaving attachments processed so far in the lists and skipping the rest.
    ''' </summary>
    Private Function SaveAttachmentsAsPDF(ByVal myRDOEmail As RDOMail) As Boolean

        On Error GoTo PROC_ERR

        Dim myRDOAttachments As RDOAttachments
        Dim myRDOAttachment As RDOAttachment
        Dim i As Integer

        Dim myOutputIMGFileName As String
        Dim myOutputDocFileName As String
        Dim myOutputXLSFileName As String
        Dim myOutputPPTFileName As String
        Dim myOutputTXTFileName As String
        Dim myOutputMSGFileName As String
        Dim myOutputZIPFileName As String
        Dim myOutputOtherFileName As String

        Dim myExt As String

        ' Set before each risky stage and shown in the error message as the "line", so it
        ' identifies the stage that failed rather than a source line.
        Dim theStepNumber As Integer

        Dim mySaveasPDF As Boolean

        Dim myDisplayName As String

        Dim myCalendarFileName As String

        Dim myImagesCount As Integer

        Dim myTempPUBFullPath As String
        ' Read once per message. When set, every convertible type is still saved to a temp file
        ' but skips conversion and goes straight to the native-attachment lists.
        Dim myNativeAttachmentsAlwaysWanted As Boolean = ProcessInfo.Rule.PDFFileOptionsNativeAttachmentsAlwaysWanted

        myRDOAttachments = myRDOEmail.Attachments

        Dim myAttachmentCount As Integer
        myAttachmentCount = myRDOAttachments.Count

        For i = 1 To myAttachmentCount 'Attachment 1 is actually the first attachment.
            'for each attachment in the message

            theStepNumber = 4

            myRDOAttachment = myRDOAttachments.Item(i)
            'get the attachment object

            If myRDOAttachment.Hidden = False Then
                'don't convert any hidden attachments
                myDisplayName = "Attachment: " & myRDOAttachment.FileName

                ' Progress is reported to listeners only when PDFEvents is switched on; the log
                ' line below is written either way.
                If ProcessInfo.PDFEvents Then
                    RaiseEvent ProgressName(myDisplayName)
                End If

                WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Working on " & myDisplayName)

                'verify the file extension for the current attachment
                myExt = System.IO.Path.GetExtension(myRDOAttachment.FileName)


                'convert each file type to that type's respective subroutine

                myExt = myExt.ToLower

                ' The comparison uses the lower-cased value, so .PDF and .pdf take the same
                ' branch. A name with no extension gives an empty string and falls to the final
                ' Else.
                If myExt = ".pdf" Then

                    theStepNumber = 60
                    ' The PDF attachment is written to a temp file whose .tmp suffix is replaced
                    ' with .pdf; the variable named for MSG output is reused here as the PDF path.
                    myOutputMSGFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputMSGFileName = myOutputMSGFileName.Replace(".tmp", ".pdf")
                    myRDOAttachment.SaveAsFile(myOutputMSGFileName)

                    ' With native attachments wanted, the PDF is attached as it is, without being
                    ' loaded.
                    If myNativeAttachmentsAlwaysWanted Then
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputMSGFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        theStepNumber = 62

                        Dim pdfDoc = New Gnostice.PDFOne.PDFDocument("YOUR-PDFONE-LICENSE-KEY")
                        ' File.ReadAllBytes reads the whole file and closes it, so the document
                        ' loads from memory and holds no handle on the temp file; this lets
                        ' pdfDoc.Save below overwrite the same path.
                        Dim oFile = New MemoryStream(File.ReadAllBytes(myOutputMSGFileName))

                        myImagesCount = 0
                        Dim bAnyError = False
                        Dim images As ArrayList

                        ' From here to the On Error GoTo further down, errors are resumed past
                        ' instead of reaching PROC_ERR. Only the load is checked through
                        ' Err.Number, so a failure in counting, flattening, saving or reading
                        ' images passes silently and bAnyError stays False.
                        On Error Resume Next
                        Err.Clear()
                        pdfDoc.Load(oFile)
                        If Err.Number <> 0 Then
                            bAnyError = True
                            Err.Clear()
                        End If

                        theStepNumber = 64

                        WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " LoadFailed: " & bAnyError)

                        If bAnyError = False Then
                            theStepNumber = 642

                            Dim iCountFields = FetchFormFieldsCount(pdfDoc)

                            WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " myFormFields.Count: " & iCountFields)

                            ' Fields are flattened into page content and the file rewritten in
                            ' place only when at least one exists; a PDF without fields keeps its
                            ' bytes on disk untouched.
                            If iCountFields > 0 Then
                                theStepNumber = 644
                                pdfDoc.FlattenFormFields("-")

                                theStepNumber = 646

                                pdfDoc.Save(myOutputMSGFileName)
                                WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Flattened " & iCountFields & " form fields to " & myOutputMSGFileName)
                            End If

                            ' Images are counted for the log only. The count is reset to zero
                            ' right after, so the conversion branch below is reached only when the
                            ' load failed.
                            images = pdfDoc.GetPageElements("-", Gnostice.PDFOne.PDFPageElementType.Image)
                            myImagesCount = images.Count
                            If myImagesCount > 0 Then
                                WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Handling " & myImagesCount & " images and attempting to process")
                                myImagesCount = 0
                            End If
                        End If

                        On Error GoTo PROC_ERR
                        theStepNumber = 66

                        ' A PDF that loaded is attached as it is (Else branch). One that failed to
                        ' load is rendered to an image file and rebuilt as a PDF through
                        ' SaveIMGAsPDF.
                        If myImagesCount > 0 Or bAnyError Then

                            WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " PDF Conversion required")


                            theStepNumber = 1000
                            Dim myOutputTifFileName = String.Empty

                            ' The method comes from the per-user VB settings store under the app
                            ' title and defaults to Basic; only the exact string BuiltIn selects
                            ' the library's own TIFF export.
                            Dim myConversionTiffMethod = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "SaveAsPDFPro", "ConversionMethodTiff", "Basic")
                            Dim bTiffFailed As Boolean = False

                            If myConversionTiffMethod = "BuiltIn" Then

                                myOutputTifFileName = myOutputMSGFileName.Replace(".pdf", ".tif")

                                On Error Resume Next

                                Err.Clear()

                                ' A failure here is caught locally through bTiffFailed and sends
                                ' the work to the JPEG route instead of PROC_ERR.
                                pdfDoc.SaveAsMultiPageTiff("-", myOutputTifFileName, 300)
                                bTiffFailed = (Err.Number <> 0)

                                On Error GoTo PROC_ERR

                            End If

                            ' The JPEG route runs when the setting is anything but BuiltIn or the
                            ' TIFF export failed. Both routes close and dispose the document and
                            ' its memory stream before the image is handed on.
                            If myConversionTiffMethod <> "BuiltIn" Or bTiffFailed Then

                                images = Nothing
                                pdfDoc.Close()
                                pdfDoc.Dispose()
                                pdfDoc = Nothing
                                oFile.Close()
                                oFile.Dispose()
                                oFile = Nothing

                                theStepNumber = 68

                                ' ConvertToJPeg works from the PDF file path, not from the loaded
                                ' document.
                                myOutputIMGFileName = ConvertToJPeg(myOutputMSGFileName)


                                WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Output (via 'Basic'): " & myOutputIMGFileName)
                            Else

                                images = Nothing
                                pdfDoc.Close()
                                pdfDoc.Dispose()
                                pdfDoc = Nothing
                                oFile.Close()
                                oFile.Dispose()
                                oFile = Nothing

                                myOutputIMGFileName = myOutputTifFileName

                                WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Output (via 'BuiltIn'): " & myOutputIMGFileName)
                            End If


                            ' An empty name means no image was produced, so the original PDF is
                            ' attached natively. After SaveIMGAsPDF the intermediate image is
                            ' deleted whether or not it succeeded, while on failure the temp PDF
                            ' is kept to be attached as is.
                            If myOutputIMGFileName <> "" Then

                                'Drop into the routine
                                mySaveasPDF = SaveIMGAsPDF(myOutputIMGFileName)

                                If Not (mySaveasPDF) Then

                                    '                                False, file will be attached in original format
                                    ProcessInfo.ListOfFailedAttachments.Add(myOutputMSGFileName)
                                    ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                                    GlobalShared.MyDeleteFile(myOutputIMGFileName)

                                Else
                                    ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)
                                    GlobalShared.MyDeleteFile(myOutputIMGFileName)
                                End If
                            Else
                                '                        False, file will be attached in original format
                                ProcessInfo.ListOfFailedAttachments.Add(myOutputMSGFileName)
                                ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)

                            End If

                        Else
                            pdfDoc.Close()
                            pdfDoc.Dispose()
                            pdfDoc = Nothing
                            oFile.Close()
                            oFile.Dispose()
                            oFile = Nothing

                            ' The loaded PDF, flattened or not, goes straight into
                            ' ListOfAttachments, since it is already in the wanted format.
                            ProcessInfo.ListOfAttachments.Add(myOutputMSGFileName)
                            ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)

                            WriteToLog("SaveAttachmentsAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Preparing to add " & myRDOAttachment.FileName)
                        End If
                    End If
                ElseIf myExt = ".htm" Or myExt = ".html" Or myExt = ".rtf" Or myExt = ".doc" Or myExt = ".docx" Or myExt = ".docm" Then


                    'All the .doc, .rtf, and .htm files (as well as .docx and .docm files) are to be converted here
                    theStepNumber = 80
                    ' Word-family, HTML and RTF attachments share one branch. The extension is
                    ' kept on the temp file, so SaveDOCAsPDF receives a name of the original type.
                    myOutputDocFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputDocFileName = myOutputDocFileName.Replace(".tmp", myExt)

                    myRDOAttachment.SaveAsFile(myOutputDocFileName)
                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        mySaveasPDF = SaveDOCAsPDF(myOutputDocFileName)
                    End If


                    ' The same pattern holds in the spreadsheet, presentation, image, text and
                    ' Publisher branches: success records the original name and deletes the temp
                    ' copy, while failure keeps the temp copy for native attachment.
                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputDocFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)
                        GlobalShared.MyDeleteFile(myOutputDocFileName)
                    End If
                ElseIf myExt = ".xls" Or myExt = ".xlsx" Or myExt = ".xlsm" Or myExt = ".csv" Then


                    theStepNumber = 90
                    ' CSV files are routed through SaveXLSAsPDF along with the workbook formats.
                    myOutputXLSFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputXLSFileName = myOutputXLSFileName.Replace(".tmp", myExt)

                    myRDOAttachment.SaveAsFile(myOutputXLSFileName)
                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        mySaveasPDF = SaveXLSAsPDF(myOutputXLSFileName)
                    End If

                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputXLSFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)
                        GlobalShared.MyDeleteFile(myOutputXLSFileName)
                    End If
                ElseIf myExt = ".ppt" Or myExt = ".pptx" Then

                    theStepNumber = 100
                    myOutputPPTFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputPPTFileName = myOutputPPTFileName.Replace(".tmp", myExt)

                    myRDOAttachment.SaveAsFile(myOutputPPTFileName)
                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        mySaveasPDF = SavePPTAsPDF(myOutputPPTFileName)
                    End If


                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputPPTFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)
                        GlobalShared.MyDeleteFile(myOutputPPTFileName)
                    End If
                ElseIf myExt = ".jpg" Or myExt = ".jpeg" Or myExt = ".gif" Or myExt = ".tif" Or myExt = ".tiff" Or myExt = ".png" Or myExt = ".bmp" Or myExt = ".fax" Or myExt = ".emf" Or _
                myExt = ".psd" Or myExt = ".pcd" Or myExt = ".pcx" Or myExt = ".pnm" Or _
                myExt = ".tga" Or myExt = ".tla" Or myExt = ".wbmp" Or myExt = ".wmf" Then

                    ' Every raster, vector and fax extension in the condition above goes to
                    ' SaveIMGAsPDF.
                    theStepNumber = 110
                    myOutputIMGFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputIMGFileName = myOutputIMGFileName.Replace(".tmp", myExt)

                    myRDOAttachment.SaveAsFile(myOutputIMGFileName)
                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        mySaveasPDF = SaveIMGAsPDF(myOutputIMGFileName)
                    End If


                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputIMGFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)
                        GlobalShared.MyDeleteFile(myOutputIMGFileName)
                    End If
                ElseIf myExt = ".txt" Or myExt = ".vcf" Then

                    ' vCard contact files are converted as plain text.
                    theStepNumber = 120
                    myOutputTXTFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputTXTFileName = myOutputTXTFileName.Replace(".tmp", myExt)

                    myRDOAttachment.SaveAsFile(myOutputTXTFileName)
                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        mySaveasPDF = SaveTXTAsPDF(myOutputTXTFileName)
                    End If

                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputTXTFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)
                        GlobalShared.MyDeleteFile(myOutputTXTFileName)
                    End If
                ElseIf myExt = ".ics" Or myExt = ".vcs" Then

                    ' Calendar files become a message first. The .ics is imported into a copy of
                    ' the EML.Msg template from the application folder and saved as .msg, which
                    ' SaveMSGAsPDF then renders.
                    theStepNumber = 120
                    Dim myTempMSGFileName = CYSUtil.YSUtil_GetTempFileName("TEMP")
                    myTempMSGFileName = myTempMSGFileName.Replace(".tmp", ".msg")

                    myCalendarFileName = CYSUtil.YSUtil_GetTempFileName("TEMP")
                    myCalendarFileName = myCalendarFileName.Replace(".tmp", ".ics")

                    theStepNumber = 121
                    myRDOAttachment.SaveAsFile(myCalendarFileName)

                    ' Polls IsDone every 200 ms while pumping Windows messages with DoEvents.
                    ' There is no time limit, so it waits for as long as IsDone returns False.
                    Do While Not IsDone(myCalendarFileName)
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(200)
                    Loop

                    theStepNumber = 122
                    ' The template is copied over any existing file, so each calendar attachment
                    ' starts from a fresh message.
                    My.Computer.FileSystem.CopyFile(My.Application.Info.DirectoryPath & "\EML.Msg", myTempMSGFileName, overwrite:=True)

                    theStepNumber = 123

                    Dim tempRDO = ProcessInfo.RdoSession.GetMessageFromMsgFile(myTempMSGFileName, False)
                    theStepNumber = 124

                    tempRDO.MessageClass = "IPM.Note"

                    theStepNumber = 125

                    tempRDO.Import(myCalendarFileName, rdoSaveAsType.olVCal)
                    GlobalShared.MyDeleteFile(myCalendarFileName)
                    ' The import source is deleted, and the same path with .ics replaced by .msg
                    ' becomes the output; for example, a temp name ending abc.ics becomes abc.msg.
                    myCalendarFileName = myCalendarFileName.Replace(".ics", ".msg")

                    theStepNumber = 126
                    ' Save commits the imported content to the template copy before SaveAs writes
                    ' it out as a separate .msg file.
                    tempRDO.Save()
                    theStepNumber = 127

                    tempRDO.SaveAs(myCalendarFileName, rdoSaveAsType.olMSG)
                    ' Released first, so the temporary message file is no longer held open when it is deleted.
                    CYSUtil.YSUtil_DestroyComObject(tempRDO)
                    tempRDO = Nothing
                    GlobalShared.MyDeleteFile(myTempMSGFileName)

                    theStepNumber = 128
                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        ' The original attachment name is passed along with the converted message.
                        ' Success here, and in the .msg and .zip branches, deletes the temp file
                        ' without adding to ListOfOriginalAttachments, unlike the other converted
                        ' types.
                        mySaveasPDF = SaveMSGAsPDF(myCalendarFileName, myRDOAttachment.FileName)
                    End If
                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myCalendarFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        GlobalShared.MyDeleteFile(myCalendarFileName)
                    End If


                ElseIf myExt = ".msg" Then

                    theStepNumber = 130
                    myOutputMSGFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputMSGFileName = myOutputMSGFileName.Replace(".tmp", ".msg")
                    myRDOAttachment.SaveAsFile(myOutputMSGFileName)
                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        ' An attached message is rendered directly from its saved .msg copy, again
                        ' with its original name.
                        mySaveasPDF = SaveMSGAsPDF(myOutputMSGFileName, myRDOAttachment.FileName)
                    End If
                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputMSGFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        GlobalShared.MyDeleteFile(myOutputMSGFileName)
                    End If
                ElseIf myExt = ".zip" Then

                    theStepNumber = 140
                    myOutputZIPFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                    myOutputZIPFileName = myOutputZIPFileName.Replace(".tmp", ".zip")

                    myRDOAttachment.SaveAsFile(myOutputZIPFileName)

                    If myNativeAttachmentsAlwaysWanted Then
                        mySaveasPDF = False
                    Else
                        mySaveasPDF = SaveZIPAsPDF(myOutputZIPFileName)
                    End If
                    If mySaveasPDF = False Then
                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputZIPFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        GlobalShared.MyDeleteFile(myOutputZIPFileName)
                    End If

                Else
                    ' Publisher files are the last convertible type checked before the catch-all,
                    ' and their temp path is logged before conversion.
                    If myExt = ".pub" Then

                        theStepNumber = 140

                        WriteToLog("SaveAttachmentsAsPDF ", "Process #" & ProcessInfo.ProcessNumber & " File Extension :" & myExt)

                        myTempPUBFullPath = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                        myTempPUBFullPath = myTempPUBFullPath.Replace(".tmp", myExt)
                        myRDOAttachment.SaveAsFile(myTempPUBFullPath)

                        WriteToLog("SaveAttachmentsAsPDF ", "Process #" & ProcessInfo.ProcessNumber & " myTempPUBFullPath :" & myTempPUBFullPath)

                        If myNativeAttachmentsAlwaysWanted Then
                            mySaveasPDF = False
                        Else
                            mySaveasPDF = SavePUBAsPDF(myTempPUBFullPath)
                        End If

                        If mySaveasPDF = False Then
                            'False, file will be attached in original format
                            ProcessInfo.ListOfFailedAttachments.Add(myTempPUBFullPath)
                            ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                        Else
                            ProcessInfo.ListOfOriginalAttachments.Add(myRDOAttachment.FileName)
                            GlobalShared.MyDeleteFile(myTempPUBFullPath)
                        End If
                    Else
                        'neither of the above file types are processed
                        theStepNumber = 150
                        ' Any other extension, including none, is saved and attached in its
                        ' original form with no conversion attempted. With an empty extension, the
                        ' .tmp suffix is simply removed from the temp name.
                        myOutputOtherFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                        myOutputOtherFileName = myOutputOtherFileName.Replace(".tmp", myExt)

                        myRDOAttachment.SaveAsFile(myOutputOtherFileName)

                        'False, file will be attached in original format
                        ProcessInfo.ListOfFailedAttachments.Add(myOutputOtherFileName)
                        ProcessInfo.ListOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    End If
                End If

            End If

            ' Released on every iteration, hidden attachments included, so no attachment COM
            ' reference outlives its loop pass.
            CYSUtil.YSUtil_DestroyComObject(myRDOAttachment)
            myRDOAttachment = Nothing

        Next i

        CYSUtil.YSUtil_DestroyComObject(myRDOAttachments)
        myRDOAttachments = Nothing

        Return True 'we always succeed unless there was trouble

PROC_ERR:
        Dim myMessage As String
        myMessage = "Error occurred at line " & theStepNumber & ".Process #"
        myMessage = myMessage & ProcessInfo.ProcessNumber
        myMessage = myMessage & " Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(myMessage, MsgBoxResult.Ok, "SaveAsPDFPro.SaveAttachmentsAsPDF")
        Return False

    End Function

    ''' <summary>
    ''' Sets all four page margins of the Word document to 36 points, which is half an inch at 72
    ''' points per inch. It returns False after a message box if any assignment throws, leaving any
    ''' margins already set in place.
    ''' </summary>
    Private Function ChangeMargins(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document) As Boolean

        Try

            myWordDoc.PageSetup.TopMargin = 36
            myWordDoc.PageSetup.LeftMargin = 36
            myWordDoc.PageSetup.RightMargin = 36
            myWordDoc.PageSetup.BottomMargin = 36


        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.ChangeMargins")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Reports whether the document's inline shapes hold Excel content: a chart, an OLE object
    ''' whose class type starts with Excel, or an OLE icon label containing xls. It stops at the
    ''' first match. With no match, or after an error is reported, the result stays False, the
    ''' default for a Boolean function.
    ''' </summary>
    Private Function ContainsEmbeddedExcel(ByRef myWordDoc As Microsoft.Office.Interop.Word.Document) As Boolean

        On Error GoTo PROC_ERR

        Dim myInlineShapes As Microsoft.Office.Interop.Word.InlineShapes = myWordDoc.InlineShapes
        Dim myInlineShape As Microsoft.Office.Interop.Word.InlineShape
        Dim myOLEFormat As Microsoft.Office.Interop.Word.OLEFormat
        Dim i As Integer

        For i = 1 To myInlineShapes.Count

            myInlineShape = myWordDoc.InlineShapes(i)

            ' HasChart is tested against msoFalse rather than msoTrue, so any value other than
            ' false counts as a chart.
            If myInlineShape.HasChart <> Microsoft.Office.Core.MsoTriState.msoFalse Then
                myInlineShape = Nothing
                ContainsEmbeddedExcel = True
                Exit For
            End If

            myOLEFormat = myInlineShape.OLEFormat

            If myOLEFormat IsNot Nothing Then
                If myOLEFormat.ClassType.StartsWith("Excel") Then
                    myOLEFormat = Nothing
                    myInlineShape = Nothing
                    ContainsEmbeddedExcel = True
                    Exit For
                End If

                ' Contains is case-sensitive, so an icon label with XLS in upper case does not
                ' match.
                If myOLEFormat.IconLabel.Contains("xls") Then
                    myOLEFormat = Nothing
                    myInlineShape = Nothing
                    ContainsEmbeddedExcel = True
                    Exit For
                End If

                If myOLEFormat.IconLabel.Contains("xlsx") Then
                    myOLEFormat = Nothing
                    myInlineShape = Nothing
                    ContainsEmbeddedExcel = True
                    Exit For
                End If
            End If

            myOLEFormat = Nothing
            myInlineShape = Nothing

        Next i

        myInlineShapes = Nothing

        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.ContainsEmbeddedExcel")

    End Function

    ''' <summary>
    ''' Opens the workbook in a new hidden Excel instance, exports the whole workbook to a temp PDF
    ''' and adds that PDF to ListOfAttachments. It returns True after a normal run, including when
    ''' Open returns Nothing and nothing is added. On error it shows a message, quits Excel,
    ''' releases the COM objects and returns the False set at the start.
    ''' </summary>
    Private Function SaveXLSAsPDF(ByVal excelXLSFileName As String) As Boolean

        Dim myExcelApp As Excel.Application
        Dim myWorkbooks As Excel.Workbooks
        Dim myWorkbook As Excel.Workbook
        Dim myWorksheet As Excel.Worksheet
        Dim myReadOnly As Integer = 2
        Dim myUpdateLinks As Boolean = True
        Dim myFormatType As Excel.XlFixedFormatType = Excel.XlFixedFormatType.xlTypePDF

        On Error GoTo PROC_ERR

        SaveXLSAsPDF = False

        ' CreateObject starts a separate Excel instance. The settings below keep it from showing
        ' windows, alerts or link prompts while it runs.
        myExcelApp = CreateObject("Excel.Application")
        myExcelApp.DisplayAlerts = False
        myExcelApp.ShowStartupDialog = False
        myExcelApp.ShowWindowsInTaskbar = False
        myExcelApp.AskToUpdateLinks = False
        myExcelApp.Interactive = False
        myExcelApp.Visible = False

        myWorkbooks = myExcelApp.Workbooks
        ' The arguments are positional: True goes to UpdateLinks and the integer 2 to ReadOnly.
        myWorkbook = myWorkbooks.Open(excelXLSFileName, myUpdateLinks, myReadOnly)

        Dim myPDFFileName As String
        Dim myRange As String

        If myWorkbook IsNot Nothing Then

            For Each myWorksheet In myWorkbook.Worksheets
                ' A range is built per sheet from the last used column and the last row of column
                ' 1, and is only logged; for example, a last column F and a last row 42 give
                ' A1:F42.
                myRange = "A1:" & ExcelGetLastColumn(myWorksheet)
                myRange &= ExcelGetLastRow(myWorksheet, 1)
                WriteToLog("SaveXLSAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Range: " & myRange)
            Next

            ' Set before export so Excel does not prompt about converting the file format.
            myWorkbook.DoNotPromptForConvert = True

            myPDFFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
            myPDFFileName = myPDFFileName.Replace(".tmp", ".pdf")

            myWorkbook.ExportAsFixedFormat(myFormatType, myPDFFileName)

            ' Marking the workbook saved and closing with False discards any changes Excel made on
            ' open, such as link updates, without a prompt.
            myWorkbook.Saved = True
            myWorkbook.Close(False)
            CYSUtil.YSUtil_DestroyComObject(myWorkbook)
            myWorkbook = Nothing

            ProcessInfo.ListOfAttachments.Add(myPDFFileName)
        End If

        ' Excel is quit only when it has no other open workbooks; the references are released
        ' either way.
        If myWorkbooks.Count = 0 Then
            myExcelApp.Quit()
        End If

        CYSUtil.YSUtil_DestroyComObject(myWorkbooks)
        myWorkbooks = Nothing
        CYSUtil.YSUtil_DestroyComObject(myExcelApp)
        myExcelApp = Nothing

        Return True

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveXLSAsPDF")
        ' Excel is quit and released here too, so no hidden instance is left running.
        If myExcelApp IsNot Nothing Then myExcelApp.Quit()
        CYSUtil.YSUtil_DestroyComObject(myWorkbook)
        CYSUtil.YSUtil_DestroyComObject(myWorkbooks)
        CYSUtil.YSUtil_DestroyComObject(myExcelApp)

    End Function

End Class
End Namespace
