' Converts Outlook messages and their attachments into PDF files through Office automation (Word,
' Excel, PowerPoint, Publisher), the Gnostice PDF libraries, C1Zip and an external TIFF helper,
' then combines the results into portfolios or single merged files. Callers inject the Redemption
' session, the Outlook application, the language strings and a CRule through write-only
' properties. The rule must be set before most methods run, because nearly every step reads its
' settings. SaveAttachmentsAsPDF saves each attachment to a temp file and dispatches on its
' extension to a per-type converter. Converted PDFs accumulate in m_listOfAttachments, and
' attachments kept in native form go to the failed lists, ready for CreatePDFPortfolio or
' CreateMonolithicPDF. Errors are mostly caught, shown through YSUtil_MsgBox and turned into a
' False or empty return instead of being rethrown.
Imports System.IO
Imports System.Text.RegularExpressions

Imports Gnostice.PDFOne
Imports C1.C1Zip

Imports Redemption
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports Microsoft.Office.Interop

Namespace SaveAsPDFPro.SaveAsPDFShared
''' <summary>
''' Holds per-run state: the injected session and rule, one shared Word instance, and five lists.
''' The lists must already hold ArrayList instances before SaveAttachmentsAsPDF or the converters
''' run, since they are appended to without checks.
''' </summary>
Public Class CSaveManager
    Private Const PROCESS_ALL_ACCESS As Int32 = &H1F0FFF

    ''' <summary>
    ''' ANSI entry point of the shell's open-file call. ConvertToTiff uses it to launch the helper
    ''' executable with a show command of 0, which starts it without a visible window.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" _
    Alias "ShellExecuteA" _
    (ByVal hWnd As Integer, _
    ByVal lpOperation As String, _
    ByVal lpFile As String, _
    ByVal lpParameters As String, _
    ByVal lpDirectory As String, _
    ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Read by FetchMailboxOwnerName and FillDocInfo for the current user and Windows user names,
    ''' so it must be assigned through RDOSession before either runs.
    ''' </summary>
    Private m_RDOSession As Redemption.RDOSession
    Private m_olApp As Microsoft.Office.Interop.Outlook.Application
    Private m_langStrings As Collection

    ''' <summary>
    ''' Supplies every configurable choice: layout, save folder, compression, PDF version, rename
    ''' template, the native-attachment option and the monolithic file name. Methods dereference it
    ''' without a Nothing check.
    ''' </summary>
    Private m_rule As CRule
    ''' <summary>
    ''' Created on demand by OpenWord, the first time SaveTXTAsPDF finds it empty, and reused for
    ''' later documents. CloseWord restores the user's Word options, quits and clears it.
    ''' </summary>
    Private m_wordApp As Word.Application
    ''' <summary>
    ''' Temp-file paths of PDFs ready to be combined. The PDF branch of SaveAttachmentsAsPDF and the
    ''' Excel, PowerPoint, Publisher, text and zip converters append here.
    ''' </summary>
    Private m_listOfAttachments As ArrayList
    ''' <summary>
    ''' Original attachment file names (or zip entry names) that converted successfully. It is not
    ''' index-aligned with m_listOfAttachments, because SaveAttachmentsAsPDF adds names here while
    ''' several converters add their output paths there themselves.
    ''' </summary>
    Private m_listOfOriginalAttachments As ArrayList
    ''' <summary>
    ''' Temp paths of attachments kept in their native format, either because conversion failed, the
    ''' type is unsupported or the rule asks for native attachments.
    ''' </summary>
    Private m_listOfFailedAttachments As ArrayList
    ''' <summary>
    ''' Original file names matching m_listOfFailedAttachments, except that a failed .msg attachment
    ''' adds its temp path to the failed list but no name here.
    ''' </summary>
    Private m_listOfOriginalFailedAttachments As ArrayList
    Private m_listOfDeletePDFAfterProcessing As ArrayList
    ''' <summary>
    ''' Raised once per visible attachment with "Attachment: " plus its file name, and once per
    ''' extracted zip entry with "Zipped Attachment: " plus the temp path, so a UI can show what is
    ''' being worked on.
    ''' </summary>
    Public Event Progress(ByVal workingOnFilename As String)
    Public Sub Dispose()
        Finalize()
    End Sub

    WriteOnly Property RDOSession() As Redemption.RDOSession
        Set(ByVal value As Redemption.RDOSession)
            m_RDOSession = value
        End Set
    End Property

    WriteOnly Property OutlookApplication() As Microsoft.Office.Interop.Outlook.Application
        Set(ByVal value As Microsoft.Office.Interop.Outlook.Application)
            m_olApp = value
        End Set
    End Property

    WriteOnly Property LangStrings() As Collection
        Set(ByVal value As Collection)
            m_langStrings = value
        End Set
    End Property

    ''' <summary>
    ''' The old reference is dropped and the new one stored; no copy of the rule is made, so later
    ''' changes to the caller's CRule are seen here.
    ''' </summary>
    WriteOnly Property Rule() As CRule
        Set(ByVal value As CRule)
            If (Not (m_rule Is Nothing)) Then
                m_rule = Nothing
            End If
            m_rule = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a PDF portfolio from the given files, or adds them to an existing one. The caller's
    ''' list is sorted in place and, when the target exists, temporarily prefixed with the target
    ''' path. The result is True only when ConvertToFile returns without raising. A Nothing or empty
    ''' list is only logged and gives False with no message box.
    ''' </summary>
    Public Function CreatePDFPortfolio(ByVal pdfPortfolioName As String, ByVal myListOfPDFs As List(Of String)) As Boolean
        On Error GoTo L0
        ' Step marker copied into the error caption, so a failure report names the last step
        ' reached rather than a source position.
        Dim errorLine As Integer = 2
        Dim functionReturnValue As Boolean = False

        If myListOfPDFs Is Nothing Then
            GlobalShared.WriteToLog("CreatePDFPortfolio", "The list of files to convert is Nothing")
        ElseIf (myListOfPDFs.Count = 0) Then
            GlobalShared.WriteToLog("CreatePDFPortfolio", "The list of files to convert is empty")
        Else

L4:
            'Activate Gnostice licensing
            errorLine = 4
            Gnostice.Documents.Framework.ActivateLicense("YOUR-GNOSTICE-DOCUMENTS-LICENSE-KEY")

L6:
            'Sort list
            errorLine = 6
            ' Sorts alphabetically, so the portfolio's entry order follows the file paths, not the
            ' order they were produced. Sorting happens before the optional insert, which keeps an
            ' existing portfolio at index 0.
            myListOfPDFs.Sort()

L8:
            'Prepare the converter
            errorLine = 8
            Dim converter As New Gnostice.Documents.DocumentConverter

L10:
            'Prepare the converter settings
            errorLine = 10
            Dim myConverterSetting As New Gnostice.Documents.ConverterSettings
            myConverterSetting.PageRange = Gnostice.Documents.PageRange.All


L12:
            'Prepare the encoder settings
            errorLine = 12
            Dim myConversionMode As Gnostice.Documents.ConversionMode
            Dim appendWanted As Boolean = False

            Dim encoderSettings As New Gnostice.Documents.PDFEncoderSettings

            ' An existing target becomes the first input and is converted, while the rest are
            ' attached to it as originals. For example, with "Out\Case.pdf" present, [b.pdf,
            ' a.pdf] becomes [Out\Case.pdf, a.pdf, b.pdf]. A missing target makes the converter
            ' always build a fresh portfolio.
            If File.Exists(pdfPortfolioName) Then
                myListOfPDFs.Insert(0, pdfPortfolioName)
                appendWanted = True

                encoderSettings.PDFPortfolioSettings.PortfolioCreationMode = Gnostice.Documents.PortfolioCreationMode.WhenInputIsPortfolioOrHasAttachments
                myConversionMode = Gnostice.Documents.ConversionMode.ConvertFirstFileAndAttachRestAsOriginal
            Else
                encoderSettings.PDFPortfolioSettings.PortfolioCreationMode = Gnostice.Documents.PortfolioCreationMode.Always
                myConversionMode = Gnostice.Documents.ConversionMode.CreateNewPortfolio
            End If

L14:
            errorLine = 14
            Dim portfolioLayoutMode As String
            ' Only the exact strings "Tile" and "Details" choose those layouts; any other value,
            ' including an empty setting, falls through to Hidden.
            portfolioLayoutMode = m_rule.PortfolioSettingsPDFPortfolioLayout

            Select Case portfolioLayoutMode
                Case "Tile"
                    encoderSettings.PDFPortfolioSettings.PortfolioLayoutMode = Gnostice.Documents.PortfolioLayoutMode.Tile
                Case "Details"
                    encoderSettings.PDFPortfolioSettings.PortfolioLayoutMode = Gnostice.Documents.PortfolioLayoutMode.Details
                Case Else
                    encoderSettings.PDFPortfolioSettings.PortfolioLayoutMode = Gnostice.Documents.PortfolioLayoutMode.Hidden
            End Select


L16:
            'Prepare the save parameters
            errorLine = 16
            Dim extname As String = "pdf"
            Dim pdfPortfolioFileName As String
            Dim pdfPortfolioFolderName As String

            ' A bare file name or a root path yields no folder, so the rule's PDF save folder is
            ' used. For "Case.pdf" the output becomes that folder plus "Case.pdf". The extension
            ' is stripped because the converter receives "pdf" separately, so any given extension
            ' is replaced by ".pdf".
            pdfPortfolioFolderName = System.IO.Path.GetDirectoryName(pdfPortfolioName)
            If (pdfPortfolioFolderName = "") Then
                pdfPortfolioFolderName = m_rule.PDFFileOptionsSaveFolder
            End If
            pdfPortfolioFileName = System.IO.Path.GetFileNameWithoutExtension(pdfPortfolioName)

L18:
            errorLine = 18
            GlobalShared.WriteToLog("CreatePDFPortfolio", "PDF Portfolio Name: " & pdfPortfolioName)
            GlobalShared.WriteToLog("CreatePDFPortfolio", "Append Wanted: " & appendWanted)
            GlobalShared.WriteToLog("CreatePDFPortfolio", "Layout: " & portfolioLayoutMode)

            'Convert
L20:
            errorLine = 20
            ' Writes folder\name.pdf from all inputs. Under On Error GoTo, any failure here jumps
            ' to L0 with functionReturnValue still False.
            converter.ConvertToFile(myListOfPDFs, extname, pdfPortfolioFolderName, pdfPortfolioFileName, myConversionMode, encoderSettings, myConverterSetting)
            functionReturnValue = True

L22:
            If (Err.Number = 0) Then
                ' The output path is rebuilt from the same three parts passed to the converter,
                ' because ConvertToFile is not asked to return it.
                Dim tempPDFName As String = System.IO.Path.Combine(pdfPortfolioFolderName, pdfPortfolioFileName) & "." & extname
                GlobalShared.WriteToLog("CreatePDFPortfolio", "Successfully created " & tempPDFName)

L30:
                'Take the existing portfolio out of the list again
                errorLine = 30
                ' Removes the path inserted at index 0. Remove deletes the first match, which is
                ' that inserted entry, so the caller gets its own (now sorted) list back.
                If (appendWanted) Then
                    myListOfPDFs.Remove(pdfPortfolioName)
                End If

            End If
        End If

        Return functionReturnValue
' Error handler: shows the step, the description and the last Win32 error code. It then returns
' functionReturnValue, which is already True if the failure happened after a successful
' conversion.
L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ". Reason: " & Err.Description & "(" & Err.LastDllError & ")"
        YSUtil_MsgBox(myCaption, vbOKOnly, "SaveAsPDFPro.CreatePDFPortfolio")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Concatenates the listed files into one PDF in the order given; unlike CreatePDFPortfolio it
    ''' does not sort. Portfolio creation is set to Never and the mode to a single output file. The
    ''' save folder falls back to the rule's folder in the same way. Nothing or empty input is
    ''' logged and returns False.
    ''' </summary>
    Public Function CreateMonolithicPDF(ByVal monolithicFileName As String, ByVal myListOfPDFs As List(Of String)) As Boolean
        On Error GoTo L0
        Dim errorLine As Integer = 2
        Dim functionReturnValue As Boolean = False

        If myListOfPDFs Is Nothing Then
            GlobalShared.WriteToLog("CreateMonolithicPDF", "The list of files to convert is Nothing")
        ElseIf (myListOfPDFs.Count = 0) Then
            GlobalShared.WriteToLog("CreateMonolithicPDF", "The list of files to convert is empty")
        Else

L4:
            'Activate Gnostice licensing
            errorLine = 4
            Gnostice.Documents.Framework.ActivateLicense("YOUR-GNOSTICE-DOCUMENTS-LICENSE-KEY")

L8:
            'Prepare the converter
            errorLine = 8
            Dim converter As New Gnostice.Documents.DocumentConverter

L10:
            'Prepare the converter settings
            errorLine = 10
            Dim myConverterSetting As New Gnostice.Documents.ConverterSettings
            myConverterSetting.PageRange = Gnostice.Documents.PageRange.All


L12:
            'Prepare the encoder settings
            errorLine = 12
            Dim myConversionMode As Gnostice.Documents.ConversionMode
            ' Set to True unconditionally and only written to the log. The target is not prepended
            ' to the inputs as in the portfolio path.
            Dim appendWanted As Boolean = True

            Dim encoderSettings As New Gnostice.Documents.PDFEncoderSettings
            encoderSettings.PDFPortfolioSettings.PortfolioCreationMode = Gnostice.Documents.PortfolioCreationMode.Never
            myConversionMode = Gnostice.Documents.ConversionMode.ConvertToSingleFile

L16:
            'Prepare the save parameters
            errorLine = 16
            Dim extname As String = "pdf"
            Dim monolithicFileNameWithPath As String
            Dim monolithicFolderName As String

            monolithicFolderName = System.IO.Path.GetDirectoryName(monolithicFileName)
            If (monolithicFolderName = "") Then
                monolithicFolderName = m_rule.PDFFileOptionsSaveFolder
            End If
            ' Despite its name, this holds only the file name without extension; the converter
            ' combines it with the folder and "pdf".
            monolithicFileNameWithPath = System.IO.Path.GetFileNameWithoutExtension(monolithicFileName)

L18:
            errorLine = 18
            GlobalShared.WriteToLog("CreateMonolithicPDF", "Monolithic File Name: " & monolithicFileName)
            GlobalShared.WriteToLog("CreateMonolithicPDF", "Append Wanted: " & appendWanted)

            'Convert
L20:
            errorLine = 20
            converter.ConvertToFile(myListOfPDFs, extname, monolithicFolderName, monolithicFileNameWithPath, myConversionMode, encoderSettings, myConverterSetting)
            functionReturnValue = True

            If (Err.Number = 0) Then
                Dim tempPDFName As String = System.IO.Path.Combine(monolithicFolderName, monolithicFileNameWithPath) & "." & extname
                GlobalShared.WriteToLog("CreateMonolithicPDF", "Successfully created " & tempPDFName)
            End If
        End If

        Return functionReturnValue
L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ". Reason: " & Err.Description & "(" & Err.LastDllError & ")"
        YSUtil_MsgBox(myCaption, vbOKOnly, "SaveAsPDFPro.CreateMonolithicPDF")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Merges an email PDF and an attachment PDF into one file that always ends at pdfFileName.
    ''' With "before" the email pages come first; any other value puts the attachment first. The
    ''' compressionLevel and pdfVersion arguments are overwritten from the rule before use, so the
    ''' rule's values always win. Returns True on success, False after a reported error.
    ''' </summary>
    Private Function SaveEmailWithAttachment(ByVal myPDFEmailFilePath As String, ByVal pdfFileName As String, ByVal includeEmailPosition As String, ByVal compressionLevel As String, ByVal pdfVersion As String) As Boolean
        'This method will allow us to add a pdf attachment to a pdf of the email.
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False
        ' Step markers for this method start at 300 and move in tens, so the error caption tells
        ' which merge step failed.
        Dim errorLine As Integer = 300 'Pace this at 10 unit increments

        'Attach this pdf attachment to the email
        Dim myPDFWithEmail As New Gnostice.PDFOne.PDFDocument("YOUR-GNOSTICE-PDFONE-LICENSE-KEY")
        Dim myListToMerge As New ArrayList

        If (includeEmailPosition = "before") Then

            GlobalShared.WriteToLog("SaveEmailAsPDF", "Loading (before): " & myPDFEmailFilePath)
            GlobalShared.WriteToLog("SaveEmailAsPDF", "Merging (before): " & pdfFileName)

L310:
            errorLine = 310
            ' Works on a copy named path & "before.PDF", so the email PDF itself is left
            ' unchanged. The merged result is saved into the copy and moved over pdfFileName at
            ' the end.
            My.Computer.FileSystem.CopyFile(myPDFEmailFilePath, myPDFEmailFilePath & "before.PDF", True)
            myPDFWithEmail.Load(myPDFEmailFilePath & "before.PDF")

L320:
            errorLine = 320
            myListToMerge.Add(pdfFileName)

L330:
            errorLine = 330
            myPDFWithEmail.Merge(myListToMerge)
        Else
            GlobalShared.WriteToLog("SaveEmailAsPDF", "Loading (after): " & pdfFileName)
            GlobalShared.WriteToLog("SaveEmailAsPDF", "Merging (after): " & myPDFEmailFilePath)

            errorLine = 340
            ' Loads the attachment PDF directly. The email pages are appended and the
            ' parameterless Save below writes back into pdfFileName, so no copy step is needed on
            ' this branch.
            myPDFWithEmail.Load(pdfFileName)
L350:
            errorLine = 350
            myListToMerge.Add(myPDFEmailFilePath)
L360:
            errorLine = 360
            myPDFWithEmail.Merge(myListToMerge)
        End If

L370:
        errorLine = 370
        ' The mapping is "Best" to Best, "Normal" to Normal, "Low" to Fast and "Lowest" to None.
        ' "Default" and any unknown text leave the library's default compression.
        compressionLevel = m_rule.EmailSettingsCompressionLevel
        Select Case compressionLevel
            Case "Default"
            Case "Best"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Best
            Case "Normal"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Normal
            Case "Low"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Fast
            Case "Lowest"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.None
        End Select

L380:
        errorLine = 380
        ' Only "v1.4", "v1.5" and "v1.6" change the version; other values keep whatever the loaded
        ' document has.
        pdfVersion = m_rule.EmailSettingsPDFVersion
        Select Case pdfVersion
            Case "Default"
            Case "v1.4"
                myPDFWithEmail.Version = Gnostice.PDFOne.PDFVersion.V1_4
            Case "v1.5"
                myPDFWithEmail.Version = Gnostice.PDFOne.PDFVersion.V1_5
            Case "v1.6"
                myPDFWithEmail.Version = Gnostice.PDFOne.PDFVersion.V1_6
        End Select

        If (includeEmailPosition = "before") Then
L390:
            errorLine = 390
            myPDFWithEmail.Save()
        Else
L394:
            errorLine = 394
            myPDFWithEmail.Save()
        End If

L400:
        errorLine = 400
        GlobalShared.WriteToLog("SaveEmailAsPDF", "Successfully saved attachment with email as PDF: " & pdfFileName)

        'Cleanup 
L410:
        errorLine = 410
        ' The document is closed and disposed before the copy below, so the work file is no longer
        ' held open when it is copied and deleted.
        myPDFWithEmail.Close()
        myPDFWithEmail.Dispose()
        myPDFWithEmail = Nothing

        If (includeEmailPosition = "before") Then
L420:
            errorLine = 420
            ' Copies the merged work file over the attachment path and removes the work file. For
            ' example, "T\mail.pdf" is merged through "T\mail.pdfbefore.PDF", and the result
            ' replaces pdfFileName.
            My.Computer.FileSystem.CopyFile(myPDFEmailFilePath & "before.PDF", pdfFileName, True)
            GlobalShared.MyDeleteFile(myPDFEmailFilePath & "before.PDF")
        End If
        Return True

L0:
        Dim myCaption As String
        myCaption = "Error occurred at " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.SaveEmailWithAttachment")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Embeds an arbitrary file inside a copy of the email PDF as a document attachment rather than
    ''' as pages. The rule's compression and version are applied and the result is saved as path
    ''' &amp; "Att.PDF". For "T\mail.pdf" the work file is "T\mail.pdfbefore.PDF" and the output is
    ''' "T\mail.pdfAtt.PDF". The email PDF itself is not modified.
    ''' </summary>
    Private Function SaveEmailWithRawAttachment(ByVal myPDFEmailFilePath As String, ByVal rawAttachmentName As String) As Boolean
        'This method will allow us to add a raw attachment to a pdf of the email.
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False
        Dim errorLine As Integer = 300 'Pace this at 10 unit increments

        'Attach this attachment to the email
        Dim myPDFWithEmail As New Gnostice.PDFOne.PDFDocument("YOUR-GNOSTICE-PDFONE-LICENSE-KEY")
        Dim myListToMerge As New ArrayList
        Dim compressionLevel As String
        Dim pdfVersion As String

        GlobalShared.WriteToLog("SaveEmailWithRawAttachment", "Loading: " & myPDFEmailFilePath)
        GlobalShared.WriteToLog("SaveEmailWithRawAttachment", "Adding: " & rawAttachmentName)

L310:
        errorLine = 310
        My.Computer.FileSystem.CopyFile(myPDFEmailFilePath, myPDFEmailFilePath & "before.PDF", True)
        myPDFWithEmail.Load(myPDFEmailFilePath & "before.PDF")

L320:
        errorLine = 320
        myPDFWithEmail.AttachDocument(rawAttachmentName)

L370:
        errorLine = 370
        compressionLevel = m_rule.EmailSettingsCompressionLevel
        Select Case compressionLevel
            Case "Default"
            Case "Best"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Best
            Case "Normal"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Normal
            Case "Low"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Fast
            Case "Lowest"
                myPDFWithEmail.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.None
        End Select

L380:
        errorLine = 380
        pdfVersion = m_rule.EmailSettingsPDFVersion
        Select Case pdfVersion
            Case "Default"
            Case "v1.4"
                myPDFWithEmail.Version = Gnostice.PDFOne.PDFVersion.V1_4
            Case "v1.5"
                myPDFWithEmail.Version = Gnostice.PDFOne.PDFVersion.V1_5
            Case "v1.6"
                myPDFWithEmail.Version = Gnostice.PDFOne.PDFVersion.V1_6
        End Select

L390:
        errorLine = 390
        ' Save without arguments writes into the loaded work copy. That copy is then renamed into
        ' the "Att.PDF" output by the copy and delete that follow.
        myPDFWithEmail.Save()
        myPDFWithEmail.Close()
        myPDFWithEmail.Dispose()

L420:
        errorLine = 420
        My.Computer.FileSystem.CopyFile(myPDFEmailFilePath & "before.PDF", myPDFEmailFilePath & "Att.PDF", True)
        GlobalShared.MyDeleteFile(myPDFEmailFilePath & "before.PDF")

        Return True

L0:
        Dim myCaption As String
        myCaption = "Error occurred at " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.SaveEmailWithRawAttachment")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Adds one PDF to the end of the rule's monolithic file. When that file exists it is loaded,
    ''' merged with the new PDF and saved in place. Otherwise its folder is created and the PDF is
    ''' copied to start it, so the first call creates the file and later calls grow it.
    ''' </summary>
    Private Function GenerateMonolithicFile(ByVal myPDFEmailFilePath As String) As Boolean
        'This method will append the myPDFEmailFilePath to the monolithic file.  If the file does not exist
        'it will copy to create the initial file.
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False
        Dim errorLine As Integer = 2

        Dim monolithicFileName As String = m_rule.PDFFileOptionsMonolithicFileName
L4:
        errorLine = 4
        If System.IO.File.Exists(monolithicFileName) Then
L6:
            'File exists.  Create a new instance of the PDF library, append the specified pdf

            errorLine = 6
            Dim myMonolithicDocument As PDFDocument
            myMonolithicDocument = New PDFDocument("YOUR-GNOSTICE-PDFONE-LICENSE-KEY")
L8:
            errorLine = 8
            myMonolithicDocument.Load(monolithicFileName)
L10:
            errorLine = 10
            Dim listOfPDFs As ArrayList
            listOfPDFs = New ArrayList()

            listOfPDFs.Add(myPDFEmailFilePath)
L12:
            'Add the second pdf
            errorLine = 12
            ' Merge appends the listed documents after the pages already loaded, so older emails
            ' stay at the front of the monolithic file.
            myMonolithicDocument.Merge(listOfPDFs)

L14:
            errorLine = 14
            myMonolithicDocument.Save()
L16:
            errorLine = 16
            myMonolithicDocument.Close()

L18:
            errorLine = 18
            myMonolithicDocument.Dispose()
            myMonolithicDocument = Nothing
        Else
L20:
            errorLine = 20
            ' Creating an existing folder is a no-op, and File.Copy is called without overwrite,
            ' which is valid here because this branch runs only when the target is absent.
            My.Computer.FileSystem.CreateDirectory(Path.GetDirectoryName(monolithicFileName))
            System.IO.File.Copy(myPDFEmailFilePath, monolithicFileName)
            GlobalShared.WriteToLog("GenerateMonothicFile", "Created initial file " & monolithicFileName & " with " & myPDFEmailFilePath)
        End If
        Return True

L0:
        Dim myCaption As String
        myCaption = "Error occurred at " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.GenerateMonolithicFile")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Starts a Word instance, making up to ten attempts, and applies quiet automation settings. A
    ''' failure while applying settings is reported but still counts as success, because Word itself
    ''' started. A failure to start shows a message and retries. It returns False only after ten
    ''' failed starts, each with its own message box.
    ''' </summary>
    Private Function OpenWord() As Boolean
        Dim errorLine As Integer = 0
        Dim retryCount As Integer = 0
        Dim success As Boolean = False

        errorLine = 10
        While (Not success) And (retryCount < 10)
            Try
                m_wordApp = New Word.Application
                errorLine = 20
                Try

                    ' Disables macros and alerts and turns off backups, autosave, and spelling and
                    ' grammar checks so background conversions never stop on a prompt. CloseWord
                    ' later restores these options from GlobalShared.m_WordSetting.
                    m_wordApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable

                    errorLine = 22

                    m_wordApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
                    m_wordApp.Options.CreateBackup = False
                    m_wordApp.Options.SaveInterval = 0
                    m_wordApp.Options.CheckSpellingAsYouType = False
                    m_wordApp.Options.CheckGrammarAsYouType = False
                    m_wordApp.Options.CheckGrammarWithSpelling = False
                Catch ex As Exception
                    Dim myCaption As String = "Error occurred at " & errorLine & ".  Reason: " & ex.Message
                    YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")
                End Try

                success = True
            Catch ex As Exception
                ' When the error text is the RPC-unavailable message, usually from a Word instance
                ' still shutting down, the code pumps messages, waits a second and forces a full
                ' collection to drop stale COM references before the next attempt. The match is on
                ' the message text itself.
                If ex.Message.Contains("The RPC server is unavailable") Then
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(1000)
                    GC.Collect(GC.MaxGeneration)
                End If

                Dim myCaption As String = "Error occurred at " & errorLine & ".  Reason: " & ex.Message
                YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")

                retryCount += 1
            End Try
        End While

        Return success
    End Function

    ''' <summary>
    ''' Opens a document through the shared Word instance and removes protection if present. If the
    ''' first open throws, it waits one second and tries once more. It returns Nothing when both
    ''' attempts fail, so callers must check the result. m_wordApp must already exist.
    ''' </summary>
    Private Function OpenWordDoc(ByVal DocPath As String) As Word.Document
        'Opens the indicated Word file with all the properties for word that we need.  

        Dim errorLine As Integer = 10
        Dim WordDoc As Word.Document
        Try

            ' Arguments: read-only, no conversion confirmation, not added to recent files, and
            ' visible (the twelfth argument). Omitted arguments keep Word's defaults.
            WordDoc = m_wordApp.Documents.OpenNoRepairDialog(DocPath, False, True, False, , , , , , , , True)

            Try
                errorLine = 15
                If (WordDoc.ProtectionType = Word.WdProtectionType.wdNoProtection) Then
                Else
                    ' Unprotect is called without a password, so it succeeds only for
                    ' unprotected-by-password documents. Its failure is reported, but the opened
                    ' document is still returned.
                    WordDoc.Unprotect()
                End If
            Catch ex As Exception
                Dim myCaption As String = "Error occurred at " & errorLine & ".  Reason: " & ex.Message
                YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")
            End Try

            Return WordDoc
        Catch ex As Exception
            Try
                errorLine = 20
                System.Threading.Thread.Sleep(1000)

                WordDoc = m_wordApp.Documents.OpenNoRepairDialog(DocPath, False, True, False, , , , , , , , True)
                Try
                    errorLine = 25
                    If (WordDoc.ProtectionType = Word.WdProtectionType.wdNoProtection) Then
                    Else
                        WordDoc.Unprotect()
                    End If
                Catch ex2 As Exception
                    Dim myCaption As String = "Error occurred at " & errorLine & ".  Reason: " & ex2.Message
                    YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")
                End Try

                Return WordDoc
            Catch ex3 As Exception
                Dim myCaption As String = "Error occurred at " & errorLine & ".  Reason: " & ex3.Message
                YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.OpenWord")
            End Try
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Puts back the user's Word options, quits without saving and releases the COM object, each
    ''' stage in its own Try so a failure in one still lets the later stages run. It returns False
    ''' only when the final release step throws.
    ''' </summary>
    Private Function CloseWord() As Boolean
        'Restores the Word settings and closes Word

        Dim errorLine As Integer = 0
        errorLine = 2
        Try
            m_wordApp.AutomationSecurity = GlobalShared.m_WordSetting.wordAppAutomationSecurity
            m_wordApp.DisplayAlerts = GlobalShared.m_WordSetting.wordAppDisplayAlerts
            m_wordApp.Options.CreateBackup = GlobalShared.m_WordSetting.wordAppOptionsCreateBackup
            m_wordApp.Options.SaveInterval = GlobalShared.m_WordSetting.wordAppOptionsSaveInterval
            m_wordApp.Options.CheckSpellingAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType
            m_wordApp.Options.CheckGrammarAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType
            m_wordApp.Options.CheckGrammarWithSpelling = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As Exception
            Dim myCaption As String = "Error occurred at line " & errorLine & ".  Reason: " & ex.Message
            YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.CloseWord")
        End Try

        errorLine = 4
        Try
            ' False discards changes to any documents still open, so converted sources are never
            ' saved back.
            m_wordApp.Quit(False)
        Catch ex As Exception
            Dim myCaption As String = "Error occurred at line " & errorLine & ".  Reason: " & ex.Message
            YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.CloseWord")
        End Try

        errorLine = 6
        Try
            YSUtil_DestroyComObject(m_wordApp)
            m_wordApp = Nothing
            errorLine = 8
            GC.Collect()
            Return True
        Catch eEndOfCloseWord As System.Exception
            Dim myCaption As String = "Error occurred at line " & errorLine & ".  Reason: " & eEndOfCloseWord.Message
            YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.CloseWord")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Strips a printed email header from the top of a Word document. If the first sentence starts
    ''' with "From" and contains "Subject", that one sentence is deleted. Otherwise it looks for the
    ''' first sentence starting with "Subject" among at most the first nine and deletes it along
    ''' with everything before it. Comparisons are case-sensitive.
    ''' </summary>
    Private Sub RemoveEmailHeader(ByVal myWordDoc As Word.Document)
        'This function removes the first so many lines from the file
        On Error GoTo L0
        Dim myStartOfAttachment As Integer = 0
        Dim i As Integer
        Dim myText As String

        Dim mySentences As Word.Sentences
        mySentences = myWordDoc.Sentences
        If Not mySentences Is Nothing Then
            GlobalShared.WriteToLog("RemoveEmailHeader", "Number of lines: " & mySentences.Count)

            Dim myRange As Word.Range
            myRange = mySentences.Item(1)

            myText = myRange.Text
            GlobalShared.WriteToLog("RemoveEmailHeader", "Checking line: " & myText)

            If (myText.StartsWith("From")) And (myText.Contains("Subject")) Then
                GlobalShared.WriteToLog("RemoveEmailHeader", "Removing " & myRange.Text)
                myRange.Delete()
                myRange = Nothing
            Else
                ' The check after each item stops the scan once sentence 9 has been examined, so a
                ' header appearing later is left alone.
                For i = 1 To mySentences.Count
                    myRange = myWordDoc.Sentences.Item(i)
                    If Not myRange Is Nothing Then
                        myText = myRange.Text
                        GlobalShared.WriteToLog("RemoveEmailHeader", "Checking line: " & myText)

                        If (myText.StartsWith("Subject")) Then
                            myStartOfAttachment = i
                            Exit For
                        End If
                    End If
                    myRange = Nothing

                    If (i > 8) Then
                        Exit For
                    End If
                Next

                If (myStartOfAttachment > 0) Then
                    GlobalShared.WriteToLog("RemoveEmailHeader", "Removing the first " & myStartOfAttachment & " lines")

                    ' Deletes from the found sentence back to the first. Going downward keeps
                    ' lower indices valid; for example, a "Subject" at sentence 4 removes 4, 3, 2
                    ' and then 1.
                    For i = myStartOfAttachment To 1 Step -1
                        myRange = myWordDoc.Sentences.Item(i)
                        GlobalShared.WriteToLog("RemoveEmailHeader", "Removing " & myRange.Text)
                        myRange.Delete()
                        myRange = Nothing
                    Next

                End If
            End If
        End If

        Exit Sub
L0:
        Dim myCaption As String
        myCaption = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.RemoveEmailHeader")
    End Sub

    ''' <summary>
    ''' Writes the mailbox owner's name in bold at the top of the document, with a 3-point black
    ''' horizontal rule. The layout differs by Word version. Nothing is inserted when the owner name
    ''' is empty.
    ''' </summary>
    Private Sub PrependAccountName(ByVal myRDOEmail As Redemption.RDOMail, ByVal myWordDoc As Word.Document)
        On Error GoTo L0
        Dim errorLine As Integer = 2

        Dim accountOwnerName As String
        accountOwnerName = FetchMailboxOwnerName(myRDOEmail)
        If (accountOwnerName <> "") Then

            Dim myRange As Word.Range
            Dim myLineFormat As Word.LineFormat
            Dim myLine As Word.Shape
            Dim myLineRange As Word.Range

            GlobalShared.WriteToLog("PrependAccountName", "Word Version: " & m_wordApp.Version)
            ' For versions reporting "12", a blank line is inserted first and the line shape is
            ' anchored at the start, spanning 80% of the margin width, before the bold name fills
            ' the start range.
            If (m_wordApp.Version.StartsWith("12")) Then
                errorLine = 4
                myRange = myWordDoc.Range(0, 0)
                myRange.InsertAfter(" " & vbCrLf)

                myRange = Nothing

                errorLine = 6
                myLineRange = myWordDoc.Range(0, 0)
                myLine = myWordDoc.Shapes.AddLine(0, 0, 300, 0, myLineRange)

                With myLine
                    .RelativeHorizontalSize = Microsoft.Office.Interop.Word.WdRelativeHorizontalSize.wdRelativeHorizontalSizeMargin
                    .RelativeHorizontalPosition = Microsoft.Office.Interop.Word.WdRelativeHorizontalPosition.wdRelativeHorizontalPositionCharacter
                    .LeftRelative = 0
                    .WidthRelative = 80

                    myLineFormat = .Line
                    myLineFormat.ForeColor.RGB = RGB(0, 0, 0)
                    myLineFormat.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                    myLineFormat.Weight = 3
                    myLineFormat.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                End With

                errorLine = 8
                myLineRange.Font.Bold = True
                myLineRange.Text = accountOwnerName
                myLineRange.InsertParagraphAfter()
                myLineRange = Nothing
            Else
                ' On other versions reading layout is switched off through the active window
                ' first. The name is then written at the start, and a full-width line is anchored
                ' to that range and positioned relative to its paragraph.
                Dim myWin As Word.Window
                myWin = myWordDoc.ActiveWindow

                Dim myView As Word.View = myWin.View
                myView.ReadingLayout = False
                myView = Nothing

                myWin = Nothing

                errorLine = 4
                myRange = myWordDoc.Range(0, 0)

                myRange.Font.Bold = True
                ' Setting Text on the empty range at position 0 inserts the name there and makes
                ' the range cover it. The following InsertAfter and InsertParagraphAfter extend it
                ' with a spacer line and a paragraph break.
                myRange.Text = accountOwnerName
                myRange.InsertAfter(" " & vbCrLf)
                myRange.InsertParagraphAfter()

                errorLine = 6
                myLine = myWordDoc.Shapes.AddLine(0, 0, 300, 0, myRange)

                With myLine
                    .RelativeVerticalPosition = Microsoft.Office.Interop.Word.WdRelativeVerticalPosition.wdRelativeVerticalPositionParagraph
                    .TopRelative = 2
                    .RelativeHorizontalSize = Microsoft.Office.Interop.Word.WdRelativeHorizontalSize.wdRelativeHorizontalSizeMargin
                    .RelativeHorizontalPosition = Microsoft.Office.Interop.Word.WdRelativeHorizontalPosition.wdRelativeHorizontalPositionCharacter
                    .LeftRelative = 0
                    .WidthRelative = 100

                    myLineFormat = .Line
                    myLineFormat.ForeColor.RGB = RGB(0, 0, 0)
                    myLineFormat.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                    myLineFormat.Weight = 3
                    myLineFormat.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                End With

                myRange = Nothing
            End If
        End If
        Exit Sub
L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.PrependAccountName")
    End Sub

    ''' <summary>
    ''' Adds centred page numbers to the primary footer of the first section. The True argument also
    ''' numbers the first page, and LinkToPrevious makes the footer follow the previous section's.
    ''' Returns True, or False after a reported error.
    ''' </summary>
    Private Function AddPageNumbers(ByVal myWordDoc As Word.Document) As Boolean
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False

        Dim pageNumbers As Word.PageNumbers
        Dim headerFooters As Word.HeadersFooters

L10:
        Dim mySection As Word.Section = myWordDoc.Sections.Item(1)
        headerFooters = mySection.Footers
        headerFooters(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).LinkToPrevious = True
        pageNumbers = headerFooters(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers
        pageNumbers.Add(Word.WdPageNumberAlignment.wdAlignPageNumberCenter, True)
        pageNumbers = Nothing
        headerFooters = Nothing
        mySection = Nothing

        Return True

L0:
        Dim myCaption As String
        myCaption = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.AddPageNumbers")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Returns findIn with every case-insensitive match of pattern replaced, or findIn unchanged
    ''' when it is empty, nothing matches or an error occurs. For example, "Re: Invoice" with
    ''' "^re:\s*" and "" gives "Invoice". An empty pattern shows a message. An invalid pattern
    ''' reaches the handler, which still returns the original text because the result was set first.
    ''' </summary>
    Private Function ReplaceRegularExpressionMatch(ByVal findIn As String, ByVal pattern As String, ByVal replace As String) As String
        On Error GoTo L0
        ReplaceRegularExpressionMatch = findIn

        If (findIn <> "") Then
L10:
            If (pattern <> "") Then
                Dim myRegEx As Regex
                myRegEx = New Regex(pattern, RegexOptions.IgnoreCase)

                If (myRegEx.IsMatch(findIn)) Then
                    ReplaceRegularExpressionMatch = Regex.Replace(findIn, pattern, replace, RegexOptions.IgnoreCase)
                End If
                myRegEx = Nothing
            Else
L20:
                YSUtil_MsgBox("Error occurred.  Reason: No pattern specified.", MsgBoxResult.Ok, "SaveAsPDFPro.FindRegularExpressionMatch")
            End If
        End If
L140:

        Exit Function
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.FindRegularExpressionMatch")
        Err.Clear()
        YSUtil_MsgBox("Continuing...", MsgBoxResult.Ok, "SaveAsPDFPro.FindRegularExpressionMatch")
    End Function

    ''' <summary>
    ''' Returns the name to show as mailbox owner. For a delegate Exchange mailbox store it is the
    ''' store owner; otherwise it is the session's current user. If an error occurs after the first
    ''' assignment, the current user's name is still returned; if that assignment itself fails, the
    ''' result is an empty string.
    ''' </summary>
    Private Function FetchMailboxOwnerName(ByVal myRDOMail As RDOMail) As String
        'This function returns the full name of the mail box
        On Error GoTo L0
        Dim errorLine As Integer = 4

        FetchMailboxOwnerName = m_RDOSession.CurrentUser.Name

L6:
        errorLine = 6
        Dim myStore As Redemption.RDOStore = myRDOMail.Store

        If (myStore.StoreKind = Redemption.TxStoreKind.skDelegateExchangeMailbox) Then
L8:
            errorLine = 8
            Dim myExchangeMailboxStore As Redemption.RDOExchangeMailboxStore

            myExchangeMailboxStore = myStore
            FetchMailboxOwnerName = myExchangeMailboxStore.Owner.Name

            myExchangeMailboxStore = Nothing
L10:
        Else
            errorLine = 10
            FetchMailboxOwnerName = m_RDOSession.CurrentUser.Name
        End If
L12:
        myStore = Nothing

L14:
        ' Clears only the local ByVal copy; the caller's RDOMail reference is unaffected.
        myRDOMail = Nothing

        Exit Function
L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.FetchMailboxOwnerName")
    End Function

    ''' <summary>
    ''' Copies message metadata into PDF document properties: sender name as Author, sender address
    ''' as both Keywords and Title, the subject as Subject and the Windows user as Creator. Each
    ''' value is logged. Returns True, or False after a reported error.
    ''' </summary>
    Private Function FillDocInfo(ByVal myRDOEmail As Redemption.RDOMail, ByVal myPDFDocInfo As Gnostice.PDFOne.PDFDocInfo) As Boolean
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False

        myPDFDocInfo.Author = myRDOEmail.SenderName
        Dim senderEmailAddress As String = myRDOEmail.SenderEmailAddress
        myPDFDocInfo.Keywords = senderEmailAddress
        myPDFDocInfo.Subject = myRDOEmail.Subject
        myPDFDocInfo.Title = senderEmailAddress
        myPDFDocInfo.Creator = m_RDOSession.CurrentWindowsUser.Name
        GlobalShared.WriteToLog("FillDocInfo", "Author: " & myPDFDocInfo.Author)
        GlobalShared.WriteToLog("FillDocInfo", "Keywords: " & myPDFDocInfo.Keywords)
        GlobalShared.WriteToLog("FillDocInfo", "Subject: " & myPDFDocInfo.Subject)
        GlobalShared.WriteToLog("FillDocInfo", "Title: " & myPDFDocInfo.Title)
        GlobalShared.WriteToLog("FillDocInfo", "Creator: " & myPDFDocInfo.Creator)

        Return True

L0:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, vbOKOnly, "SaveAsPDFPro.FillDocInfo")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Saves a Word document as PDF at the requested paper size. If SaveAs raises,
    ''' ExportAsFixedFormat is tried instead. It returns False only when that export also fails. On
    ''' Error Resume Next keeps every step running.
    ''' </summary>
    Private Function SafeSaveAsPDF(ByVal myWordDoc As Word.Document, ByVal myPDFEmailFilePath As String, ByVal myPaperSize As Word.WdPaperSize) As Boolean
        On Error Resume Next
        Err.Clear()
        Dim myPageSetup As Word.PageSetup
        Dim myFormat As Word.WdExportFormat
        Dim mySaveFormat As Word.WdSaveFormat
        Dim success As Boolean = True

        'This function will safe save as PDF even if it is a HTMLDoc
        myPageSetup = myWordDoc.PageSetup

        myPageSetup = myWordDoc.PageSetup
        ' An error setting the paper size is not cleared, so it leaves Err set and also leads into
        ' the export path below, even when SaveAs then succeeds.
        myPageSetup.PaperSize = myPaperSize

        mySaveFormat = Word.WdSaveFormat.wdFormatPDF
        myWordDoc.SaveAs(myPDFEmailFilePath, mySaveFormat, , , False)

        If (Err.Number <> 0) Then
            YSUtil_MsgBox("Error occurred: Could not save as PDF.  Reason: " & Err.Description & "; Saving to " & myPDFEmailFilePath & "; Continuing...", MsgBoxResult.Ok, "SaveAsPDFPro.SafeSaveAsPDF")
            Err.Clear()

            myFormat = Word.WdExportFormat.wdExportFormatPDF
            myWordDoc.ExportAsFixedFormat(myPDFEmailFilePath, myFormat)

            If (Err.Number <> 0) Then
                YSUtil_MsgBox("Error occurred.  Could not export as PDF.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SafeSaveAsPDF")
                success = False
            End If
        End If
        myPageSetup = Nothing

        Return success
    End Function

    ''' <summary>
    ''' Rewrites a PDF in place with the given compression and version, using the same string
    ''' mappings as the email methods. When both values are "Default" the file is not opened at all
    ''' and True is returned. A call with "Best" and "Default", for example, changes only the
    ''' compression.
    ''' </summary>
    Private Function AdjustCompressionLevelAndPDFVersion(ByVal pdfFileName As String, ByVal compressionLevel As String, ByVal pdfVersion As String) As Boolean
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False

        Dim errorLine As Integer
        Dim myPDFDocument As PDFDocument

        If (compressionLevel <> "Default") Or (pdfVersion <> "Default") Then
            myPDFDocument = New PDFDocument("YOUR-GNOSTICE-PDFONE-LICENSE-KEY")
L32:
            errorLine = 32
            myPDFDocument.Load(pdfFileName)

L34:
            errorLine = 34
            Select Case compressionLevel
                Case "Default"
                Case "Best"
                    myPDFDocument.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Best
                Case "Normal"
                    myPDFDocument.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Normal
                Case "Low"
                    myPDFDocument.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.Fast
                Case "Lowest"
                    myPDFDocument.CompressionLevel = Gnostice.PDFOne.PDFCompressionLevel.None
            End Select

L36:
            errorLine = 36
            Select Case pdfVersion
                Case "Default"
                Case "v1.4"
                    myPDFDocument.Version = Gnostice.PDFOne.PDFVersion.V1_4
                Case "v1.5"
                    myPDFDocument.Version = Gnostice.PDFOne.PDFVersion.V1_5
                Case "v1.6"
                    myPDFDocument.Version = Gnostice.PDFOne.PDFVersion.V1_6
            End Select

L37:
            errorLine = 37
            myPDFDocument.Save()
L38:
            errorLine = 38
            myPDFDocument.Close()

            myPDFDocument.Dispose()
            myPDFDocument = Nothing
        End If

        Return True

L0:
        YSUtil_MsgBox("Error occurred at line " & errorLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.AdjustCompressionAndVersion")
        ' Closes the document if it was created before the failure, so the file is not left
        ' locked. An error before the first step leaves errorLine at 0 in the caption.
        If (myPDFDocument IsNot Nothing) Then
            myPDFDocument.Close()
        End If
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Builds the base file name for an email's PDF. The trimmed subject is used, or "[no email
    ''' subject]" when it is blank, made valid for the file system. When the rule enables renaming,
    ''' the rename template is expanded through RenameIt, falling back to the subject if the
    ''' expansion is empty. On error the function returns Nothing after the message.
    ''' </summary>
    Public Function PreparePDFFileName(ByVal myRDOEmail As Redemption.RDOMail) As String
        'This function prepares the email subject until we can safe it to a file
        On Error GoTo L0

        Dim errorLine As Integer = 10
        Dim myMailSubject As String

        myMailSubject = Trim(myRDOEmail.Subject)
        If (myMailSubject = "") Then
            myMailSubject = "[no email subject]"
        End If

        'Make the subject valid
L102:
        errorLine = 102
        Dim myEmailFilename As String
        myEmailFilename = YSUtil_MakeValidFileName(myMailSubject)

        'Retain the attachements file name if the Rename option is wanted
L104:
        errorLine = 104
        If m_rule.PDFFileOptionsRenameWanted() Then
L108:
            errorLine = 108
            Dim attachmentNameWithoutExtension As String
            attachmentNameWithoutExtension = String.Empty

            Dim myRDOAttachments As Redemption.RDOAttachments
            myRDOAttachments = myRDOEmail.Attachments

            If (Not myRDOAttachments Is Nothing) Then
                If (myRDOAttachments.Count > 0) Then
                    ' Item(1) is the first attachment whatever its Hidden flag, unlike the loop in
                    ' SaveAttachmentsAsPDF, which skips hidden ones. No attachments means an empty
                    ' name, which makes RenameIt blank out "<attachment name>".
                    attachmentNameWithoutExtension = System.IO.Path.GetFileNameWithoutExtension(myRDOAttachments.Item(1).FileName)
                End If
            End If

            myEmailFilename = RenameIt(myRDOEmail, attachmentNameWithoutExtension)
            If (myEmailFilename = "") Then
L110:
                errorLine = 110
                myEmailFilename = YSUtil_MakeValidFileName(myMailSubject)
            End If
        End If
L120:
        errorLine = 120
        Return myEmailFilename.Trim()

L0:
        YSUtil_MsgBox("Error occurred at line " & errorLine & ". Reason: " & Err.Description, vbOKOnly, "SaveAsPDFPro.PreparePDFFileName")
    End Function

    ''' <summary>
    ''' Expands the rule's rename template. The placeholders "&lt;received date&gt;", "&lt;sender
    ''' name&gt;", "&lt;sender address&gt;", "&lt;to&gt;", "&lt;subject&gt;" and "&lt;attachment
    ''' name&gt;" are matched case-insensitively and then the result is made file-name safe. Any
    ''' error returns an empty string, which PreparePDFFileName treats as "use the subject".
    ''' </summary>
    Private Function RenameIt(ByVal myRDOEmail As Redemption.RDOMail, Optional ByVal attachmentNameWithoutExtension As String = "") As String
        On Error GoTo L0
        Dim functionReturnValue As String = ""
        Dim myRenameKeywords As String
        Dim myDateTimeFormat As String
        Dim myReplacementDate As Date
        Dim myReplacementDateString As String
        Dim myReplacementSenderName As String
        Dim myReplacementSenderAddress As String
        Dim myReplacementToAddressList As String
        Dim myReplacementAttachmentFileName As String
        Dim myLenOfExtraKeywords As Integer
        Dim myReplacementSubject As String

        myRenameKeywords = m_rule.PDFFileOptionsRenameKeywords
        GlobalShared.WriteToLog("RenameIt", "Rename Keywords: " & myRenameKeywords)

        If (myRenameKeywords.IndexOf("<received date>", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
            myDateTimeFormat = m_rule.PDFFileOptionsRenameDateTimeFormat()
            myReplacementDate = myRDOEmail.ReceivedTime

            GlobalShared.WriteToLog("RenameIt", "Replacement Date: " & myReplacementDate.ToString(myDateTimeFormat))

            ' Outlook represents an unset date with the year 4501, so an unreceived item such as a
            ' draft falls back to its sent time.
            If (myReplacementDate.Year = 4501) Then
                myReplacementDate = myRDOEmail.SentOn
                GlobalShared.WriteToLog("RenameIt", "New Replacement Date: " & myReplacementDate.ToString(myDateTimeFormat))
            End If

            myReplacementDateString = myReplacementDate.ToString(myDateTimeFormat)
            ' Slashes and colons from the format are not allowed in file names, so a format such
            ' as "yyyy/MM/dd HH:mm" ends up as digits separated only by "-".
            myReplacementDateString = Replace(myReplacementDateString, "/", "-")
            myReplacementDateString = Replace(myReplacementDateString, ":", "-")

            myRenameKeywords = Replace(myRenameKeywords, "<received date>", myReplacementDateString, , , CompareMethod.Text)
        End If

        If 0 <> InStr(1, myRenameKeywords, "<sender name>", CompareMethod.Text) Then
            myReplacementSenderName = myRDOEmail.SenderName
            myRenameKeywords = Replace(myRenameKeywords, "<sender name>", myReplacementSenderName, , , CompareMethod.Text)
        End If

        If 0 <> InStr(1, myRenameKeywords, "<sender address>", CompareMethod.Text) Then
            Dim mySenderAddressEntry As Redemption.RDOAddressEntry
            ' Prefers the sender entry's SMTP address, which gives a usable address even for
            ' Exchange senders. The raw SenderEmailAddress is used only when no sender entry
            ' exists.
            If (Not myRDOEmail.Sender Is Nothing) Then
                mySenderAddressEntry = myRDOEmail.Sender
                myReplacementSenderAddress = mySenderAddressEntry.SMTPAddress
                mySenderAddressEntry = Nothing
            Else
                myReplacementSenderAddress = myRDOEmail.SenderEmailAddress
            End If

            myRenameKeywords = Replace(myRenameKeywords, "<sender address>", myReplacementSenderAddress, , , CompareMethod.Text)
        End If

        If 0 <> InStr(1, myRenameKeywords, "<to>", CompareMethod.Text) Then
            myReplacementToAddressList = String.Empty

            If (myRDOEmail.To <> "") Then
                myReplacementToAddressList = myRDOEmail.To

                Dim delimiter As String() = {"; "}
                Dim nameArray As String()
                ' Splits the To line on "; " and keeps at most three names. For example, "A; B"
                ' stays "A; B", while "A; B; C; D" becomes "A; B; C (and others)". A To line of
                ' only separators leaves an empty array, so no branch applies and the raw text is
                ' kept.
                nameArray = myReplacementToAddressList.Split(delimiter, StringSplitOptions.RemoveEmptyEntries)

                If (nameArray.GetUpperBound(0) = 0) Then
                    myReplacementToAddressList = nameArray(0)
                ElseIf (nameArray.GetUpperBound(0) = 1) Then
                    myReplacementToAddressList = nameArray(0) & "; " & nameArray(1)
                ElseIf (nameArray.GetUpperBound(0) = 2) Then
                    myReplacementToAddressList = nameArray(0) & "; " & nameArray(1) & "; " & nameArray(2)
                ElseIf (nameArray.GetUpperBound(0) > 2) Then
                    myReplacementToAddressList = nameArray(0) & "; " & nameArray(1) & "; " & nameArray(2) & " (and others)"
                End If
            End If

            myRenameKeywords = Replace(myRenameKeywords, "<to>", myReplacementToAddressList, , , CompareMethod.Text)
        End If

L4380:
        'Max file length is 255 characters.  Reserve 127 characters for the file name (incl. "-nnn")
        Dim errorLine As Integer = 4380
        myReplacementSubject = myRDOEmail.Subject
        myReplacementSubject = YSUtil_MakeValidFileName(myReplacementSubject)
L4382:
        errorLine = 4382
        myLenOfExtraKeywords = Len(myRenameKeywords)
        ' Gives the subject whatever remains of a 127-character budget after the expanded
        ' template, including the placeholder itself. A 40-character template lets the subject
        ' keep 87 characters. When the template is already 127 characters or longer, "<subject>"
        ' is not replaced and stays in the text.
        Dim maxFilenameLen As Integer = 127
        If (myLenOfExtraKeywords < maxFilenameLen) Then
L4384:
            errorLine = 4384
            myReplacementSubject = Left(myReplacementSubject, maxFilenameLen - myLenOfExtraKeywords)
L4386:
            errorLine = 4386
            myRenameKeywords = Replace(myRenameKeywords, "<subject>", myReplacementSubject, , , CompareMethod.Text)
        End If

        ' With an attachment name, the placeholder becomes its cleaned form. Without one, the
        ' placeholder is removed so it never reaches the file name.
        If (attachmentNameWithoutExtension <> "") Then
            myReplacementAttachmentFileName = YSUtil_MakeValidFileName(attachmentNameWithoutExtension)
            GlobalShared.WriteToLog("RenameIt", "Replacement attachment save: " & myReplacementAttachmentFileName)
            Dim attachmentKeywordIndex As Integer = myRenameKeywords.IndexOf("<attachment name>", System.StringComparison.OrdinalIgnoreCase)
            If attachmentKeywordIndex <> -1 Then
                myRenameKeywords = Replace(myRenameKeywords, "<attachment name>", myReplacementAttachmentFileName, , , CompareMethod.Text)
            End If
        Else
            myRenameKeywords = Replace(myRenameKeywords, "<attachment name>", "", , , CompareMethod.Text)
        End If

        functionReturnValue = YSUtil_MakeValidFileName(myRenameKeywords)

L6:

        Return functionReturnValue

L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.RenameIt")
        functionReturnValue = ""
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Converts every visible attachment of the message to PDF according to its lower-cased
    ''' extension. Each one is first saved to a temp file whose ".tmp" suffix is swapped for the
    ''' real extension. Successful conversions feed m_listOfAttachments and
    ''' m_listOfOriginalAttachments, while everything kept native goes to the failed lists. It
    ''' returns True after the whole loop, or False from the handler, with the lists holding
    ''' whatever was added before the error.
    ''' </summary>
    Private Function SaveAttachmentsAsPDF(ByVal myRDOEmail As Redemption.RDOMail) As Boolean
        'Loop every attachment and save it to pdf (keep as HTML if supported)
        On Error GoTo L0

        Dim functionReturnValue As Boolean = False
        Dim errorLine As Integer

        Dim fileNameExt As String
        Dim success As Boolean

        Dim mypptFileName As String
        Dim xlsFileName As String
        Dim pubFileName As String
        Dim tmpHold As String
        Dim strFileToDelete As String
        Dim strFileOutbound As String
        Dim itm As String
        Dim myContent As ArrayList
        Dim strTempTiffFullPath As String
        Dim myRDOAttachment As RDOAttachment
        Dim myRDOAttachments As RDOAttachments
        Dim i As Integer
        Dim attachmentFileName As String

        Dim nativeAttachmentAlwaysWantedOption As Boolean

        ' When set, every supported branch skips conversion and takes the failure path, so all
        ' attachments end up in the native lists.
        nativeAttachmentAlwaysWantedOption = m_rule.PDFFileOptionsNativeAttachmentsAlwaysWanted

        myRDOAttachments = myRDOEmail.Attachments

        For i = 1 To myRDOAttachments.Count

L4:
            errorLine = 4
            myRDOAttachment = myRDOAttachments.Item(i)
            ' Hidden attachments are skipped entirely and raise no Progress event.
            If Not myRDOAttachment.Hidden Then
                attachmentFileName = "Attachment: " & myRDOAttachment.FileName
                RaiseEvent Progress(attachmentFileName)
                GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "Working on " & attachmentFileName)

                fileNameExt = System.IO.Path.GetExtension(myRDOAttachment.FileName)
                fileNameExt = fileNameExt.ToLower()

                If (fileNameExt = ".pdf") Then

L60:
                    errorLine = 60
                    mypptFileName = YSUtil_GetTempFileName("TEMP")
                    mypptFileName = mypptFileName.Replace(".tmp", ".pdf")

                    myRDOAttachment.SaveAsFile(mypptFileName)

                    ' With native attachments wanted, the PDF is still saved to temp but listed as
                    ' native rather than merged.
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        m_listOfFailedAttachments.Add(mypptFileName)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
L62:
                        errorLine = 62
                        Dim myPDFAttachment As New Gnostice.PDFOne.PDFDocument("YOUR-GNOSTICE-PDFONE-LICENSE-KEY")
                        ' Loads from an in-memory copy of the bytes, so the temp file is not held
                        ' open and can be overwritten by the flattened Save below.
                        Dim myFileStreamPDFAttachment As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(mypptFileName))
                        Dim myFormFieldsCountPDFAttachment As Integer
                        Dim numImagesInPDF As Integer = 0
                        Dim loadPDFAttachmentFailed As Boolean = False

                        ' Resume Next stays active until the On Error GoTo further down. Errors in
                        ' counting, flattening, saving and image counting are therefore ignored as
                        ' well, not only load failures.
                        On Error Resume Next
                        Err.Clear()
                        myPDFAttachment.Load(myFileStreamPDFAttachment)
                        If (Err.Number <> 0) Then
                            loadPDFAttachmentFailed = True
                            Err.Clear()
                        End If

L64:
                        errorLine = 64
                        GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "LoadFailed: " & loadPDFAttachmentFailed)

                        If (loadPDFAttachmentFailed = False) Then
L642:
                            errorLine = 642
                            myFormFieldsCountPDFAttachment = FetchFormFieldsCount(myPDFAttachment)
                            GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "myFormFields.Count: " & myFormFieldsCountPDFAttachment)

                            If myFormFieldsCountPDFAttachment > 0 Then
L644:
                                errorLine = 644
                                ' Flattening turns form fields into static page content so their
                                ' values survive the merge. The flattened document overwrites the
                                ' same temp path.
                                myPDFAttachment.FlattenFormFields("-")

L646:
                                errorLine = 646
                                myPDFAttachment.Save(mypptFileName)
                                GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "Flattened " & myFormFieldsCountPDFAttachment & " form fields to " & mypptFileName)
                            End If

                            myContent = myPDFAttachment.GetPageElements("-", PDFPageElementType.Image)
                            numImagesInPDF = myContent.Count

                            If numImagesInPDF > 0 Then
                                GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "Handling " & numImagesInPDF & " images and attempting to process")
                                ' The image count is reset to zero after logging, so only a load
                                ' failure sends the file into the TIFF re-rendering path below.
                                numImagesInPDF = 0
                            End If
                        End If

                        On Error GoTo L0
                        errorLine = 66
                        If (numImagesInPDF > 0) Or (loadPDFAttachmentFailed = True) Then
                            GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "PDF Conversion required")
