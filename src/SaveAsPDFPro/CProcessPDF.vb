' Runs one configured rule against one Outlook message. A worker fills ProcessInfo and calls
' ProcessToPDF, which passes to SaveToPDF to produce the PDF. SaveToPDF then applies the rule's
' follow-up actions in a fixed order: clear a stale failure category, run the claim check and
' forward, add the success category, set read state, print, run a program, and move the message.
' When no PDF path comes back, a failure branch instead tags the message, marks it unread and may
' move it to an exception folder. SaveToMonolithicPDFFile and SaveToPDFPortfolio take lists of
' existing PDFs and apply only the event and program actions. Errors in each method jump to an On
' Error handler that reports the last LineOfError checkpoint reached.
Imports System.Drawing.Printing
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption
Imports System.Runtime.InteropServices
Imports MSXML2
Imports System.Threading
Imports ElnetoShared.CYSUtil
Imports ElnetoShared.Extensions
Imports SaveAsPDFPro.CProcessPDF
Imports SaveAsPDFPro.SaveAsPDFShared.GlobalShared
Imports Gnostice.PDFOne
Imports System.Text.RegularExpressions
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO



Namespace SaveAsPDFPro

  Partial Public Class CProcessPDF

    Public _pdfFileReader As PdfReader
    Public _pdfWriter As PdfWriter

    ''' <summary>
    ''' Extra file paths sent to the print module after the main PDF, one message each, in list
    ''' order.
    ''' </summary>
    Private ListOfPrintAttachments As New ArrayList

    Public Const TYPE_FIELD As String = "TYPE"
    Public Const TYPE_CAPTION As String = "File type"

    Public Const FILE_FIELD As String = "FILE"
    Public Const FILE_CAPTION As String = "File name"

    Public Sub Dispose()
      Finalize()
    End Sub

    ''' <summary>
    ''' Because PassProccesStut is a structure, writes such as ProcessInfo.SavedFileName change this
    ''' field in place, but a copy taken elsewhere will not see them.
    ''' </summary>
    Public ProcessInfo As New PassProccesStut
    ''' <summary>
    ''' Shared, so a single lock serialises the settings write across every CProcessPDF instance,
    ''' not only within one worker.
    ''' </summary>
    Private Shared ReadOnly LastSavedFilePathLock As New Object

    ''' <summary>
    ''' Entry point for a worker. It returns False with ErrorText "Email is Nothing" when no message
    ''' was supplied. Otherwise it records SavedFileName as the last saved path after every attempt,
    ''' including a failed one, where the path may be empty.
    ''' </summary>
    Public Function ProcessToPDF() As Boolean
      Dim thisWasSuccessful As Boolean


      If ProcessInfo.RDOMail IsNot Nothing Then
        thisWasSuccessful = SaveToPDF(ProcessInfo.RdoSession, ProcessInfo.RDOMail)

        ' Mono's settings store fails when two workers save at the same moment.
        SyncLock LastSavedFilePathLock
          SaveSetting(YSUtil_GetAppTitle, "SaveAsPDFPro", "LastSavedFilePath", ProcessInfo.SavedFileName)
        End SyncLock

      Else
        ProcessInfo.ErrorText = "Email is Nothing"
      End If

      Return thisWasSuccessful
    End Function

#Region "Save to PDF"

    Public Function SaveToPDF(rdoSession As RDOSession, myRDOEmail As RDOMail) As Boolean
      ' Any runtime error from here on jumps to PROC_ERR, which still returns
      ' CreateAFileSuccessful. An error raised after the PDF was written therefore returns True
      ' while ErrorText holds the error description.
      On Error GoTo PROC_ERR

      ' A disabled rule returns False before logging and leaves ErrorText and SavedFileName as
      ' they were.
      If ProcessInfo.Rule.Enabled = False Then
        Return False
      End If

      Dim PDFFilePath As String
      Dim MarkEmailReadValue As Integer
      Dim MarkEmailCategoryValue As String
      Dim CurrentCategories As Outlook.Categories

      Const PROC_NAME As String = "CRule.SaveToPDF"
      WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Submitting ", myRDOEmail.MessageClass, " with subject ", myRDOEmail.Subject,
                                                    " for saving with rule ", ProcessInfo.Rule.RuleId.ToString))

      ' Checkpoint value shown by PROC_ERR. Some numbers repeat, such as 20, so a report narrows
      ' the failure to a region rather than a single statement.
      Dim LineOfError As Integer
      LineOfError = 4

      Dim CreateAFileSuccessful As Boolean = False

      ' An empty path is how the save step signals failure; it selects the failure branch below.
      PDFFilePath = SaveEmailAsPDF(myRDOEmail)
      ProcessInfo.SavedFileName = PDFFilePath

      ' Logged before the path is checked, so this line also appears when the returned path is
      ' empty.
      WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Successfully saved: ", PDFFilePath))


      If PDFFilePath <> "" Then
        LineOfError = 6
        CreateAFileSuccessful = True

        If ProcessInfo.PDFEvents Then
          ' UpdateRule is shared, so every subscriber sees this rule, whichever worker raised it.
          RaiseEvent UpdateRule(ProcessInfo.Rule)
        End If

        LineOfError = 8

        ' On success, any failure category an earlier attempt left on the email is cleared: only the
        ' entry equal to it is dropped, so "Failed;Urgent" and "Urgent;Failed" both become "Urgent"
        ' and "Not Failed" stays.
        MarkEmailCategoryValue = ProcessInfo.Rule.ActionsCategoriesFailure
        ' Both "(none)" and an empty string mean no failure category is configured, so nothing is
        ' removed.
        If MarkEmailCategoryValue <> "(none)" Then
          If MarkEmailCategoryValue <> "" Then
            LineOfError = 10
            ' Turns a Nothing category list into "" so the Contains test below cannot fail on
            ' Nothing.
            Dim tempCat As String = If(myRDOEmail.Categories Is Nothing, "", myRDOEmail.Categories)

            LineOfError = 12
            If tempCat.Contains(MarkEmailCategoryValue) Then
              LineOfError = 14
              myRDOEmail.Categories = (";" & tempCat & ";").Replace(";" & MarkEmailCategoryValue & ";", ";").Trim(";"c)
            End If
          End If
        End If

        If ProcessInfo.Rule.CustomActionsWanted Then

          Dim sRptTimestamp As Date
          Dim sClaimNumber As String = String.Empty
          Dim serviceMessage As String = String.Empty
          Dim serverClaimNumber As String = String.Empty

          ' ReceivedTime is converted to text and back to Date through the current culture. The
          ' timestamp sent on is later formatted as, for example, 2019-03-05T14:07:00.
          sRptTimestamp = myRDOEmail.ReceivedTime.ToString

          '"Microsoft Corporation Annual Report [2017]-2019"
          WriteToLog("SaveToPDF", "Regex FindIn: " + myRDOEmail.Subject)
          ' The pattern takes the first four-digit number starting with 2 that is followed by a
          ' dash and digits. A subject "Report 2019-42 final" yields "2019-42". With no match,
          ' Value is the empty string, so sClaimNumber stays "".
          Dim CaptureMyReportNumber As Match = Regex.Match(myRDOEmail.Subject, "[2]\d{3}-\d+")
          sClaimNumber = CaptureMyReportNumber.Value
          WriteToLog("SaveToPDF", "Regex Claim Result: " + sClaimNumber)

          DoSendSoapXML(sRptTimestamp.ToString("yyyy-MM-ddTHH:mm:ss"), sClaimNumber, serviceMessage, serverClaimNumber)

          ' A copy is forwarded only when the service sent back a message in serviceMessage or its
          ' claim number differs from the one in the subject. With no claim in the subject and an
          ' empty server reply, nothing is sent.
          If (serviceMessage.Length <> 0) Or (sClaimNumber <> serverClaimNumber) Then

            If serviceMessage.Length = 0 Then
              ' Fallback text when only the numbers differ. For example, subject claim 2019-42
              ' against server 2019-43 gives "Claim Number = 2019-42 Claim Number Server Return =
              ' 2019-43".
              serviceMessage = "Claim Number = " & sClaimNumber & " Claim Number Server Return = " & serverClaimNumber
            End If


            Dim saveAsType As Redemption.rdoSaveAsType = Redemption.rdoSaveAsType.olMSGUnicode
            Dim sEmailCopy As String = YSUtil_GetTempFileNameGUID("TEMP")
            ' Only the temp directory is kept from the generated name. The copy is then named
            ' after the claim number, so two messages with the same claim, or with none, reuse one
            ' file name; the delete below clears the earlier copy first.
            sEmailCopy = System.IO.Path.GetDirectoryName(sEmailCopy)

            If sClaimNumber.Length <> 0 Then
              sEmailCopy = sEmailCopy + "\" + sClaimNumber + ".msg"
            Else
              sEmailCopy = sEmailCopy + "\" + "NoClaimNumber.msg"
            End If
            'SaveAs Doesn't like existing files. Might be safe in temp dir
            If System.IO.File.Exists(sEmailCopy) Then System.IO.File.Delete(sEmailCopy)
            myRDOEmail.SaveAs(sEmailCopy, saveAsType)

            ' Polls IsDone every 200 ms while pumping the message loop. There is no timeout, so
            ' the worker waits here until IsDone reports the copy finished.
            While Not IsDone(sEmailCopy)
              Application.DoEvents()
              'Light weight sleep.
              Thread.Sleep(200)
            End While

            ' The forwarded mail gets both the .msg copy of the original and the PDF path saved
            ' above.
            SendEmail(rdoSession, sClaimNumber, sRptTimestamp.ToString("yyyy-MM-ddTHH:mm:ss"), serviceMessage, sEmailCopy, ProcessInfo.SavedFileName)

          End If


        End If

        LineOfError = 20

        ' Adding the success category happens after the custom actions, so those actions see the
        ' categories as they stood before it.
        If ProcessInfo.Rule.ActionsCategorySuccessfulWanted Then
          MarkEmailCategoryValue = ProcessInfo.Rule.ActionsCategoriesSuccessful
          WriteToLog("CRule.SaveToPDF", String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " MarkEmailCategoryValue: ", MarkEmailCategoryValue))

          LineOfError = 20
          If MarkEmailCategoryValue <> "(none)" Then
            ' In Visual Basic, Nothing compares equal to "", so a message with no categories takes
            ' this branch and gets the value directly.
            If myRDOEmail.Categories = "" Then
              LineOfError = 22
              myRDOEmail.Categories = MarkEmailCategoryValue
            Else
              ' Contains is a substring test. An existing entry such as "Not Done" counts as
              ' already holding "Done", and an empty configured value always counts as found, so
              ' nothing is appended.
              If myRDOEmail.Categories.Contains(MarkEmailCategoryValue) Then
                LineOfError = 24
                WriteToLog("CRule.SaveToPDF", String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Category found : ", MarkEmailCategoryValue))

              Else
                LineOfError = 26
                myRDOEmail.Categories = String.Concat(myRDOEmail.Categories, ";", MarkEmailCategoryValue)
              End If
            End If
          End If
        End If
        LineOfError = 28

        WriteToLog("CRule.SaveToPDF", String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Post Process Email Action: ", CStr(ProcessInfo.Rule.ActionsPostProcessEmail)))

        ' Only the read and unread options change the message. Each one is followed by Save so the
        ' flag persists; any other option leaves the read state alone.
        If ProcessInfo.Rule.ActionsPostProcessEmail = m_optPostProcessing_read Then
          LineOfError = 30
          WriteToLog("CRule.SaveToPDF", String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Setting email to 'Read'"))
          myRDOEmail.UnRead = False
          myRDOEmail.Save()
        ElseIf ProcessInfo.Rule.ActionsPostProcessEmail = m_optPostProcessing_unread Then
          LineOfError = 32
          WriteToLog("CRule.SaveToPDF", String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Setting email to 'Unread'"))
          myRDOEmail.UnRead = True
          myRDOEmail.Save()
        End If

        LineOfError = 34

        If ProcessInfo.Rule.ActionsPrintWanted Then

          ' Printing is skipped silently when no engine is attached. Files are handed to the
          ' AutoPrintPro module as messages of the form "Print:<path>; UsingRule:<rule>".
          If ProcessInfo.Engine IsNot Nothing Then

            WriteToLog("CRule.SaveToPDF", String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Printing: ", PDFFilePath))
            ProcessInfo.Engine.YSSendMessageToModule("AutoPrintPro", String.Concat("Print:", PDFFilePath, "; UsingRule:", ProcessInfo.Rule.ActionsAutoPrintProRule))

            If ListOfPrintAttachments.Count <> 0 Then
              Dim I As Integer
              Dim myPrintFilePath As String
              For I = 0 To ListOfPrintAttachments.Count - 1
                myPrintFilePath = ListOfPrintAttachments(I)
                ProcessInfo.Engine.YSSendMessageToModule("AutoPrintPro", String.Concat("Print:", myPrintFilePath, "; UsingRule:", ProcessInfo.Rule.ActionsAutoPrintProRule))
              Next
            End If
          End If
        End If

        LineOfError = 36

        ' The argument order differs between the two calls. The custom command goes first with the
        ' PDF path second, while the built-in form passes the PDF path first, then the folder,
        ' then the command.
        If ProcessInfo.Rule.ActionsExecuteProgramWanted Then
          If ProcessInfo.Rule.ActionsExecuteCustomWanted Then
            ExecuteProgram(ProcessInfo.Rule.ActionsExecuteCustom, PDFFilePath, String.Empty)
          Else
            ExecuteProgram(PDFFilePath, ProcessInfo.Rule.ActionsExecuteBuiltInFolder, ProcessInfo.Rule.ActionsExecuteBuiltInCommand)
          End If
        End If

        LineOfError = 38

        If ProcessInfo.Rule.ActionsMoveToFolderWanted Then
          WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " MoveToFolderWanted: ", ProcessInfo.Rule.ActionsMoveToFolderWanted.ToString))

          ' The destination is rebuilt from the entry id, store id and name stored in the rule,
          ' then resolved against the current session.
          Dim CurrentSaveAsPDF_ProFolder As New SaveAsPDFShared.COutlookFolder
          CurrentSaveAsPDF_ProFolder.EntryId = ProcessInfo.Rule.ActionsMoveToFolderEntryId
          CurrentSaveAsPDF_ProFolder.StoreId = ProcessInfo.Rule.ActionsMoveToFolderStoreId
          CurrentSaveAsPDF_ProFolder.Name = ProcessInfo.Rule.ActionsMoveToFolderName
          Dim myNewFolder As Redemption.RDOFolder
          myNewFolder = CurrentSaveAsPDF_ProFolder.FetchRDOFolder(rdoSession)

          ' When the folder cannot be resolved, two message boxes are shown and the message stays
          ' where it is. The method still goes on to return success.
          If myNewFolder Is Nothing Then
            YSUtil_MsgBox(String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Error occurred trying to create destination folder: ", ProcessInfo.Rule.ActionsMoveToFolderName), MsgBoxResult.Ok, "SaveAsPDFPro.CRule.SaveToPDF")

            MsgBox("Warning: Could not obtain destination folder " & ProcessInfo.Rule.ActionsMoveToFolderName, vbOKOnly, "Save As PDF Pro")
          Else
            'Need to move but, ignore errors.

            Dim myOtherNewFolder As RDOFolder2 = myNewFolder
            MoveTheEmail(myRDOEmail, myOtherNewFolder)
            myOtherNewFolder = Nothing
          End If

          myNewFolder = Nothing
          CurrentSaveAsPDF_ProFolder = Nothing
        End If

      Else
        LineOfError = 40
        ' Failure handling runs only when the PDF path is empty. The category and unread steps
        ' apply only when ActionsCategoryFailureWanted is on; the exception move below does not
        ' depend on that flag.
        If ProcessInfo.Rule.ActionsCategoryFailureWanted Then
          MarkEmailCategoryValue = ProcessInfo.Rule.ActionsCategoriesFailure
          If MarkEmailCategoryValue <> "(none)" Then
            If MarkEmailCategoryValue <> "" Then
              WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " MarkEmailCategoryValue (on failure): ", MarkEmailCategoryValue, "; Current categories: ", myRDOEmail.Categories))

              If myRDOEmail.Categories <> "" Then
                If myRDOEmail.Categories.Contains(MarkEmailCategoryValue) Then
                  WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Category found : ", MarkEmailCategoryValue))

                Else
                  myRDOEmail.Categories = String.Concat(myRDOEmail.Categories, ";", MarkEmailCategoryValue)
                End If
              Else
                myRDOEmail.Categories = MarkEmailCategoryValue
              End If
            End If
          End If
          LineOfError = 42
          ' Unread is forced only when the message is currently read, so an already unread message
          ' is not saved again.
          If myRDOEmail.UnRead = False Then ' should always be unread if failed to print
            'No need for this since you never want the email to be set to Read, unless the PDF was printed successfully
            WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Failed to print so setting email to 'Unread'"))
            myRDOEmail.UnRead = True
            myRDOEmail.Save()
          End If
        End If

        LineOfError = 44

        ' The exception move uses its own folder settings and runs after the failure category and
        ' unread steps.
        If ProcessInfo.Rule.ExceptionsMoveWanted Then
          WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Exceptions MoveToFolderWanted: ", ProcessInfo.Rule.ExceptionsMoveWanted.ToString))

          Dim CurrentSaveAsPDF_ProFolder As New SaveAsPDFShared.COutlookFolder
          CurrentSaveAsPDF_ProFolder.EntryId = ProcessInfo.Rule.ExceptionsMoveToFolderEntryId
          CurrentSaveAsPDF_ProFolder.StoreId = ProcessInfo.Rule.ExceptionsMoveToFolderStoreId
          CurrentSaveAsPDF_ProFolder.Name = ProcessInfo.Rule.ExceptionsMoveToFolderName
          Dim myNewFolder As Redemption.RDOFolder
          myNewFolder = CurrentSaveAsPDF_ProFolder.FetchRDOFolder(rdoSession)

          If myNewFolder Is Nothing Then
            YSUtil_MsgBox(String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Error occurred trying to create (exception) destination folder: ", ProcessInfo.Rule.ExceptionsMoveToFolderName), MsgBoxResult.Ok, "SaveAsPDFPro.CRule.SaveToPDF")
            MsgBox("Warning: Could not obtain (exception) destination folder " & ProcessInfo.Rule.ExceptionsMoveToFolderName, vbOKOnly, "Save As PDF Pro")
          Else
            Dim myOtherNewFolder As RDOFolder2 = myNewFolder
            MoveTheEmail(myRDOEmail, myOtherNewFolder)
            myOtherNewFolder = Nothing
          End If

          myNewFolder = Nothing
          CurrentSaveAsPDF_ProFolder = Nothing
        End If
      End If

      LineOfError = 46

      ' ErrorText is cleared only on success. A failure without a runtime error keeps whatever
      ' text ErrorText already held.
      If CreateAFileSuccessful Then ProcessInfo.ErrorText = String.Empty

      Return CreateAFileSuccessful

PROC_ERR:
      YSUtil_MsgBox(String.Concat("Error occurred at line ", CStr(LineOfError), ".Process #", CStr(ProcessInfo.ProcessNumber), " Reason: ", Err.Description), Nothing, "SaveAsPDFPro.CRule.SaveToPDF")

      ProcessInfo.ErrorText = Err.Description

      Return CreateAFileSuccessful

    End Function

    ''' <summary>
    ''' Merges the listed PDFs into one file through CreateMonolithicPDF, then applies only the
    ''' UpdateRule event and the run-program action. Unlike SaveToPDF, its error handler does not
    ''' set ProcessInfo.ErrorText.
    ''' </summary>
    Public Function SaveToMonolithicPDFFile(monolithicFileName As String, myListOfPDFs As List(Of String)) As Boolean
      On Error GoTo PROC_ERR

      If ProcessInfo.Rule.Enabled = False Then
        Return False
      End If

      Const PROC_NAME As String = "CRule.SaveToMonolithicPDFFile"
      WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Submitting ", CStr(myListOfPDFs.Count), " files for saving as a single monolithic file with rule ", CStr(ProcessInfo.Rule.RuleId)))

      Dim LineOfError As Integer
      LineOfError = 4

      Dim CreateAFileSuccessful As Boolean = False
      ' The log line below prints this Boolean as True or False, not a file path.
      Dim successful As Boolean = CreateMonolithicPDF(monolithicFileName, myListOfPDFs)
      WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Successfully saved: ", CStr(successful)))


      If successful Then
        LineOfError = 6
        CreateAFileSuccessful = True

        If ProcessInfo.PDFEvents Then
          RaiseEvent UpdateRule(ProcessInfo.Rule)
        End If

        LineOfError = 26

        If ProcessInfo.Rule.ActionsExecuteProgramWanted Then
          If ProcessInfo.Rule.ActionsExecuteCustomWanted Then
            ExecuteProgram(ProcessInfo.Rule.ActionsExecuteCustom, monolithicFileName, String.Empty)
          Else
            ExecuteProgram(monolithicFileName, ProcessInfo.Rule.ActionsExecuteBuiltInFolder, ProcessInfo.Rule.ActionsExecuteBuiltInCommand)
          End If
        End If

      Else
        LineOfError = 20


      End If

      LineOfError = 24


      Return CreateAFileSuccessful

