' Converts single attachment files to PDF inside the partial CProcessPDF class, and adds helpers
' for Excel bounds, unique file names, PDF form field counts, logging and file-lock checks.
' SavePPTAsPDF, SavePUBAsPDF and SaveTXTAsPDF each export to a GUID-named temporary .pdf and
' append its path to ProcessInfo.ListOfAttachments. SaveZIPAsPDF extracts archive entries to
' temporary files and sends each back through these converters by extension, recursing for nested
' archives. PowerPoint, Publisher and Word are driven through COM interop, and GIF files are first
' rewritten as JPEG through Leptonica. Failures are reported in a message box that carries
' ProcessInfo.ProcessNumber and a step counter.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Gnostice
Imports InfoBox
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO


Imports C1.C1Zip
Imports C1.Win.C1Input


Imports ElnetoShared
Imports System.Collections.Generic
Imports ElnetoInterfaceEngine
Imports SaveAsPDFPro.SaveAsPDFShared
Imports SaveAsPDFPro.SaveAsPDFShared.GlobalShared

Namespace SaveAsPDFPro
Partial Public Class CProcessPDF




    ''' <summary>
    ''' Reads an Excel file and return the last column
    ''' </summary>
    ''' <param name="myExcelWorkSheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ExcelGetLastColumn(ByVal myExcelWorkSheet As Excel.Worksheet) As String
        ' Finds the letter of the last column whose row-1 header cell has text. It starts at the
        ' used range's column count and moves right one column per pass while the header text is
        ' non-empty. The first empty or unreadable header ends the loop, and the count steps back
        ' one. Example: the used range spans A:C, so C1 is tested and has text, then D1 is tested
        ' and is empty, so NumCol ends at 3.
        Dim myCell As Excel.Range
        Dim TheText As String
        Dim NumCol As Integer
        Dim i As Boolean = True

        Err.Clear()

        ' Resume Next lets a failed cell read fall through to the Err.Number test instead of
        ' raising, and that test is what ends the loop on COM errors.
        On Error Resume Next

        NumCol = myExcelWorkSheet.UsedRange.Columns.Count

        Do While i

            myCell = myExcelWorkSheet.Cells(1, NumCol)
            TheText = myCell.Text

            ' If the very first header tested is empty, the result is one column left of the used
            ' range. Example: used range A:C with C1 empty gives "B".
            If Err.Number = 0 Then
                If TheText Is Nothing Then

                    NumCol -= 1
                    i = False
                    Exit Do
                Else
                    If TheText = "" Then
                        NumCol -= 1
                        i = False
                        Exit Do
                    End If
                End If

            Else
                ' A failed read counts the column just tried as past the end, so the previous
                ' column is kept.
                NumCol -= 1
                i = False
                Exit Do

            End If

            NumCol += 1

            myCell = Nothing
        Loop

        'make sure we reset any errors clear 
        'the error object
        Err.Clear()

        ' NumCol ends at the last non-empty header cell found walking right from the used-range
        ' count. Columns count from 1, so NumCol = 3 gives "C" and NumCol = 28 gives "AB".
        Dim ColumnLetters As String = ""
        Do While NumCol > 0
            ColumnLetters = Chr(Asc("A") + (NumCol - 1) Mod 26) & ColumnLetters
            NumCol = (NumCol - 1) \ 26
        Loop
        Return ColumnLetters

    End Function
    ''' <summary>
    ''' Read an Excel sheet and return the last row
    ''' </summary>
    ''' <param name="myExcelWorkSheet"></param>
    ''' <param name="columnEmailAddressIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ExcelGetLastRow(ByVal myExcelWorkSheet As Excel.Worksheet,
                                     ByVal columnEmailAddressIndex As Integer) As Integer

        ' Returns the last data row as judged by the email column. The row count comes from the
        ' used range, and it is raised by one when every header cell in row 1 is blank. The result
        ' then drops by one if the email cell at that row is empty. Example: 10 used rows, headers
        ' present, email cell in row 10 empty, result 9.
        Dim myCell As Excel.Range
        Dim TheText As String
        Dim j As Integer
        Dim numRows As Integer

        Dim NumCol As Integer
        Dim BlankCols As Integer

        Err.Clear()
        On Error Resume Next
        'determine last column and set BlankCols equal to 0
        NumCol = myExcelWorkSheet.UsedRange.Columns.Count
        BlankCols = 0
        'get number of blank header cells in the first row
        For j = 1 To NumCol
            myCell = myExcelWorkSheet.Cells(1, j)
            TheText = myCell.Text

            If TheText Is Nothing Then
                BlankCols += 1
            Else
                If TheText = "" Then
                    BlankCols += 1
                End If
            End If
        Next
        ' With all headers blank, the extra row lets the empty-email check below bring the result
        ' back to the plain used-range row count when the row past the range is empty.
        If BlankCols = NumCol Then
            numRows = myExcelWorkSheet.UsedRange.Rows.Count + 1
        Else
            numRows = myExcelWorkSheet.UsedRange.Rows.Count
        End If
        myCell = myExcelWorkSheet.Cells(numRows, columnEmailAddressIndex)
        TheText = myCell.Text
        ' If the email column at that row is empty, the row before is returned. On a read
        ' error, numRows is returned as it is.
        If Err.Number = 0 Then
            If TheText = "" Then
                ExcelGetLastRow = numRows - 1
            Else

                ExcelGetLastRow = numRows

            End If
        Else

            ExcelGetLastRow = numRows

        End If

        'make sure we reset any errors clear 
        'the error object
        Err.Clear()


    End Function

#Region "File Type: PowerPoint"
    ''' <summary>
    ''' Save a PowerPoint as a PDF
    ''' </summary>
    ''' <param name="powerpointPPTFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SavePPTAsPDF(ByVal powerpointPPTFileName As String) As Boolean

        ' Any failure jumps to L0, which reports the step and lets the function end with the False
        ' assigned below.
        On Error GoTo L0

        'Declare and instantiate variable for the application
        Dim pptApp As Microsoft.Office.Interop.PowerPoint.Application
        Dim pptPres As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim pdfFormat As Microsoft.Office.Interop.PowerPoint.PpFixedFormatType
        Dim docIntent As Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent
        Dim tName As String
        Dim currentStep As Integer = 2
        SavePPTAsPDF = False

        'Open PowerPoint
        pptApp = New Microsoft.Office.Interop.PowerPoint.Application
        ' Alerts are set to none so PowerPoint raises no dialogs during the open and export.
        pptApp.DisplayAlerts =
            Microsoft.Office.Interop.PowerPoint.PpAlertLevel.ppAlertsNone

        'Open the PowerPoint presentation
        pptPres = pptApp.Presentations.Open(powerpointPPTFileName, MsoTriState.msoTrue,
            MsoTriState.msoFalse, MsoTriState.msoFalse)

        ' Open was called with ReadOnly true, Untitled false and WithWindow false, so the export
        ' does not write to the source file.
        If pptPres IsNot Nothing Then
            'Save the file as a PDF
            tName = ElnetoShared.CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
            ' The GUID temp name ends in .tmp, and swapping that extension gives a unique .pdf
            ' path for the export to write.
            tName = tName.Replace(".tmp", ".pdf")

            currentStep = 4
            docIntent = Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint
            pdfFormat =
            Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF


            ' Every slide (ppPrintAll) is exported as slides, not handouts, at print intent, into
            ' the temp PDF.
            pptPres.ExportAsFixedFormat(tName, pdfFormat, docIntent, MsoTriState.msoFalse,
                Microsoft.Office.Interop.PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
                Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputSlides, MsoTriState.msoFalse,
                Nothing,
                Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll, "", False, True, True, True, False)


            currentStep = 6
            ' Marking the presentation saved lets Close run without a save prompt even though
            ' nothing was written back.
            pptPres.Saved = MsoTriState.msoTrue
            pptPres.Close()

            ElnetoShared.CYSUtil.YSUtil_DestroyComObject(pptPres)
            pptPres = Nothing


            ' The new PDF joins ProcessInfo.ListOfAttachments, the same list the zip handler and
            ' the other converters fill.
            ProcessInfo.ListOfAttachments.Add(tName)
        End If

        currentStep = 8
        ' PowerPoint is quit only when no presentation is left open in this application object.
        If pptApp.Presentations.Count = 0 Then pptApp.Quit()
        pptApp = Nothing

        Return True

L0:
        ' The message reports currentStep (2, 4, 6 or 8), which marks how far the conversion got
        ' rather than a source line.
        ElnetoShared.CYSUtil.YSUtil_MsgBox(
            "Error occurred at line " & currentStep & "." & "Process #" & ProcessInfo.ProcessNumber & " Reason: " &
            Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SavePPTAsPDF")

    End Function

#End Region


#Region "File Type: GIF"
    ''' <summary>
    ''' Convert GIF file to PDF file
    ''' </summary>
    ''' <param name="graphicsIMGFileName">GIF file name</param>
    ''' <returns>Boolean value if the file has been saved to PDF</returns>
    ''' <remarks></remarks>
    Private Function SaveGIFAsPDF(ByVal graphicsIMGFileName As String) As Boolean
        On Error GoTo L0

        Dim currentStep As Integer = 2
        SaveGIFAsPDF = False
        Dim graphicsJPGFileName As String


        currentStep = 4
        ' An empty name from ConvertToJPeg means it already reported a failure, so the function
        ' returns its initial False. Otherwise the JPEG copy is handed to SaveIMGAsPDF, whose
        ' result is returned.
        graphicsJPGFileName = ConvertToJPeg(graphicsIMGFileName)
        If graphicsJPGFileName <> "" Then
            currentStep = 6
            Return SaveIMGAsPDF(graphicsJPGFileName)
        End If

        Exit Function
L0:
        ElnetoShared.CYSUtil.YSUtil_MsgBox(
            "Error occurred at line " & currentStep & "." & "Process #" & ProcessInfo.ProcessNumber & " Reason: " &
            Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveGIFAsPDF")

    End Function

#End Region
#Region "File Type: PUB"
    ''' <summary>
    ''' Save a Publisher file to PDF
    ''' </summary>
    ''' <param name="publicationFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SavePUBAsPDF(ByVal publicationFileName As String) As Boolean
        'Declare and instantiate variable for the application
        Dim pubApp As Microsoft.Office.Interop.Publisher.Application
        Dim pubDoc As Microsoft.Office.Interop.Publisher.Document
        Dim currentStep As Integer
        Dim tName As String
        Dim retValue = False
        ' retValue becomes True only after the export and the list add succeed, so an exception
        ' before that returns False. The closing log line is written either way.
        Try
            WriteToLog("SavePUBAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Saving the publisher file to pdf")
            currentStep = 2

            'Open Publisher
            pubApp = New Microsoft.Office.Interop.Publisher.Application

            'Open the Publisher file to save as PDF
            pubDoc = pubApp.Open(publicationFileName, True, True,
                                 Microsoft.Office.Interop.Publisher.PbSaveOptions.pbDoNotSaveChanges)

            currentStep = 4

            ' The publication was opened read-only with pbDoNotSaveChanges, so closing it leaves
            ' the source unchanged.
            If pubDoc IsNot Nothing Then
                currentStep = 8
                'Save the file as a PDF
                tName = ElnetoShared.CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
                tName = tName.Replace(".tmp", ".pdf")

                currentStep = 10
                ' The export covers page 1 through pubDoc.Pages.Count at printing intent.
                pubDoc.ExportAsFixedFormat(Microsoft.Office.Interop.Publisher.PbFixedFormatType.pbFixedFormatTypePDF,
                                           tName, Microsoft.Office.Interop.Publisher.PbFixedFormatIntent.pbIntentPrinting,
                                           True, 300, 450, 1200, 1800, 1, pubDoc.Pages.Count, 1, False,
                                           Microsoft.Office.Interop.Publisher.PbPrintStyle.pbPrintStyleDefault, False,
                                           False, False)

                currentStep = 12
                ProcessInfo.ListOfAttachments.Add(tName)
                WriteToLog("SavePUBAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Count" & ProcessInfo.ListOfAttachments.Count)
                retValue = True
                ' retValue is already True here, so an exception from Close still shows the
                ' message but the function reports success.
                pubDoc.Close()
                pubDoc = Nothing

            End If
        Catch ex As Exception
            ElnetoShared.CYSUtil.YSUtil_MsgBox(
                "Error occurred at line " & currentStep & "." & "Process #" & ProcessInfo.ProcessNumber & " Reason: " &
                ex.GetBaseException.ToString, MsgBoxResult.Ok, "SaveAsPDFPro.SavePUBAsPDF")
        End Try
        WriteToLog("SavePUBAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Saved the publisher file to pdf")
        Return retValue
    End Function
#End Region
#Region "File Type: TXT"

    ''' <summary>
    ''' Save a TXT as a PDF file
    ''' </summary>
    ''' <param name="plainTXTFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveTXTAsPDF(ByVal plainTXTFileName As String) As Boolean
        ' Word is started only when ProcessInfo.WordApp is unset, and it is left running
        ' afterward. Only the document is closed.
        On Error GoTo L0

        SaveTXTAsPDF = False

        'Open a word doc where the txt will be copied
        If ProcessInfo.WordApp Is Nothing Then OpenWord()
        Dim wrdDoc = OpenWordDoc(plainTXTFileName, False)

        'Save the file as a PDF
        If wrdDoc IsNot Nothing Then
            Dim tName As String
            Dim wrdFormat As Microsoft.Office.Interop.Word.WdSaveFormat

            tName = ElnetoShared.CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
            tName = tName.Replace(".tmp", ".pdf")

            wrdFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatPDF

            ' The fifth SaveAs argument is AddToRecentFiles, passed False. wdFormatPDF makes Word
            ' write the temp path as PDF.
            wrdDoc.SaveAs(tName, wrdFormat, , , False)
            wrdDoc.Saved = True
            ' Setting Saved to True and then calling Close(False) discards the opened text
            ' document without a prompt and without writing it back.
            wrdDoc.Close(False)


            ElnetoShared.CYSUtil.YSUtil_DestroyComObject(wrdDoc)
            wrdDoc = Nothing


            ProcessInfo.ListOfAttachments.Add(tName)
        Else
            'DOCUMENT COULD NOT BE OPENED: False keeps the file in its original format.
            Return False
        End If

        ' Return keeps success out of the L0 handler.
        Return True
L0:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description,
               MsgBoxResult.Ok, "SaveAsPDFPro.SaveTXTAsPDF")


    End Function

#End Region

#Region "File Type: ZIP"
    ''' <summary>
    ''' Extracts eligible zip entries to temp files, converts each by extension, then deletes the
    ''' extracted non-PDF copies. It returns the last conversion's result and stops at the first
    ''' failure. A path that is not a zip, or an archive with no eligible entries, returns False.
    ''' </summary>
    Private Function SaveZIPAsPDF(ByVal zipFileName As String) As Boolean
        Dim retValue As Boolean

        On Error GoTo L0

        SaveZIPAsPDF = False
        Dim theZipFileName As String
        Dim zipFile As C1.C1Zip.C1ZipFile
        Dim zipEntry As C1.C1Zip.C1ZipEntry
        Dim zipEntries As C1.C1Zip.C1ZipEntryCollection
        Dim zCount As Integer
        Dim tName, tFileName, tExtension As String
        ' The two lists are parallel by index. ListOfOriginalFiles holds the entry name and
        ' ListOfConvertedFiles holds the extracted temp path at the same position. The .msg
        ' dispatch and the original-name bookkeeping depend on that pairing.
        Dim ListOfOriginalFiles As New ArrayList
        Dim ListOfConvertedFiles As New ArrayList

        theZipFileName = zipFileName
        If C1.C1Zip.C1ZipFile.IsZipFile(theZipFileName) Then

            WriteToLog("SaveZIPAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Zip file candidate: " & theZipFileName)

            zipFile = New C1.C1Zip.C1ZipFile(theZipFileName)

            zipEntries = zipFile.Entries
            For zCount = 0 To zipEntries.Count - 1
                tName = ElnetoShared.CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")

                zipEntry = zipEntries(zCount)
                If zipEntry IsNot Nothing Then
                    WriteToLog("SaveZIPAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Zip entry candidate: " & zipEntry.FileName & " (" & zipEntry.Attributes & ", " & zipEntry.IsEncrypted & ")")

                    ' An entry passes when it has the Normal or Archive attribute or no attributes
                    ' at all. For example, an entry carrying only the Directory bit is skipped.
                    ' Encrypted entries are skipped as well.
                    If ((zipEntry.Attributes And FileAttributes.Normal) > 0) Or ((zipEntry.Attributes And FileAttributes.Archive) > 0) Or (zipEntry.Attributes = 0) Then
                        If Not (zipEntry.IsEncrypted) Then
                            WriteToLog("SaveZIPAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Zip entry candidate: " & zipEntry.FileName)

                            tFileName = zipEntry.FileName
                            ListOfOriginalFiles.Add(tFileName)
                            tExtension = System.IO.Path.GetExtension(tFileName)
                            ' The temp name takes the entry's own extension so the dispatch below
                            ' can pick a converter. Example: entry docs/a.xlsx is extracted to the
                            ' GUID temp name ending in .xlsx.
                            tFileName = tName.Replace(".tmp", tExtension)

                            zipEntry.Extract(tFileName)
                            ListOfConvertedFiles.Add(tFileName)
                        End If
                    End If
                End If
                zipEntry = Nothing
            Next
            zipEntries = Nothing

            zipFile.Close()
            zipFile = Nothing
        End If

        Dim zListCounter = 0
        WriteToLog("SaveZIPAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Total zip entry candidates: " & ListOfConvertedFiles.Count)


        For zCount = 0 To ListOfConvertedFiles.Count - 1

            'Here file type attachments are processed.
            tFileName = ListOfConvertedFiles(zCount)

            If ProcessInfo.PDFEvents Then RaiseEvent ProgressName("Zipped Attachment: " & tFileName)

            WriteToLog("SaveZipAsPDF", "Process #" & ProcessInfo.ProcessNumber & " Working on " & tFileName)

            tExtension = System.IO.Path.GetExtension(tFileName)
            tExtension = tExtension.ToLower
            ' An extracted PDF needs no conversion. The temp file itself is attached, and the
            ' cleanup loop keeps it.
            If tExtension = ".pdf" Then
                ProcessInfo.ListOfAttachments.Add(tFileName)
                retValue = True
            Else

                ' Comparisons use the lower-cased extension, so .DOCX and .docx route alike. An
                ' unmatched extension yields False and stops the loop.
                If tExtension = ".htm" Or tExtension = ".html" Or tExtension = ".rtf" Or tExtension = ".doc" Or tExtension = ".docx" Then
                    retValue = SaveDOCAsPDF(tFileName)
                ElseIf tExtension = ".xls" Or tExtension = ".xlsx" Or tExtension = ".xlsm" Or tExtension = ".csv" Then
                    retValue = SaveXLSAsPDF(tFileName)
                ElseIf tExtension = ".ppt" Or tExtension = ".pptx" Then
                    retValue = SavePPTAsPDF(tFileName)
                ElseIf tExtension = ".jpg" Or tExtension = ".jpeg" Or tExtension = ".gif" Or tExtension = ".tif" Or tExtension = ".tiff" Or tExtension = ".png" Or tExtension = ".bmp" Or tExtension = ".fax" Or tExtension = ".emf" Or tExtension = ".psd" Or tExtension = ".pcd" Or tExtension = ".pcx" Or tExtension = ".pnm" Or tExtension = ".tga" Or tExtension = ".tla" Or tExtension = ".wbmp" Or tExtension = ".wmf" Then
                    retValue = SaveIMGAsPDF(tFileName)
                ElseIf tExtension = ".txt" Or tExtension = ".vcf" Then
                    retValue = SaveTXTAsPDF(tFileName)
                ElseIf tExtension = ".msg" Then
                    ' Message files receive the original entry name as well as the temp path.
                    retValue = SaveMSGAsPDF(tFileName, ListOfOriginalFiles(zCount))
                ElseIf tExtension = ".zip" Then
                    ' A nested zip recurses into this same function, which does its own extraction
                    ' and cleanup.
                    retValue = SaveZIPAsPDF(tFileName)
                ElseIf tExtension = ".pub" Then
                    retValue = SavePUBAsPDF(tFileName)
                Else
                    retValue = False
                End If
            End If

            ' A failure ends the loop, and attachments already added stay in
            ' ProcessInfo.ListOfAttachments.
            If retValue = False Then Exit For
            tFileName = ListOfOriginalFiles(zCount)
            ' The original name is recorded for each converted entry except .msg ones.
            If tExtension <> ".msg" Then

                ProcessInfo.ListOfOriginalAttachments.Add(tFileName)
            End If

        Next

        'delete files not in PDF format
        For zCount = 0 To ListOfConvertedFiles.Count - 1
            tFileName = ListOfConvertedFiles(zCount)
            ' PDFs stay because they were attached as they are. Every other extracted copy is
            ' deleted, since its conversion wrote a separate temp PDF.
            If tFileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then

            Else
                MyDeleteFile(tFileName)
            End If
        Next
        Return retValue