L1000:
                            errorLine = 1000

                            'In the instance of PDF files, if the PDF cannot be opened (corrupted) or the PDF contains an image, we will convert the PDF to a Tiff and then
                            'when the tiff is converted back to a PDF, the error or image will not be in the final pdf.
                            Dim tiffFullPath As String = ""
                            Dim tiffFailed As Boolean = False
                            ' Registry setting choosing the rasterizer. "BuiltIn" uses the
                            ' library's multi-page TIFF export at 300 dpi; any other value,
                            ' including the "Basic" default, uses the external helper through
                            ' ConvertToTiff.
                            Dim imageConversionOption As String = GetSetting(YSUtil_GetAppTitle(), "SaveAsPDFPro", "ConversionMethodTiff", "Basic")

                            If imageConversionOption = "BuiltIn" Then
                                tiffFullPath = mypptFileName.Replace(".pdf", ".tif")

                                On Error Resume Next
                                Err.Clear()
                                myPDFAttachment.SaveAsMultiPageTiff("-", tiffFullPath, 300)
                                ' Kept before On Error GoTo, which clears Err.
                                tiffFailed = (Err.Number <> 0)
                                On Error GoTo L0
                            End If

                            ' The helper is also used when the built-in export failed. That is
                            ' always the case after a load failure, since the document object then
                            ' has nothing loaded.
                            If imageConversionOption <> "BuiltIn" Or tiffFailed Then


                                myContent = Nothing

                                myPDFAttachment.Close()
                                myPDFAttachment.Dispose()
                                myPDFAttachment = Nothing

                                myFileStreamPDFAttachment.Close()
                                myFileStreamPDFAttachment.Dispose()
                                myFileStreamPDFAttachment = Nothing