PROC_ERR:
      YSUtil_MsgBox(String.Concat("Error occurred at line ", CStr(LineOfError), ".Process #", CStr(ProcessInfo.ProcessNumber), " Reason: ", Err.Description), Nothing, "SaveAsPDFPro.CRule.SaveToMonolithicPDFFile")

      Return CreateAFileSuccessful
    End Function


    ''' <summary>
    ''' Adds each source PDF to the same portfolio file, one CreatePDFPortfolioItext call per file,
    ''' then applies the same event and program actions as the monolithic save.
    ''' </summary>
    Public Function SaveToPDFPortfolio(pdfPortfolioName As String, myListOfPDFs As List(Of String)) As Boolean
      On Error GoTo PROC_ERR

      If ProcessInfo.Rule.Enabled = False Then
        Return False
      End If

      Const PROC_NAME As String = "CRule.SaveToPDFPortfolio"
      WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Submitting ", CStr(myListOfPDFs.Count), " files for saving as a PDF Portfolio with rule ", CStr(ProcessInfo.Rule.RuleId)))

      Dim LineOfError As Integer
      LineOfError = 4

      Dim CreateAFileSuccessful As Boolean = False
      Dim successful As Boolean
      ' successful ends up holding the result of the last call only. With an empty list, it stays
      ' False and no actions run.
      For Each sourceFile In myListOfPDFs
        successful = CreatePDFPortfolioItext(pdfPortfolioName, sourceFile)
      Next

      WriteToLog(PROC_NAME, String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Successfully saved: ", CStr(successful)))


      If successful Then
        LineOfError = 6
        CreateAFileSuccessful = True

        If ProcessInfo.PDFEvents Then
          RaiseEvent UpdateRule(ProcessInfo.Rule)
        End If

        LineOfError = 26

        If ProcessInfo.Rule.ActionsExecuteProgramWanted Then
          If ProcessInfo.Rule.ActionsExecuteCustomWanted Then
            ExecuteProgram(ProcessInfo.Rule.ActionsExecuteCustom, pdfPortfolioName, String.Empty)
          Else
            ExecuteProgram(pdfPortfolioName, ProcessInfo.Rule.ActionsExecuteBuiltInFolder, ProcessInfo.Rule.ActionsExecuteBuiltInCommand)
          End If
        End If

      Else
        LineOfError = 20


      End If
      LineOfError = 24


      Return CreateAFileSuccessful

PROC_ERR:
      YSUtil_MsgBox(String.Concat("Error occurred at line ", CStr(LineOfError), ".Process #", CStr(ProcessInfo.ProcessNumber), " Reason: ", Err.Description), Nothing, "SaveAsPDFPro.CRule.SaveToPDFPortfolio")

      Return CreateAFileSuccessful

    End Function

    ''' <summary>
    ''' Returns True when destFolder is Nothing, because nothing was attempted. An error from Move
    ''' shows a message box and returns False; callers in SaveToPDF ignore this value.
    ''' </summary>
    Public Function MoveTheEmail(myRDOEmail As RDOMail, destFolder As RDOFolder2) As Boolean
      On Error GoTo PROC_ERR
      MoveTheEmail = False

      If destFolder IsNot Nothing Then
        WriteToLog("MoveTheEmail", String.Concat("Process #", CStr(ProcessInfo.ProcessNumber), " Moving email to folder ", destFolder.FolderPath))

        myRDOEmail.Move(destFolder)
      End If

      Return True

PROC_ERR:

      YSUtil_MsgBox(String.Concat("Error occurred. Process #", CStr(ProcessInfo.ProcessNumber), "  Reason: ", Err.Description), MsgBoxResult.Ok, "SaveAsPDFPro.MoveTheEmail")
      Return False
    End Function

#End Region

#Region " Integrate "


    ''' <summary>
    ''' Shared events are raised from any instance, so one handler attached at start-up receives
    ''' updates from all workers.
    ''' </summary>
    Public Shared Event ProgressName As ProgressNameEventHandler
    Public Shared Event ProgressCount As ProgressCountEventHandler
    Public Shared Event UpdateRule As UpdateRuleEventHandler
    Public Delegate Sub ProgressNameEventHandler(ByVal FileName As String)
    Public Delegate Sub ProgressCountEventHandler(ByVal FileCount As Integer)
    Public Delegate Sub UpdateRuleEventHandler(ByVal rule As SaveAsPDFShared.CRule)

    ''' <summary>
    ''' What a worker is handed for one mail. The four attachment lists are made by whoever starts
    ''' the conversion.
    ''' </summary>
    Public Structure PassProccesStut
      Public ProcessNumber As Integer
      Public Rule As SaveAsPDFShared.CRule
      Public SavedFileName As String
      Public Engine As ElnetoInterfaceEngine.IEngineAPI
      Public RdoSession As Redemption.RDOSession
      Public RDOMail As Redemption.RDOMail
      Public index As Integer
      Public CompleteInOrder As Boolean
      Public NextIndexToComplete As Integer
      Public Property BatesNumber As String
      Public AttchmentBates As String
      Public PDFEvents As Boolean
      ''' <summary>
      ''' Holds "Email is Nothing", an error description or an empty string after a successful save;
      ''' failures that raise no error leave it unchanged.
      ''' </summary>
      Public ErrorText As String
      Public WordApp As Microsoft.Office.Interop.Word.Application
      Public ListOfAttachments As ArrayList
      Public ListOfOriginalAttachments As ArrayList
      Public ListOfFailedAttachments As ArrayList
      Public ListOfOriginalFailedAttachments As ArrayList
    End Structure

#End Region

#Region " Common "


    Private Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF 'process all access

#End Region

    ''' <summary>
    ''' Both fields resolve to the same PDFImage.jpg in the application's directory.
    ''' </summary>
    Public ReadOnly IMG_KUBRICK As String = My.Application.Info.DirectoryPath & "\" & "PDFImage.jpg"
    Public ReadOnly IMG_BOX As String = My.Application.Info.DirectoryPath & "\" & "PDFImage.jpg"
    Private ReadOnly KEYS() As String = {"Type", "File"}
  End Class

End Namespace