L0:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description,
               MsgBoxResult.Ok, "SaveAsPDFPro.SaveZIPAsPDF")
        ' An error while extracting leaves the zip open: close it and delete what was extracted.
        If zipFile IsNot Nothing Then
            zipFile.Close()
            For Each tFileName In ListOfConvertedFiles
                MyDeleteFile(tFileName)
            Next
        End If

    End Function

    ''' <summary>
    ''' Reads any image Leptonica can decode and writes it as a JPEG at a new GUID temp path. It
    ''' returns that path, or an empty string after showing the error.
    ''' </summary>
    Public Function ConvertToJPeg(ByVal FilePath As String) As String
        Dim tName As String
        Dim pix As Leptonica.Pix = Nothing

        Try
            tName = ElnetoShared.CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
            tName = tName.Replace(".tmp", ".jpeg")

            pix = Leptonica.Pix.Read(FilePath)
            Dim format As Leptonica.ImageFileFormatTypes = Leptonica.Pix1.pixGetInputFormat(pix)
            'The value 2 is an enumeration for a jpeg file
            Leptonica.WriteFile.pixWrite(tName, pix,
                                         Leptonica.ImageFileFormatTypes.IFF_JFIF_JPEG)
            pix.Dispose()

            Return tName
        Catch ex As Exception
            ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & ex.Message,
                          MsgBoxResult.Ok, "SaveAsPDFPro.ConvertToJPeg")
            ' pix is still Nothing when Read itself threw, and then there is nothing to release.
            If pix IsNot Nothing Then pix.Dispose()

            Return ""
        End Try
    End Function