L68:
                                errorLine = 68
                                strTempTiffFullPath = ConvertToTiff(mypptFileName)
                                GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "Output (via 'Basic'): " & strTempTiffFullPath)
                            Else
                                myContent = Nothing

                                myPDFAttachment.Close()
                                myPDFAttachment.Dispose()
                                myPDFAttachment = Nothing

                                myFileStreamPDFAttachment.Close()
                                myFileStreamPDFAttachment.Dispose()
                                myFileStreamPDFAttachment = Nothing

                                strTempTiffFullPath = tiffFullPath
                                GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "Output (via 'BuiltIn'): " & strTempTiffFullPath)
                            End If
                            ' An empty path means the helper reported an error or timed out. The
                            ' attachment is then kept native. The intermediate TIFF is deleted
                            ' whether or not SaveIMGAsPDF succeeded.
                            If strTempTiffFullPath <> "" Then
                                success = SaveIMGAsPDF(strTempTiffFullPath)
                                If (success = False) Then
                                    m_listOfFailedAttachments.Add(mypptFileName)
                                    m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)

                                    'Delete the intermediate tiff
                                    GlobalShared.MyDeleteFile(strTempTiffFullPath)
                                Else
                                    m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                                    'Delete the intermediate tiff
                                    GlobalShared.MyDeleteFile(strTempTiffFullPath)
                                End If
                            Else
                                m_listOfFailedAttachments.Add(mypptFileName)
                                m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                            End If
                        Else
                            myPDFAttachment.Close()
                            myPDFAttachment.Dispose()
                            myPDFAttachment = Nothing

                            myFileStreamPDFAttachment.Close()
                            myFileStreamPDFAttachment.Dispose()
                            myFileStreamPDFAttachment = Nothing

                            'Nothing was wrong with this pdf file.  Add it to the pdf list
                            m_listOfAttachments.Add(mypptFileName)
                            m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                            GlobalShared.WriteToLog("SaveAttachmentsAsPDF", "Preparing to add " & myRDOAttachment.FileName)
                        End If
                    End If

                ElseIf (fileNameExt = ".htm") Or (fileNameExt = ".html") Or (fileNameExt = ".rtf") Or (fileNameExt = ".doc") Or (fileNameExt = ".docx") Or (fileNameExt = ".docm") Then
