' Saves a Word document as a PDF file and can then rewrite that PDF with a different compression
' level or PDF version. SafeSaveAsPDF sets the paper size and writes the PDF.
' AdjustCompressionLevelAndPDFVersion loads an existing PDF file with Gnostice PDFOne, applies the
' requested settings and saves it back to the same file. Neither method throws: both show a
' message box with the process number and return a Boolean result.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports MSWord = Microsoft.Office.Interop.Word
Imports ElnetoTimers.CTMRTimerList
Imports System.ComponentModel


Namespace SaveAsPDFPro
Partial Public Class CProcessPDF

    ''' <summary>
    ''' Returns True when either SaveAs or the ExportAsFixedFormat fallback succeeds, and False only
    ''' when both fail.
    ''' </summary>
    Private Function SafeSaveAsPDF(ByVal myWordDoc As MSWord.Document, ByVal myPDFEmailFilePath As String, ByVal myPaperSize As MSWord.WdPaperSize) As Boolean
        ' Any error, including one from the page setup, is skipped rather than raised, so the
        ' checks on Err.Number are the only error handling.
        On Error Resume Next
        Err.Clear()
        Dim retSaveStatus As Boolean = True
        Dim myPageSetup As MSWord.PageSetup
        Dim wsf As MSWord.WdSaveFormat
        Dim wpdf As MSWord.WdExportFormat
        myPageSetup = myWordDoc.PageSetup
        myPageSetup.PaperSize = myPaperSize
        wsf = MSWord.WdSaveFormat.wdFormatPDF
        ' Clears any error left by setting the paper size, so that only a failed SaveAs leads to
        ' the fallback.
        Err.Clear()
        myWordDoc.SaveAs(FileName:=myPDFEmailFilePath, FileFormat:=wsf, AddToRecentFiles:=False)
        ' On failure the message box is shown before the second attempt, so the user may be
        ' notified even when the export then succeeds.
        If Err.Number <> 0 Then
            Dim MsgLine As String
            MsgLine = "Error occurred:  Process #" & Me.ProcessInfo.ProcessNumber & " Could not save as PDF.   Reason: " & Err.Description & _
                    "; Saving to " & myPDFEmailFilePath & "; Continuing..."
            ElnetoShared.CYSUtil.YSUtil_MsgBox(MsgLine, MsgBoxResult.Ok, "SaveAsPDFPro.SafeSaveAsPDF")
            Err.Clear()
            wpdf = MSWord.WdExportFormat.wdExportFormatPDF
            ' With Range set to the whole document, From and To should not limit the pages that
            ' are exported.
            myWordDoc.ExportAsFixedFormat(OutputFileName:=myPDFEmailFilePath _
                                , ExportFormat:=wpdf _
                                , OpenAfterExport:=False _
                                , OptimizeFor:=MSWord.WdExportOptimizeFor.wdExportOptimizeForPrint _
                                , Range:=MSWord.WdExportRange.wdExportAllDocument _
                                , From:=1 _
                                , To:=1 _
                                , Item:=MSWord.WdExportItem.wdExportDocumentContent _
                                , IncludeDocProps:=False _
                                , KeepIRM:=True _
                                , CreateBookmarks:=MSWord.WdExportCreateBookmarks.wdExportCreateNoBookmarks _
                                , DocStructureTags:=True _
                                , BitmapMissingFonts:=True _
                                , UseISO19005_1:=False _
                                )
            If Err.Number <> 0 Then
                MsgLine = "Error occurred:  Process #" & Me.ProcessInfo.ProcessNumber & " Could not save as PDF.   Reason: " & Err.Description & "; Saving to " & _
                            myPDFEmailFilePath
                ElnetoShared.CYSUtil.YSUtil_MsgBox(MsgLine, MsgBoxResult.Ok, "SaveAsPDFPro.SafeSaveAsPDF")
                retSaveStatus = False
            End If
        End If
        ' Drops the reference to the PageSetup object on both the success and the failure path.
        myPageSetup = Nothing
        Return retSaveStatus
    End Function

    ''' <summary>
    ''' Returns True without opening the file when both arguments are "Default". Any value not
    ''' listed in a Select Case leaves that setting unchanged, and the file is still saved.
    ''' </summary>
    Private Function AdjustCompressionLevelAndPDFVersion(ByVal pdfFileName As String, ByVal compressionLevel As String, ByVal pdfVersion As String) As Boolean
        On Error GoTo abnormalExit
        Dim pdfDisPose As Boolean = False
        Dim myPDFDoc1 As Gnostice.PDFOne.PDFDocument
        Dim x As Integer
        If (compressionLevel <> "Default") Or (pdfVersion <> "Default") Then
            myPDFDoc1 = New Gnostice.PDFOne.PDFDocument("YOUR-GNOSTICE-LICENSE-KEY")
            ' x records the last step reached, and the error handler reports it as the line where
            ' the failure happened.
            x = 32
            myPDFDoc1.Load(pdfFileName)
            x = 34
            Select Case compressionLevel
                Case "Default"
                    ' Compression level don't change
                Case "Best"
                    myPDFDoc1.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Best
                Case "Normal"
                    myPDFDoc1.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Normal
                Case "Low"
                    myPDFDoc1.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Low
                Case "Lowest"
                    myPDFDoc1.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Lowest
            End Select
            x = 36
            Select Case pdfVersion
                Case "Default"
                    ' PDF version doesn' change
                Case "v1.4"
                    myPDFDoc1.Version = Gnostice.PDFOne.PDFVersion.v1_4
                Case "v1.5"
                    myPDFDoc1.Version = Gnostice.PDFOne.PDFVersion.v1_5
                Case "v1.6"
                    myPDFDoc1.Version = Gnostice.PDFOne.PDFVersion.v1_6
            End Select
            ' Modify output pdf parameters above
            ' and save output.
            x = 37
            ' Save with no file name writes the result back to pdfFileName, replacing the file
            ' that was loaded.
            myPDFDoc1.Save()
            x = 38
            myPDFDoc1.Close()
            myPDFDoc1.Dispose()
            myPDFDoc1 = Nothing
        End If
        Return True

' Reached from any failing step, including the constructor or Load.
abnormalExit:
        Dim msgline As String = "Error occurred at line " & x & ".Process #" & _
        ProcessInfo.ProcessNumber & " Reason: " & Err.Description
        ElnetoShared.CYSUtil.YSUtil_MsgBox(msgline, , "SaveAsPDFPro.AdjustCompressionAndVersion")
        ' The variable is Nothing when the failure happens before the document is created, so
        ' Close and Dispose are called only on a document that exists.
        If Not myPDFDoc1 Is Nothing Then
            myPDFDoc1.Close()
            myPDFDoc1.Dispose()
        End If
        Return False
    End Function
End Class
End Namespace