#End Region

#Region "Pretty Important Shared Functions"
    ''' <summary>
    ''' This function accepts a full path name for passing through a shared list. If the full path exists then this routine checks for its existence then adds it to the list with an unique index.
    ''' </summary>
    ''' <param name="fullPathName"></param>
    ''' <returns>If the file exists already in the shared list then a new unique name will be returned.</returns>
    ''' <remarks></remarks>
    Private Shared Function GetUniqueFileName(ByVal fullPathName As String) As String
        ' A name counts as free only when no file exists there and m_FileNames does not already
        ' hold it. m_FileNames is shared across instances. Candidates insert
        ' m_GetUniqueFileNameSeparator and a counter before the extension. Example: with out\a.pdf
        ' taken, the loop tries a plus the separator plus 1 with .pdf, then 2, and so on. The
        ' chosen name is added to m_FileNames, which reserves it for later calls even if no file
        ' is created.
        Dim MyReply As Boolean = True
        On Error GoTo L0

        Dim theFullPathFileName As String
        Dim v, dir, filename, extension As String

        theFullPathFileName = fullPathName
        v = 0
        dir = Path.GetDirectoryName(theFullPathFileName)
        filename = Path.GetFileNameWithoutExtension(theFullPathFileName)
        extension = Path.GetExtension(theFullPathFileName)
        MyReply = m_FileNames.Contains(theFullPathFileName)
        ' Or evaluates both tests on each pass, and the loop stops at the first counter value that
        ' is free both on disk and in the list.
        While My.Computer.FileSystem.FileExists(theFullPathFileName) Or MyReply = True
            v += 1

            theFullPathFileName = dir & System.IO.Path.DirectorySeparatorChar & filename & m_GetUniqueFileNameSeparator & v & extension

            MyReply = m_FileNames.Contains(theFullPathFileName)
        End While

        GetUniqueFileName = theFullPathFileName
        m_FileNames.Add(theFullPathFileName)

        Exit Function