' Word-readable formats go to SaveDOCAsPDF. On success the native temp copy is deleted; on failure
' it is kept and listed for inclusion as a native file.
L80:
                    errorLine = 80
                    tmpHold = YSUtil_GetTempFileName("TEMP")
                    tmpHold = tmpHold.Replace(".tmp", fileNameExt)

                    myRDOAttachment.SaveAsFile(tmpHold)

                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SaveDOCAsPDF(tmpHold)
                    End If

                    If (success = False) Then
                        m_listOfFailedAttachments.Add(tmpHold)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                        GlobalShared.MyDeleteFile(tmpHold)
                    End If

                ElseIf (fileNameExt = ".xls") Or (fileNameExt = ".xlsx") Or (fileNameExt = ".xlsm") Or (fileNameExt = ".csv") Then
L90:
                    errorLine = 90
                    xlsFileName = YSUtil_GetTempFileName("TEMP")
                    xlsFileName = xlsFileName.Replace(".tmp", fileNameExt)

                    myRDOAttachment.SaveAsFile(xlsFileName)
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SaveXLSAsPDF(xlsFileName)
                    End If

                    If (success = False) Then
                        m_listOfFailedAttachments.Add(xlsFileName)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                        GlobalShared.MyDeleteFile(xlsFileName)
                    End If

                ElseIf (fileNameExt = ".ppt") Or (fileNameExt = ".pptx") Then
L100:
                    errorLine = 100
                    strFileToDelete = YSUtil_GetTempFileName("TEMP")
                    strFileToDelete = strFileToDelete.Replace(".tmp", fileNameExt)

                    myRDOAttachment.SaveAsFile(strFileToDelete)
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SavePPTAsPDF(strFileToDelete)
                    End If

                    If (success = False) Then
                        m_listOfFailedAttachments.Add(strFileToDelete)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                        GlobalShared.MyDeleteFile(strFileToDelete)
                    End If

                ElseIf (fileNameExt = ".jpg") Or (fileNameExt = ".jpeg") Or (fileNameExt = ".gif") Or _
                    (fileNameExt = ".tif") Or (fileNameExt = ".tiff") Or (fileNameExt = ".png") Or _
                    (fileNameExt = ".bmp") Or (fileNameExt = ".fax") Or (fileNameExt = ".emf") Or _
                    (fileNameExt = ".psd") Or (fileNameExt = ".pcd") Or (fileNameExt = ".pcx") Or _
                    (fileNameExt = ".pnm") Or (fileNameExt = ".tga") Or (fileNameExt = ".tla") Or _
                    (fileNameExt = ".wbmp") Or (fileNameExt = ".wmf") Then
L110:
                    errorLine = 110
                    strFileOutbound = YSUtil_GetTempFileName("TEMP")
                    strFileOutbound = strFileOutbound.Replace(".tmp", fileNameExt)

                    myRDOAttachment.SaveAsFile(strFileOutbound)
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SaveIMGAsPDF(strFileOutbound)
                    End If

                    If (success = False) Then
                        m_listOfFailedAttachments.Add(strFileOutbound)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                        GlobalShared.MyDeleteFile(strFileOutbound)
                    End If

                ElseIf (fileNameExt = ".txt") Or (fileNameExt = ".vcf") Then