L0:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred. Reason: " & Err.Description,
               MsgBoxResult.Ok, "SaveAsPDFPro.GetUniqueFileName")
    End Function

#End Region
#Region "PDF Work"

    ''' <summary>
    ''' Count the form fields of a PDF document.
    ''' </summary>
    ''' <param name="myPDFDocument">PDF docuemnt object</param>
    ''' <returns>The number of form fields in the document</returns>
    ''' <remarks></remarks>
    Private Function FetchFormFieldsCount(ByVal myPDFDocument As Gnostice.PDFOne.PDFDocument) As Integer

        ' Asks PDFOne for every form field with "-" as the argument and returns the size of the
        ' resulting list. If the call errors or returns Nothing, the function keeps its default of
        ' 0.
        Dim myFieldName As ArrayList = Nothing

        On Error Resume Next


        myFieldName = myPDFDocument.GetAllFormFields("-")

        If myFieldName IsNot Nothing Then
            FetchFormFieldsCount = myFieldName.Count

        End If
        'make sure we reset any errors clear 
        'the error object
        Err.Clear()

    End Function

#End Region


#Region "Log File"
    ''' <summary>
    ''' Creates a new CLog for each message and tags every entry with SaveAsPDFPro and the caller's
    ''' module name.
    ''' </summary>
    Sub WriteToLog(ByRef moduleName As String, ByRef message As String)
        Dim logger As New CLog
        logger.SaveMessage("SaveAsPDFPro", moduleName, message, False)
        logger = Nothing
    End Sub
#End Region
    ''' <summary>
    ''' Tests whether the file can be opened for reading with FileShare.None, which fails while
    ''' another handle holds it. Any exception, including a missing file, gives False. True means
    ''' the exclusive open and close both succeeded.
    ''' </summary>
    Public Function IsDone(ByVal ThePath As String) As Boolean
        Try
            Dim theFile As FileStream = File.Open(ThePath, FileMode.Open, FileAccess.Read, FileShare.None)
            theFile.Close()
        Catch ex As System.IO.IOException
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class

End Namespace