L120:
                    errorLine = 120
                    pubFileName = YSUtil_GetTempFileName("TEMP")
                    pubFileName = pubFileName.Replace(".tmp", fileNameExt)

                    myRDOAttachment.SaveAsFile(pubFileName)
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SaveTXTAsPDF(pubFileName)
                    End If

                    If (success = False) Then
                        m_listOfFailedAttachments.Add(pubFileName)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                        GlobalShared.MyDeleteFile(pubFileName)
                    End If

                ElseIf (fileNameExt = ".msg") Then
' A nested message records no original name on either outcome. A failure adds only the temp path
' to m_listOfFailedAttachments, leaving it one entry ahead of m_listOfOriginalFailedAttachments.
L130:
                    errorLine = 130
                    itm = YSUtil_GetTempFileName("TEMP")
                    itm = itm.Replace(".tmp", ".msg")

                    myRDOAttachment.SaveAsFile(itm)
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SaveMSGAsPDF(itm, myRDOAttachment.FileName)
                    End If

                    If (success = False) Then
                        m_listOfFailedAttachments.Add(itm)
                    Else
                        GlobalShared.MyDeleteFile(itm)
                    End If

                ElseIf (fileNameExt = ".zip") Then
' On success only the temp zip is deleted. SaveZIPAsPDF itself records the names of the entries it
' converted.
L140:
                    errorLine = 140
                    strFileToDelete = YSUtil_GetTempFileName("TEMP")
                    strFileToDelete = strFileToDelete.Replace(".tmp", ".zip")

                    myRDOAttachment.SaveAsFile(strFileToDelete)
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SaveZIPAsPDF(strFileToDelete)
                    End If

                    If ((success = False)) Then
                        m_listOfFailedAttachments.Add(strFileToDelete)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        GlobalShared.MyDeleteFile(strFileToDelete)
                    End If

                ElseIf (fileNameExt = ".pub") Then
                    errorLine = 140
                    GlobalShared.WriteToLog("SaveAttachmentsAsPDF ", "File Extension :" & fileNameExt)
                    pubFileName = YSUtil_GetTempFileName("TEMP")
                    pubFileName = pubFileName.Replace(".tmp", fileNameExt)
                    myRDOAttachment.SaveAsFile(pubFileName)

                    GlobalShared.WriteToLog("SaveAttachmentsAsPDF ", " myTempPUBFullPath :" & pubFileName)
                    If (nativeAttachmentAlwaysWantedOption = True) Then
                        success = False
                    Else
                        success = SavePUBAsPDF(pubFileName)
                    End If

                    If (success = False) Then
                        m_listOfFailedAttachments.Add(pubFileName)
                        m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                    Else
                        m_listOfOriginalAttachments.Add(myRDOAttachment.FileName)

                        'Delete File
                        GlobalShared.MyDeleteFile(pubFileName)
                    End If
                Else
                    'If it is unsupported, save the file with the proper extension
L150:
                    ' Any other extension is saved unchanged and listed as native, so it still
                    ' travels with the output.
                    errorLine = 150
                    Dim myTempFullPath As String
                    myTempFullPath = YSUtil_GetTempFileName("TEMP")
                    myTempFullPath = myTempFullPath.Replace(".tmp", fileNameExt)

                    myRDOAttachment.SaveAsFile(myTempFullPath)

                    m_listOfFailedAttachments.Add(myTempFullPath)
                    m_listOfOriginalFailedAttachments.Add(myRDOAttachment.FileName)
                End If
            End If

            ' Each attachment's COM object is released inside the loop so a long message does not
            ' keep every attachment alive until the end.
            YSUtil_DestroyComObject(myRDOAttachment)
            myRDOAttachment = Nothing
        Next

        YSUtil_DestroyComObject(myRDOAttachments)
        myRDOAttachments = Nothing

        functionReturnValue = True

        Return functionReturnValue
L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.SaveAttachmentsAsPDF")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Sets all four margins to 36 points, which is half an inch at 72 points per inch. Returns
    ''' False after a reported error.
    ''' </summary>
    Private Function ChangeMargins(ByVal myWordDoc As Word.Document) As Boolean
        Try
            myWordDoc.PageSetup.TopMargin = 36
            myWordDoc.PageSetup.LeftMargin = 36
            myWordDoc.PageSetup.RightMargin = 36
            myWordDoc.PageSetup.BottomMargin = 36
        Catch ex As Exception
            Dim myCaption As String
            myCaption = "Reason: " & Err.Description
            YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.ChangeMargins")

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first inline shape that is a chart, or that is an OLE object whose class
    ''' type starts with "Excel" or whose icon label contains "xls". It returns False when none
    ''' match or an error is reported.
    ''' </summary>
    Private Function ContainsEmbeddedExcel(ByRef myWordDoc As Word.Document) As Boolean
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False

        Dim myInlineShapeObjects As Word.InlineShapes
        Dim myInlineShape As Word.InlineShape
        myInlineShapeObjects = myWordDoc.InlineShapes

        Dim myCount As Integer
        Dim myOLEFormat As Word.OLEFormat
        For myCount = 1 To myInlineShapeObjects.Count
            myInlineShape = myWordDoc.InlineShapes(myCount)

            If (myInlineShape.HasChart()) Then
                myInlineShape = Nothing
                functionReturnValue = True
                Exit For
            End If

            myOLEFormat = myInlineShape.OLEFormat
            If (myOLEFormat Is Nothing) = False Then
                If (myOLEFormat.ClassType.StartsWith("Excel")) Then
                    myOLEFormat = Nothing
                    myInlineShape = Nothing
                    functionReturnValue = True
                    Exit For
                ElseIf (myOLEFormat.IconLabel.Contains("xls")) Then
                    myOLEFormat = Nothing
                    myInlineShape = Nothing
                    functionReturnValue = True
                    Exit For
                ElseIf (myOLEFormat.IconLabel.Contains("xlsx")) Then
                    myOLEFormat = Nothing
                    myInlineShape = Nothing
                    functionReturnValue = True
                    Exit For
                End If
            End If

            myOLEFormat = Nothing
            myInlineShape = Nothing
        Next
        myInlineShapeObjects = Nothing
        Return functionReturnValue
L0:
        Dim myCaption As String
        myCaption = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.ContainsEmbeddedExcel")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Converts a workbook to a temp PDF in a private Excel instance that is hidden,
    ''' non-interactive and silent. The PDF path is added to m_listOfAttachments. Excel is quit only
    ''' when no workbooks remain open. True is returned whether or not a workbook was opened.
    ''' </summary>
    Private Function SaveXLSAsPDF(ByVal excelXLSFileName As String) As Boolean
        Dim excelApp As Excel.Application
        Dim excelWorkBook As Excel.Workbook
        Dim excelWorkBooks As Excel.Workbooks
        Dim excelWorkSheet As Excel.Worksheet
        Dim myRange As String
        Dim myPDFFullPath As String
        Dim myReadOnly As Integer = 2
        Dim myUpdateLinks As Boolean = True
        Dim myXLAppend As Excel.XlFixedFormatType = Excel.XlFixedFormatType.xlTypePDF

        On Error GoTo L0

        Dim functionReturnValue As Boolean = False

        excelApp = New Excel.Application
        excelApp.DisplayAlerts = False
        excelApp.ShowStartupDialog = False
        excelApp.ShowWindowsInTaskbar = False
        excelApp.AskToUpdateLinks = False
        excelApp.Interactive = False
        excelApp.Visible = False

        excelWorkBooks = excelApp.Workbooks

        ' The ReadOnly argument is passed as the integer 2, which is non-zero and so opens the
        ' workbook read-only; links are updated on open.
        excelWorkBook = excelWorkBooks.Open(excelXLSFileName, myUpdateLinks, myReadOnly)
        If (Not excelWorkBook Is Nothing) Then
            For Each excelWorkSheet In excelWorkBook.Worksheets
                ' The range per sheet is only written to the log; the export below covers the
                ' whole workbook.
                myRange = "A1:" & ExcelGetLastColumn(excelWorkSheet)
                myRange = myRange & ExcelGetLastRow(excelWorkSheet, 1)
                GlobalShared.WriteToLog("SaveXLSAsPDF", "Range: " & myRange)
            Next

            excelWorkBook.DoNotPromptForConvert = True
            myPDFFullPath = YSUtil_GetTempFileName("TEMP")
            myPDFFullPath = myPDFFullPath.Replace(".tmp", ".pdf")

            'Save to PDF
            excelWorkBook.ExportAsFixedFormat(myXLAppend, myPDFFullPath)
            excelWorkBook.Saved = True
            excelWorkBook.Close(False)
            YSUtil_DestroyComObject(excelWorkBook)
            excelWorkBook = Nothing
            m_listOfAttachments.Add(myPDFFullPath)
        End If

        If excelWorkBooks.Count = 0 Then
            excelApp.Quit()
        End If

        YSUtil_DestroyComObject(excelWorkBooks)
        excelWorkBooks = Nothing

        YSUtil_DestroyComObject(excelApp)
        excelApp = Nothing

        Return True
L0:
        Dim myCaption As String
        myCaption = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.SaveXLSAsPDF")
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Returns the column letter just past the last filled header cell in row 1, starting the walk
    ''' at the used range's column count. For example, with 3 used columns and C1 filled but D1
    ''' empty, it returns "D"; with C1 empty it returns "C". Results run through Chr(65 + n), so
    ''' counts above 25 go past "Z".
    ''' </summary>
    Private Function ExcelGetLastColumn(ByVal myExcelWorkSheet As Excel.Worksheet) As String
        Err.Clear()
        On Error Resume Next

        Dim myColumnCount As Integer = myExcelWorkSheet.UsedRange.Columns.Count

        Dim myCheckMore As Boolean = True
        While myCheckMore
            Dim myCell As Excel.Range = myExcelWorkSheet.Cells.Item(1, myColumnCount)
            Dim myCellContents As String = myCell.Text

            ' An empty or unreadable cell ends the walk and steps back to the last column checked
            ' as filled.
            If (Err.Number = 0) Then
                If (myCellContents Is Nothing) Then
                    myColumnCount = myColumnCount - 1
                    myCheckMore = False
                    Exit While
                ElseIf (myCellContents = "") Then
                    myColumnCount = myColumnCount - 1
                    myCheckMore = False
                    Exit While
                End If
            Else
                myColumnCount = myColumnCount - 1
                myCheckMore = False
                Exit While
            End If

            myColumnCount = myColumnCount + 1
            myCell = Nothing
        End While

        Err.Clear()

        'Return the value as a character (which is at the next column)
        Return Chr(65 + myColumnCount)

    End Function

    ''' <summary>
    ''' Estimates the last data row. When every used cell of row 1 is empty, the used row count is
    ''' bumped by one. The result is then stepped back only if the chosen cell's Text is Nothing; an
    ''' empty string keeps it. With 10 used rows and a filled header row the answer is 10. Errors
    ''' fall through to the candidate value.
    ''' </summary>
    Private Function ExcelGetLastRow(ByVal myExcelWorkSheet As Excel.Worksheet, ByVal columnEmailAddressIndex As Integer) As Integer
        Err.Clear()
        On Error Resume Next

        Dim myCellContents As String
        Dim myColumnCount As Integer = myExcelWorkSheet.UsedRange.Columns.Count

        'Count the number of cells in the first row that are empty.
        'If all of them are empty, we reached the last record.

        Dim myCount As Integer = 0
        Dim myCell As Excel.Range

L10:
        Dim myCounter As Integer
        For myCounter = 1 To myColumnCount
            myCell = myExcelWorkSheet.Cells.Item(1, myCounter)
            myCellContents = myCell.Text

            If (myCellContents Is Nothing) Then
                myCount = myCount + 1
            ElseIf (myCellContents = "") Then
                myCount = myCount + 1
            End If
        Next

        Dim myNewExcelLastRow As Integer
        If (myCount = myColumnCount) Then
            myNewExcelLastRow = myExcelWorkSheet.UsedRange.Rows.Count + 1
        Else
            myNewExcelLastRow = myExcelWorkSheet.UsedRange.Rows.Count
        End If

L12:
        myCell = myExcelWorkSheet.Cells.Item(myNewExcelLastRow, columnEmailAddressIndex)
        myCellContents = myCell.Text

        If (Err.Number = 0) Then
            If (myCellContents Is Nothing) Then
                ExcelGetLastRow = myNewExcelLastRow - 1
            Else
                ExcelGetLastRow = myNewExcelLastRow
            End If
        Else
            ExcelGetLastRow = myNewExcelLastRow
        End If
L14:
        Err.Clear()

L20:
    End Function

    ''' <summary>
    ''' Converts a presentation to a temp PDF through a new PowerPoint instance and adds the path to
    ''' m_listOfAttachments. PowerPoint is quit only when it has no other presentations open.
    ''' Returns True, or False after a reported error.
    ''' </summary>
    Private Function SavePPTAsPDF(ByVal powerpointPPTFileName As String) As Boolean
        'This routine converts a PPT or a PPTX file to a PDF
        On Error GoTo L0
        Dim errorLine As Integer = 2
        Dim functionReturnValue As Boolean = False

        Dim oPowerPointApplication As PowerPoint.Application
        Dim oPowerPointPresentation As PowerPoint.Presentation
        Dim myPDFFullPath As String
        Dim intent As PowerPoint.PpFixedFormatIntent

        Dim myFixedFormatType As PowerPoint.PpFixedFormatType

        oPowerPointApplication = New PowerPoint.Application
        oPowerPointApplication.DisplayAlerts = PowerPoint.PpAlertLevel.ppAlertsNone
        ' Opens read-only, as a titled document and without a window, so nothing appears on
        ' screen.
        oPowerPointPresentation = oPowerPointApplication.Presentations.Open(powerpointPPTFileName, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)

        If (Not oPowerPointPresentation Is Nothing) Then
            myPDFFullPath = YSUtil_GetTempFileName("TEMP")
            myPDFFullPath = myPDFFullPath.Replace(".tmp", ".pdf")

L4:
            errorLine = 4
            intent = PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint
            myFixedFormatType = PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF
            ' Export choices: print intent, slides only, no frames, hidden slides omitted, all
            ' slides, and no document properties. IRM settings and structure tags are kept,
            ' missing fonts are bitmapped, and the output is not restricted to PDF/A.
            oPowerPointPresentation.ExportAsFixedFormat(myPDFFullPath, myFixedFormatType, intent, Microsoft.Office.Core.MsoTriState.msoFalse, PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, PowerPoint.PpPrintOutputType.ppPrintOutputSlides, Microsoft.Office.Core.MsoTriState.msoFalse, Nothing, PowerPoint.PpPrintRangeType.ppPrintAll, "", False, True, True, True, False)

L6:
            errorLine = 6
            ' Marking the presentation saved lets Close run without a save prompt.
            oPowerPointPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
            oPowerPointPresentation.Close()

            System.Runtime.InteropServices.Marshal.ReleaseComObject(oPowerPointPresentation)
            oPowerPointPresentation = Nothing

            m_listOfAttachments.Add(myPDFFullPath)
        End If

L8:
        errorLine = 8
        If oPowerPointApplication.Presentations.Count = 0 Then
            oPowerPointApplication.Quit()
        End If
        oPowerPointApplication = Nothing

        Return True
L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.SavePPTAsPDF")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Rasterizes an image through ConvertToTiff and then hands the resulting TIFF to SaveIMGAsPDF.
    ''' It returns False when the helper produced no file.
    ''' </summary>
    Private Function SaveGIFAsPDF(ByVal graphicsIMGFileName As String) As Boolean
        'This routine converts a GIF file to a PDF
        On Error GoTo L0
        Dim errorLine As Integer = 2
        Dim functionReturnValue As Boolean = False
        Dim myTiffFileName As String

        errorLine = 4
        myTiffFileName = ConvertToTiff(graphicsIMGFileName)
        If (myTiffFileName <> "") Then
L6:
            errorLine = 6
            Return SaveIMGAsPDF(myTiffFileName)
        Else
            Return functionReturnValue
        End If

L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.SaveGIFAsPDF")

        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Converts a Publisher file to a temp PDF and adds it to m_listOfAttachments. It returns True
    ''' only after the export has run; any exception is reported and gives False.
    ''' </summary>
    Private Function SavePUBAsPDF(ByVal publicationFileName As String) As Boolean

        Dim errorLine As Integer
        Dim oPubAppln As Microsoft.Office.Interop.Publisher.Application
        Dim oPubDoc As Microsoft.Office.Interop.Publisher.Document
        Dim attachmentsaved As Boolean = False
        Dim myPDFFullPath As String

        Try
            GlobalShared.WriteToLog("SavePUBAsPDF", "Saving the publisher file to pdf")
            errorLine = 2
            oPubAppln = New Microsoft.Office.Interop.Publisher.Application()
            ' Opened read-only, and the last argument tells Publisher not to save changes when the
            ' document closes.
            oPubDoc = oPubAppln.Open(publicationFileName, True, True, Microsoft.Office.Interop.Publisher.PbSaveOptions.pbDoNotSaveChanges)
            errorLine = 4
            If (Not oPubDoc Is Nothing) Then
                errorLine = 8
                myPDFFullPath = YSUtil_GetTempFileName("TEMP")
                myPDFFullPath = myPDFFullPath.Replace(".tmp", ".pdf")
                errorLine = 10
                ' Exports every page once at print intent with document properties included.
                ' Colour images are downsampled to 300 dpi when above 450, and one-bit images to
                ' 1200 when above 1800.
                oPubDoc.ExportAsFixedFormat(Microsoft.Office.Interop.Publisher.PbFixedFormatType.pbFixedFormatTypePDF, myPDFFullPath, Microsoft.Office.Interop.Publisher.PbFixedFormatIntent.pbIntentPrinting, True, 300, 450, 1200, 1800, 1, oPubDoc.Pages.Count, 1, False, Microsoft.Office.Interop.Publisher.PbPrintStyle.pbPrintStyleDefault, False, False, False)
                errorLine = 12
                m_listOfAttachments.Add(myPDFFullPath)
                GlobalShared.WriteToLog("SavePUBAsPDF", "Count" & m_listOfAttachments.Count)
                attachmentsaved = True
                oPubDoc.Close()

                oPubDoc = Nothing

            End If

        Catch ex As Exception
            Dim myCaption As String
            myCaption = "Error occurred at line " & errorLine & ".  Reason: " & ex.GetBaseException.ToString
            YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.SavePUBAsPDF")
        End Try
        GlobalShared.WriteToLog("SavePUBAsPDF", "Saved the publisher file to pdf")
        SavePUBAsPDF = attachmentsaved
    End Function

    ''' <summary>
    ''' Converts plain text or a vCard to PDF by opening it in the shared Word instance, starting
    ''' Word first if needed. The PDF is saved to a temp path and added to m_listOfAttachments. Word
    ''' stays running for later files. True is returned even when the document could not be opened.
    ''' </summary>
    Private Function SaveTXTAsPDF(ByVal plainTXTFileName As String) As Boolean
        'This routine converts a TXT file to a PDF
        On Error GoTo L0
        Dim functionReturnValue As Boolean = False
        Dim myPDFFullPath As String
        Dim myWordDoc As Word.Document
        Dim myFormat2 As Word.WdSaveFormat

        If m_wordApp Is Nothing Then
            OpenWord()
        End If

        myWordDoc = OpenWordDoc(plainTXTFileName)

        If Not myWordDoc Is Nothing Then

            myPDFFullPath = YSUtil_GetTempFileName("TEMP")
            myPDFFullPath = myPDFFullPath.Replace(".tmp", ".pdf")

            myFormat2 = Word.WdSaveFormat.wdFormatPDF
            myWordDoc.SaveAs(myPDFFullPath, myFormat2, , , False)

            ' Marking the document saved and closing with False keeps Word from writing anything
            ' back to the source file.
            myWordDoc.Saved = True
            myWordDoc.Close(False)
            YSUtil_DestroyComObject(myWordDoc)
            myWordDoc = Nothing

            m_listOfAttachments.Add(myPDFFullPath)
        End If

        Return True

L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveTXTAsPDF")

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Extracts a zip archive to temp files and converts each extracted entry with the same
    ''' extension rules as SaveAttachmentsAsPDF, recursing into nested zips. It returns the success
    ''' of the last entry processed. Processing stops at the first failure, and a non-zip file or an
    ''' archive with no usable entries returns False.
    ''' </summary>
    Private Function SaveZIPAsPDF(ByVal zipFileName As String) As Boolean
        'This function extracts the zip file and attempts to save the attachment as PDF.
        Dim success As Boolean
        On Error GoTo L0
        Dim myExtractedFileName As String
        Dim listOfValidFiles As New ArrayList
        Dim functionReturnValue As Boolean = False
        Dim myFileExt As String
        Dim myTmpHold As String
        Dim entries As C1.C1Zip.C1ZipEntryCollection
        Dim zipFile As C1.C1Zip.C1ZipFile
        Dim myCount As Integer

        Dim listOfZipFiles As New ArrayList

        Dim zipFullName As String
        zipFullName = zipFileName

        'check to see if the file is a zip file
        If C1.C1Zip.C1ZipFile.IsZipFile(zipFullName) Then
            GlobalShared.WriteToLog("SaveZIPAsPDF", "Zip file candidate: " & zipFullName)

            zipFile = New C1.C1Zip.C1ZipFile(zipFullName)
            entries = zipFile.Entries

            Dim myEntry As C1.C1Zip.C1ZipEntry
            Dim tempFullName As String

            For myCount = 0 To entries.Count - 1
                tempFullName = YSUtil_GetTempFileName("TEMP")
                myEntry = entries(myCount)

                If Not (myEntry Is Nothing) Then
                    GlobalShared.WriteToLog("SaveZIPAsPDF", "Zip entry candidate: " & myEntry.FileName & " (" & myEntry.Attributes & ", " & myEntry.IsEncrypted & ")")

                    ' Extracts plain files only: entries with the Normal or Archive attribute or
                    ' no attributes, and not encrypted. Folder entries and encrypted files are
                    ' skipped without being reported.
                    If ((myEntry.Attributes And IO.FileAttributes.Normal) > 0 Or (myEntry.Attributes And IO.FileAttributes.Archive) > 0 Or myEntry.Attributes = 0) AndAlso myEntry.IsEncrypted = False Then
                        'ok to save attachment
                        GlobalShared.WriteToLog("SaveZIPAsPDF", "Zip entry candidate: " & myEntry.FileName)

                        myExtractedFileName = myEntry.FileName

                        ' The entry name and its extracted temp path are added together, so index
                        ' n in listOfZipFiles names the entry whose file is at index n in
                        ' listOfValidFiles.
                        listOfZipFiles.Add(myExtractedFileName)

                        myFileExt = System.IO.Path.GetExtension(myExtractedFileName)
                        myExtractedFileName = tempFullName.Replace(".tmp", myFileExt)

                        myEntry.Extract(myExtractedFileName)

                        listOfValidFiles.Add(myExtractedFileName)
                    End If
                End If

                myEntry = Nothing
            Next

            entries = Nothing
            zipFile.Close()
            zipFile = Nothing
        End If

        Dim i As Integer
        i = 0
        GlobalShared.WriteToLog("SaveZIPAsPDF", "Total zip entry candidates: " & listOfValidFiles.Count)
        For myCount = 0 To listOfValidFiles.Count - 1
            myExtractedFileName = listOfValidFiles(myCount)
            Dim attachmentFileName As String = "Zipped Attachment: " & myExtractedFileName
            RaiseEvent Progress(attachmentFileName)
            GlobalShared.WriteToLog("SaveZipAsPDF", "Working on " & myExtractedFileName)

            myFileExt = System.IO.Path.GetExtension(myExtractedFileName)
            myTmpHold = myFileExt.ToLower()

            'Determine handler based on extension
            If myTmpHold = ".pdf" Then
                ' A zipped PDF is used as extracted, with no flattening or load check, unlike a
                ' directly attached PDF.
                m_listOfAttachments.Add(myExtractedFileName)
                success = True
            ElseIf (myTmpHold = ".htm") Or (myTmpHold = ".html") Or (myTmpHold = ".rtf") Or (myTmpHold = ".doc") Or (myTmpHold = ".docx") Then
                success = SaveDOCAsPDF(myExtractedFileName)
            ElseIf (myTmpHold = ".xls") Or (myTmpHold = ".xlsx") Or (myTmpHold = ".xlsm") Or (myTmpHold = ".csv") Then
                success = SaveXLSAsPDF(myExtractedFileName)
            ElseIf (myTmpHold = ".ppt") Or (myTmpHold = ".pptx") Then
                success = SavePPTAsPDF(myExtractedFileName)
            ElseIf (myTmpHold = ".jpg") Or (myTmpHold = ".jpeg") Or (myTmpHold = ".gif") Or _
                (myTmpHold = ".tif") Or (myTmpHold = ".tiff") Or (myTmpHold = ".png") Or _
                (myTmpHold = ".bmp") Or (myTmpHold = ".fax") Or (myTmpHold = ".emf") Or _
                (myTmpHold = ".psd") Or (myTmpHold = ".pcd") Or (myTmpHold = ".pcx") Or _
                (myTmpHold = ".pnm") Or (myTmpHold = ".tga") Or (myTmpHold = ".tla") Or _
                (myTmpHold = ".wbmp") Or (myTmpHold = ".wmf") Then
                success = SaveIMGAsPDF(myExtractedFileName)
            ElseIf (myTmpHold = ".txt") Or (myTmpHold = ".vcf") Then
                success = SaveTXTAsPDF(myExtractedFileName)
            ElseIf (myTmpHold = ".msg") Then
                success = SaveMSGAsPDF(myExtractedFileName, listOfZipFiles(myCount))
            ElseIf (myTmpHold = ".zip") Then
                success = SaveZIPAsPDF(myExtractedFileName)
            ElseIf (myTmpHold = ".pub") Then
                success = SavePUBAsPDF(myExtractedFileName)
            Else
                success = False
            End If

            ' A failure leaves the remaining entries unconverted and makes the whole zip return
            ' False, so the caller keeps the zip itself as a native attachment.
            If success <> True Then
                'Stop at the first file that could not be saved
                Exit For
            End If

            myExtractedFileName = listOfZipFiles(myCount)
            If myTmpHold <> ".msg" Then
                m_listOfOriginalAttachments.Add(myExtractedFileName)
            End If
        Next

        ' Every extracted file that is not a PDF is deleted, including ones that failed or were
        ' never processed. Extracted PDFs are kept because their paths are still listed for
        ' merging.
        For myCount = 0 To listOfValidFiles.Count - 1
            myExtractedFileName = listOfValidFiles(myCount)

            If Not myExtractedFileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                'Delete the attachment once it has been saved as PDF.
                GlobalShared.MyDeleteFile(myExtractedFileName)
            End If
        Next

        Return success

L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.SaveZIPAsPDF")
        If zipFile IsNot Nothing Then zipFile.Close()
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Rasterizes a file through the external helper and returns the TIFF path it reports, or an
    ''' empty string on error or timeout. The exchange goes through an XML request file and a
    ''' registry value the helper writes back.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Private Function ConvertToTiff(ByVal myTempPDFFullPath As String) As String
        'This function submits the file to the print helper and waits for the saved tiff file name
        On Error GoTo L0
        Dim currentTime As Date
        Dim elapsedTime As TimeSpan
        Dim savedTiffFileName As String
        Dim keepWaiting As Boolean
        Dim errorLine As Integer = 2

        ConvertToTiff = ""
        ' The result value is cleared before the job starts, so a path left by an earlier run
        ' cannot be taken as this job's answer.
        SaveSetting(YSUtil_GetAppTitle(), "SaveAsPDFPro", "SavedTIFFilename", "")

        errorLine = 4
        Dim myPrintStyle As String
        Dim myWriter As StreamWriter
        Dim myXMLFileName As String
        Dim myProcessList As New CProcessList
        Dim startTime As Date

        ' Only warns when a previous helper process is still running; conversion continues
        ' regardless.
        If myProcessList.IsProcessRunning("PrintHelperEx") Then
            YSUtil_MsgBox("Error occurred.  Trying to convert a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway...", vbOKOnly, "SaveAsPDFPro.PrintItem")
        End If
        myProcessList = Nothing

        errorLine = 6
        ' Each request gets its own XML file in the user's temp folder, so concurrent or leftover
        ' requests do not overwrite one another.
        myXMLFileName = YSUtil_GetUserTempFolder(False) & GlobalShared.GetUniqueXMLFileName()
        myWriter = New StreamWriter(myXMLFileName, False)
        myWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        myWriter.WriteLine("<PrinterRequest>")
        myWriter.WriteLine("<Section>SaveAsPDFPro</Section>")
        myWriter.WriteLine("<FriendlyName>Save As PDF Pro</FriendlyName>")
        myPrintStyle = "Convert"
        myWriter.WriteLine("<PrintStyle>" & myPrintStyle & "</PrintStyle>")
        myWriter.WriteLine("<PDF_DPI>300</PDF_DPI>")
        myWriter.WriteLine("<Password></Password>")
        GlobalShared.WriteToLog("PrintItem", "New strPath: " & myTempPDFFullPath)
        myWriter.WriteLine("<FileToPrint>CDATA[" & myTempPDFFullPath & "]</FileToPrint>")
        myWriter.WriteLine("</PrinterRequest>")
        myWriter.Flush()
        myWriter.Close()
        myWriter.Dispose()
        myWriter = Nothing

        errorLine = 8
        GlobalShared.WriteToLog("PrintItem", "Preparing PDF at " & myTempPDFFullPath)
        ' Launches PrintHelperEx.exe from the application folder with the request file as its only
        ' argument. The quotes around both paths keep spaces intact, and the window is hidden.
        ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\PrintHelperEx.exe """, """" & myXMLFileName & """", "", 0)
        GlobalShared.WriteToLog("PrintItem", "Successfully submitted PDF conversion job")

        errorLine = 10
        startTime = Now
        keepWaiting = True
        ' Polls the registry every 100 ms. The value "Error" ends with an empty result, any other
        ' non-empty value is returned as the TIFF path, and after 120 seconds the loop gives up
        ' with an empty result.
        While keepWaiting
            savedTiffFileName = GetSetting(YSUtil_GetAppTitle(), "SaveAsPDFPro", "SavedTIFFilename", "")
            If (savedTiffFileName = "Error") Then
                keepWaiting = False
                Exit While
            End If

            If (savedTiffFileName <> "") Then
                ConvertToTiff = savedTiffFileName
                keepWaiting = False
                Exit While
            End If

            errorLine = 12
            Threading.Thread.Sleep(100)
            currentTime = Now
            elapsedTime = currentTime.Subtract(startTime)
            If (elapsedTime.TotalSeconds > 120) Then
                keepWaiting = False
                Exit While
            End If
        End While

        Exit Function
L0:
        Dim myCaption As String
        myCaption = "Error occurred at line " & errorLine & ".  Reason: " & Err.Description
        YSUtil_MsgBox(myCaption, MsgBoxResult.Ok, "SaveAsPDFPro.ConvertToTiff")
    End Function

    ''' <summary>
    ''' Returns the path unchanged if it is free; otherwise it appends "-1", "-2" and so on before
    ''' the extension until a free name is found. For example, when "Out\Mail.pdf" and
    ''' "Out\Mail-1.pdf" both exist, the result is "Out\Mail-2.pdf". On error it returns Nothing
    ''' after the message.
    ''' </summary>
    Private Function GetUniqueFileName(ByVal fullPathName As String) As String
        On Error GoTo L0

        Dim folderName As String
        Dim filename As String
        Dim counter As String
        Dim extension As String

        Dim myFileName As String
        myFileName = fullPathName
        counter = 0

        folderName = System.IO.Path.GetDirectoryName(myFileName)
        filename = System.IO.Path.GetFileNameWithoutExtension(myFileName)
        extension = System.IO.Path.GetExtension(myFileName)

        While My.Computer.FileSystem.FileExists(myFileName)
            counter = counter + 1
            myFileName = folderName & System.IO.Path.DirectorySeparatorChar & _
                filename & "-" & counter & extension
        End While

        Return myFileName

L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.GetUniqueFileName")
    End Function

    ''' <summary>
    ''' Counts all form fields in the document. Any error, or a Nothing list, leaves the function's
    ''' default result of 0, so callers treat the document as having no fields.
    ''' </summary>
    Private Function FetchFormFieldsCount(ByVal myPDFDocument As Gnostice.PDFOne.PDFDocument) As Integer
        On Error Resume Next

        Dim myFormFields As System.Collections.ArrayList
        myFormFields = myPDFDocument.GetAllFormFields("-")

        If Not (myFormFields Is Nothing) Then
            FetchFormFieldsCount = myFormFields.Count
        End If

        Err.Clear()

    End Function

    ''' <summary>
    ''' Win32 declarations grouped in a nested class. The "A"-suffixed aliases bind the ANSI entry
    ''' points, so strings are marshalled as ANSI text.
    ''' </summary>
    Friend NotInheritable Class SafeNativeMethods
        Friend Declare Function GetTickCount Lib "kernel32" () As Integer

        Friend Declare Function GetWindowThreadProcessId Lib "user32" _
        (ByVal Hwnd As IntPtr, _
        ByRef lpdwProcessId As Integer) As Integer

        Friend Declare Function GetLongPathName Lib "kernel32" _
        Alias "GetLongPathNameA" _
        (ByVal lpszShortPath As String, _
        ByVal lpszLongPath As String, _
        ByVal cchBuffer As Integer) As Integer

        Friend Declare Function ShellExecute Lib "shell32.dll" _
        Alias "ShellExecuteA" _
        (ByVal hWnd As Integer, _
        ByVal lpOperation As String, _
        ByVal lpFile As String, _
        ByVal lpParameters As String, _
        ByVal lpDirectory As String, _
        ByVal nShowCmd As Integer) As Integer

        ''' <summary>
        ''' bufferSize is passed by reference: it gives the StringBuilder capacity going in and
        ''' holds the length Windows reports coming back.
        ''' </summary>
        Friend Declare Function GetDefaultPrinter Lib "winspool.drv" _
        Alias "GetDefaultPrinterA" _
        (ByVal szPrinter As System.Text.StringBuilder, _
        ByRef bufferSize As Integer) As Boolean

        Friend Declare Function SetDefaultPrinter Lib "winspool.drv" _
        Alias "SetDefaultPrinterA" _
        (ByVal szPrinter As String) As Boolean
    End Class

End Class
End Namespace
