' Prepares Word documents for PDF export inside the shared CProcessPDF process. It opens a
' document in the process's Word instance with retries, and edits email-derived content by
' removing a forwarded header, prepending the mailbox owner's name above a rule and adding page
' numbers. It also fills PDF metadata from the email, and at the end restores Word options and
' shuts Word down. The methods share ProcessInfo (WordApp, RdoSession, Engine and ProcessNumber,
' which every error message includes), and errors are shown in a message box rather than thrown.
' OpenWordDoc has to run before any editing, and CloseWord has to come last because it releases
' WordApp and sets it to Nothing.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports SaveAsPDFPro.SaveAsPDFShared
Imports System.Text.RegularExpressions
Imports Redemption
Imports Gnostice.PDFOne
Imports System.Xml.Serialization
Imports ElnetoShared.CYSUtil

Namespace SaveAsPDFPro
Partial Public Class CProcessPDF

    ''' <summary>
    ''' Opens DocPath in ProcessInfo.WordApp and returns the document, or returns Nothing when every
    ''' try fails or a non-retryable error was shown. The read-only choice comes from the saved
    ''' ReadOnlyWanted setting, with a default of False, except for HTML files.
    ''' </summary>
    Private Function OpenWordDoc(ByVal DocPath As String,
                                 Optional ByVal isEmail As Boolean = False) As Word.Document
        'This function opens a document in Word given the document's path
        Dim numTries As Integer = 0
        ' Holds the message of the latest retryable failure and stays empty when there was none,
        ' which decides whether the summary message after the loop is shown.
        Dim lastError As String = String.Empty
        Dim wDoc As Word.Document = Nothing

        ' Step marker placed in error messages: 10 covers opening and 15 covers the unprotect
        ' step.
        Dim iErrLine As Integer = 10
        Dim bIsReadOnly As Boolean
        Dim msg As String

        ' Every failed attempt counts toward the limit of 20. Only the three busy or unavailable
        ' messages wait a second and are kept in lastError; any other error is shown at once and
        ' ends the tries.
        While wDoc Is Nothing And numTries < 20
            Try
                ' Read again on each attempt, and VB converts the stored text to Boolean.
                bIsReadOnly = GetSetting(YSUtil_GetAppTitle(), "SaveAsPDFPro", "ReadOnlyWanted", "False")
                iErrLine = 10

                Dim sExt As String
                ' The extension is upper-cased before comparing, so "page.Htm" and "PAGE.HTML"
                ' both match.
                sExt = Path.GetExtension(DocPath).ToUpper
                ' HTML files are always opened writable, whatever the setting says.
                If sExt = ".HTML" Or sExt = ".HTM" Then
                    bIsReadOnly = False
                End If

                ' The open call below passes ConfirmConversions False, AddToRecentFiles False and
                ' Visible True, and uses OpenNoRepairDialog so that no repair prompt blocks
                ' automation.
                WriteToLog("OpenWordDoc", "Opening " & DocPath & "; ReadOnly: " & bIsReadOnly)

                'The OpenNoRepairDialog makes sure that Word does not start up in repair mode in case the document is corrupt
                wDoc = ProcessInfo.WordApp.Documents.OpenNoRepairDialog(DocPath, False, bIsReadOnly, False,
                                                                        Missing.Value, Missing.Value, Missing.Value, Missing.Value,
                                                                        Missing.Value, Missing.Value, Missing.Value, True,
                                                                        Missing.Value, Missing.Value, Missing.Value, Missing.Value)
                ' Unprotecting has its own handler, so when a document cannot be unprotected the
                ' message is shown and the document is still returned instead of causing a retry.
                Try
                    iErrLine = 15
                    ' Lets pending window messages run before the freshly opened document is
                    ' queried.
                    Application.DoEvents()
                    'Unprotect the document in case it has been restricted
                    If wDoc.ProtectionType = Word.WdProtectionType.wdNoProtection Then
                    Else
                        ' Called without a password, and any failure is reported by the inner
                        ' handler.
                        wDoc.Unprotect()
                    End If
                Catch ex As Exception
                    msg = "Error occurred at line " & iErrLine & " Process #" & ProcessInfo.ProcessNumber & ".  Reason: " & ex.Message
                    YSUtil_MsgBox(msg, vbOK, "SaveAsPDFPro.OpenWordDoc")
                End Try
                ' Leaves on the first successful open, so numTries only counts failed attempts.
                Return wDoc
            Catch ex As Exception
                ' Retryable failures are recognized by substrings of the exception message. For
                ' example, an "RPC server is unavailable" error waits one second and tries again,
                ' for at most 20 attempts or roughly 20 seconds of waiting.
                If ex.Message.Contains("The RPC server is unavailable") Or
                    ex.Message.Contains("The message filter indicated that the application is busy") Or
                    ex.Message.Contains("Word experienced an error trying to open the file") Then
                    Application.DoEvents()
                    Thread.Sleep(1000)
                    ' A full collection between tries lets unreferenced COM wrappers from the
                    ' failed attempt be reclaimed before Word is called again.
                    GC.Collect(GC.MaxGeneration)
                    lastError = ex.Message
                Else
                    msg = "Error occurred at line " & iErrLine & " Process #" & ProcessInfo.ProcessNumber & ".  Reason: " & ex.Message
                    YSUtil_MsgBox(msg, vbOK, "SaveAsPDFPro.OpenWordDoc")
                    ' Leaves the loop with lastError possibly still holding an earlier busy
                    ' message, so the summary below can also show that older message.
                    Exit While
                End If
                numTries = numTries + 1
            End Try
        End While

        ' lastError.Length is used as a Boolean, so this message appears only when the tries
        ' failed and at least one of them was a retried busy error.
        If wDoc Is Nothing And lastError.Length Then
            msg = "Error occurred at line " & iErrLine & " Process #" & ProcessInfo.ProcessNumber & ".  Reason: " & lastError
            YSUtil_MsgBox(msg, vbOK, "SaveAsPDFPro.OpenWordDOC")
        End If

        ' Reached only when no attempt returned a document.
        Return Nothing

    End Function

    ''' <summary>
    ''' Restores the Word options kept in GlobalShared.m_WordSetting, quits Word without saving,
    ''' then releases the COM object and clears ProcessInfo.WordApp. Each stage has its own handler,
    ''' so a failure in one stage still lets the later stages run. True means the release stage
    ''' finished, and after this call any code using ProcessInfo.WordApp needs a new Word instance.
    ''' </summary>
    Private Function CloseWord() As Boolean
        Dim iErrLine As Integer
        Dim lastError As String
        Dim msg As String

        ' Step markers 2, 4, 6 and 8 tell which stage failed in the message.
        iErrLine = 2
        'Restore the Word settings that were changed for the PDF conversion
        Try
            ' Options are restored before Quit because the application object is no longer usable
            ' once Word has quit.
            ProcessInfo.WordApp.AutomationSecurity = GlobalShared.m_WordSetting.wordAppAutomationSecurity
            ProcessInfo.WordApp.DisplayAlerts = GlobalShared.m_WordSetting.wordAppDisplayAlerts
            ProcessInfo.WordApp.Options.CreateBackup = GlobalShared.m_WordSetting.wordAppOptionsCreateBackup
            ProcessInfo.WordApp.Options.SaveInterval = GlobalShared.m_WordSetting.wordAppOptionsSaveInterval
            ProcessInfo.WordApp.Options.CheckSpellingAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType
            ProcessInfo.WordApp.Options.CheckGrammarAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType
            ProcessInfo.WordApp.Options.CheckGrammarWithSpelling = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As Exception
            lastError = "Error occurred at line " & iErrLine & ".Process #" & ProcessInfo.ProcessNumber & " Reason: " & ex.Message
            YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.CloseWord")
        End Try

        iErrLine = 4
        Try
            ' The argument is SaveChanges, so open documents are closed and their unsaved changes
            ' are discarded.
            ProcessInfo.WordApp.Quit(False)
        Catch ex As Exception
            msg = "Error occurred at line " & iErrLine & ".Process #" & ProcessInfo.ProcessNumber & " Reason: " & ex.Message
            YSUtil_MsgBox(msg, vbOK, "SaveAsPDFPro.CloseWord")
        End Try

        iErrLine = 6
        Try
            ' The COM reference is released before the field is cleared, and the collection that
            ' follows lets leftover wrappers go so they do not keep the Word process alive.
            YSUtil_DestroyComObject(ProcessInfo.WordApp)
            ProcessInfo.WordApp = Nothing
            iErrLine = 8
            GC.Collect()
            Return True
        Catch ex As Exception
            lastError = "Error occurred at line " & iErrLine & ".Process #" & ProcessInfo.ProcessNumber & " Reason: " & ex.Message
            YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.CloseWord")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a forwarded-email header from the start of the document. The From and Subject labels
    ''' are chosen by Outlook's UI language. If the first sentence holds both labels, only that
    ''' sentence is deleted. Otherwise the first sentences are scanned for one that starts with the
    ''' Subject label, and everything up to and including it is deleted. Errors go to a message box
    ''' and leave the edits made so far.
    ''' </summary>
    Private Sub RemoveEmailHeader(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document)
        'This procedure removes the repeated email header that we see at the top of
        'Each word file when we use "send a mail" option from Word

        On Error GoTo Catch_Err

        Dim mySentences As Microsoft.Office.Interop.Word.Sentences
        Dim mySentence As Microsoft.Office.Interop.Word.Range

        Dim lastError As String
        Dim idx As Integer
        Dim msg As String

        Dim fromHeader As String
        Dim subjectHeader As String

        Dim subjectLineIndex As Integer

        'Set the Header Values
        'When the application is in English
        Select Case ProcessInfo.Engine.olApp.LanguageSettings.LanguageID(MsoAppLanguageID.msoLanguageIDExeMode)
            ' The language is Outlook's executable UI language, not the document's language, so a
            ' header written in another language is not matched.
            Case MsoLanguageID.msoLanguageIDEnglishUS, MsoLanguageID.msoLanguageIDEnglishAUS,
                    MsoLanguageID.msoLanguageIDEnglishCanadian, MsoLanguageID.msoLanguageIDEnglishUK,
                    MsoLanguageID.msoLanguageIDEnglishBelize, MsoLanguageID.msoLanguageIDEnglishCaribbean,
                    MsoLanguageID.msoLanguageIDEnglishIreland, MsoLanguageID.msoLanguageIDEnglishJamaica,
                    MsoLanguageID.msoLanguageIDEnglishNewZealand, MsoLanguageID.msoLanguageIDEnglishPhilippines,
                    MsoLanguageID.msoLanguageIDEnglishSouthAfrica, MsoLanguageID.msoLanguageIDEnglishTrinidadTobago,
                    MsoLanguageID.msoLanguageIDEnglishZimbabwe, MsoLanguageID.msoLanguageIDEnglishIndonesia
                fromHeader = "From:"
                subjectHeader = "Subject:"

            Case MsoLanguageID.msoLanguageIDGerman, MsoLanguageID.msoLanguageIDGermanAustria,
                    MsoLanguageID.msoLanguageIDGermanLuxembourg, MsoLanguageID.msoLanguageIDGermanLiechtenstein
                fromHeader = "Von:"
                subjectHeader = "Betreff:"

            Case MsoLanguageID.msoLanguageIDSpanish, MsoLanguageID.msoLanguageIDSpanishArgentina,
                    MsoLanguageID.msoLanguageIDSpanishBolivia, MsoLanguageID.msoLanguageIDSpanishChile,
                    MsoLanguageID.msoLanguageIDSpanishColombia, MsoLanguageID.msoLanguageIDSpanishCostaRica,
                    MsoLanguageID.msoLanguageIDSpanishDominicanRepublic, MsoLanguageID.msoLanguageIDSpanishEcuador,
                    MsoLanguageID.msoLanguageIDSpanishGuatemala,
                    MsoLanguageID.msoLanguageIDSpanishHonduras,
                    MsoLanguageID.msoLanguageIDSpanishModernSort, MsoLanguageID.msoLanguageIDSpanishNicaragua,
                    MsoLanguageID.msoLanguageIDSpanishPanama, MsoLanguageID.msoLanguageIDSpanishParaguay,
                    MsoLanguageID.msoLanguageIDSpanishPeru, MsoLanguageID.msoLanguageIDSpanishPuertoRico,
                    MsoLanguageID.msoLanguageIDSpanishUruguay, MsoLanguageID.msoLanguageIDSpanishVenezuela
                fromHeader = "De:"
                subjectHeader = "Asunto:"

            Case MsoLanguageID.msoLanguageIDPortuguese
                fromHeader = "De:"
                subjectHeader = "Assunto:"

            Case MsoLanguageID.msoLanguageIDFrench,
                    MsoLanguageID.msoLanguageIDFrenchCameroon, MsoLanguageID.msoLanguageIDFrenchCanadian,
                    MsoLanguageID.msoLanguageIDFrenchCotedIvoire, MsoLanguageID.msoLanguageIDFrenchHaiti,
                    MsoLanguageID.msoLanguageIDFrenchLuxembourg, MsoLanguageID.msoLanguageIDFrenchMali,
                    MsoLanguageID.msoLanguageIDFrenchMonaco, MsoLanguageID.msoLanguageIDFrenchMorocco,
                    MsoLanguageID.msoLanguageIDFrenchReunion, MsoLanguageID.msoLanguageIDFrenchSenegal,
                    MsoLanguageID.msoLanguageIDFrenchZaire, MsoLanguageID.msoLanguageIDFrenchWestIndies
                fromHeader = "De:"
                subjectHeader = "Objet:"

            Case MsoLanguageID.msoLanguageIDRussian, MsoLanguageID.msoLanguageIDRussianMoldova
                fromHeader = "От:"
                subjectHeader = "Тема:"

            Case MsoLanguageID.msoLanguageIDDanish
                fromHeader = "Fra:"
                subjectHeader = "Emne:"

            Case MsoLanguageID.msoLanguageIDNorwegianBokmol, MsoLanguageID.msoLanguageIDNorwegianNynorsk
                fromHeader = "Fra:"
                subjectHeader = "Emnet:"

            Case MsoLanguageID.msoLanguageIDSwedish, MsoLanguageID.msoLanguageIDSwedishFinland
                fromHeader = "Från:"
                subjectHeader = "Ämne:"

            Case MsoLanguageID.msoLanguageIDItalian
                fromHeader = "Da:"
                subjectHeader = "Oggetto:"

            Case MsoLanguageID.msoLanguageIDAfrikaans
                fromHeader = "Van:"
                subjectHeader = "Onderwerp:"

            Case MsoLanguageID.msoLanguageIDPolish
                fromHeader = "Z:"
                subjectHeader = "Temat:"

            Case MsoLanguageID.msoLanguageIDGreek
                fromHeader = "Από:"
                subjectHeader = "Θέμα:"

            ' Any language not listed uses the English labels.
            Case Else
                fromHeader = "From:"
                subjectHeader = "Subject:"

        End Select

        ' Zero means no Subject sentence was found, since sentence indexes start at 1.
        subjectLineIndex = 0

        ' Word splits Sentences by its own sentence rules rather than by text lines, so each
        ' "line" in the log messages is a sentence.
        mySentences = myWordDoc.Sentences
        If Not mySentences Is Nothing Then

            WriteToLog("RemoveEmailHeader", "Process #" & ProcessInfo.ProcessNumber & " Number of lines: " & mySentences.Count)
            ' A header that Word keeps as a single sentence, such as "From: A Subject: B", is
            ' removed in one deletion.
            mySentence = mySentences.Item(1)
            Dim strLine As String = mySentence.Text

            WriteToLog("RemoveEmailHeader", "Process #" & ProcessInfo.ProcessNumber & " Checking line: " & strLine)

            If strLine.StartsWith(fromHeader) And strLine.Contains(subjectHeader) Then
                WriteToLog("RemoveEmailHeader", "Process #" & ProcessInfo.ProcessNumber & " Removing " & mySentence.Text)
                mySentence.Delete()
                mySentence = Nothing

            Else

                ' Scans at most nine sentences, because the check after each one exits once idx
                ' passes 8. For example, if the Subject label opens sentence 4, subjectLineIndex
                ' becomes 4.
                For idx = 1 To mySentences.Count
                    ' Each sentence is fetched again from the document rather than from the cached
                    ' collection.
                    mySentence = myWordDoc.Sentences.Item(idx)

                    If mySentence Is Nothing = False Then

                        strLine = mySentence.Text

                        WriteToLog("RemoveEmailHeader", "Process #" & ProcessInfo.ProcessNumber & " Checking line: " & strLine)

                        If strLine.StartsWith(subjectHeader) Then
                            subjectLineIndex = idx
                            Exit For
                        End If

                    End If

                    mySentence = Nothing
                    ' Bounds the scan so that a Subject label further down in the body is not
                    ' taken for the header.
                    If idx > 8 Then
                        Exit For
                    End If
                Next

                If (subjectLineIndex > 0) Then
                    WriteToLog("RemoveEmailHeader", "Process #" & ProcessInfo.ProcessNumber & " Removing the first " & subjectLineIndex & " lines")
                    ' Deletes from the highest index down so that the indexes still to be deleted
                    ' do not shift; with subjectLineIndex 4 it deletes sentences 4, 3, 2 and 1.
                    For idx = subjectLineIndex To 1 Step -1
                        mySentence = myWordDoc.Sentences.Item(idx)
                        WriteToLog("RemoveEmailHeader", "Process #" & ProcessInfo.ProcessNumber & " Removing " & mySentence.Text)
                        mySentence.Delete()
                        mySentence = Nothing
                    Next
                End If

            End If

        End If

        Exit Sub

Catch_Err:
        ' The On Error handler shows Err.Description, and the document keeps whatever was already
        ' deleted.
        lastError = "Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description
        YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.RemoveEmailHeader")

    End Sub

    ''' <summary>
    ''' Writes the mailbox owner's name in bold at the very start of the document, follows it with a
    ''' paragraph break and anchors a black horizontal line there. Nothing is inserted when
    ''' FetchMailboxOwnerName yields an empty string or Nothing. Any error jumps to the handler and
    ''' keeps the partial edits.
    ''' </summary>
    Private Sub PrependAccountName(ByVal myRDOEmail As Redemption.RDOMail, ByVal myWordDoc As Microsoft.Office.Interop.Word.Document)
        'Use this method if you want to show which mailbox the email originated from

        On Error GoTo Catch_Err
        Dim iErrLine As Integer
        iErrLine = 2

        ' On failure, FetchMailboxOwnerName shows its own message and returns Nothing.
        Dim accountName As String = FetchMailboxOwnerName(myRDOEmail)

        ' VB string comparison treats Nothing as equal to "", so a failed lookup skips the whole
        ' insertion.
        If accountName <> "" Then

            WriteToLog("PrependAccountName", "Process #" & ProcessInfo.ProcessNumber & " Word Version: " & ProcessInfo.WordApp.Version)

            ' Try to show Word in the print layout to eliminate risk of multiplexing
            Dim myWindow As Word.Window
            Dim myView As Word.View
            With myWordDoc
                ' Switch off the Reading Layout view as it has unpredictable effects
                myWindow = .ActiveWindow
                ' Reading Layout is switched off through the document's active window before any
                ' content is inserted.
                myView = myWindow.View
                myView.ReadingLayout = False
                myView = Nothing
                myWindow = Nothing
            End With


            Dim myRange As Microsoft.Office.Interop.Word.Range

            iErrLine = 4
            'Prepend the account name to the start of the document
            myRange = myWordDoc.Range(0, 0)

            ' Formatting and text go on a range at position 0, so the name lands ahead of all
            ' existing content.
            myRange.Font.Bold = True
            myRange.Text = accountName

            'Insert Paragraph to Separate the Account Name and the Body of the Accountname
            myRange.InsertAfter(" " & ControlChars.NewLine)
            ' The range now covers the name and the inserted break, and it serves as the anchor
            ' for the line shape below.
            myRange.InsertParagraphAfter()

            iErrLine = 6

            'Insert a horizontal line before the regular email text of each message
            'It starts after the second paragraph
            Dim myHorizontalLine As Word.Shape = myWordDoc.Shapes.AddLine(0, 0, 300, 0, myRange)
            ' The end points (0,0) to (300,0) make the line horizontal, and the relative settings
            ' below replace its placement and width.
            myRange = Nothing


            With myHorizontalLine

                ' Vertical placement is relative to the anchoring paragraph and horizontal
                ' placement to the character, while the width is measured against the margin area.
                ' WidthRelative 100 therefore spans the full width between the margins.
                .RelativeVerticalPosition = Word.WdRelativeVerticalPosition.wdRelativeVerticalPositionParagraph
                .TopRelative = 2
                .RelativeHorizontalSize = Word.WdRelativeHorizontalSize.wdRelativeHorizontalSizeMargin
                .RelativeHorizontalPosition = Word.WdRelativeHorizontalPosition.wdRelativeHorizontalPositionCharacter
                .LeftRelative = 0
                .WidthRelative = 100

                'Read lineFormat object of the shape to set the properties of the line
                Dim myLineFormat As Word.LineFormat
                myLineFormat = .Line

                With myLineFormat

                    ' A single black line with a weight of 3 points.
                    .ForeColor.RGB = RGB(0, 0, 0) 'Black
                    .Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                    .Weight = 3
                    .Visible = True


                End With
                myLineFormat = Nothing
            End With

            myHorizontalLine = Nothing
        End If

        Exit Sub

Catch_Err:
        Dim lastError As String
        lastError = "Error occurred at line " & iErrLine & ".Process #" & ProcessInfo.ProcessNumber & " Reason: " & Err.Description
        YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.PrependAccountName")

    End Sub

    ''' <summary>
    ''' Adds centered page numbers to the primary footer of section 1. Returns True on success; on
    ''' any error it shows a message and returns False.
    ''' </summary>
    Private Function AddPageNumbers(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document) As Boolean
        'Adds centered page numbers to the primary footer of the first section

        On Error GoTo Catch_Err
        Dim iErrLine As Integer = 2

        Dim lastError As String

        Dim pageNumbers As Microsoft.Office.Interop.Word.PageNumbers
        Dim myRange As Microsoft.Office.Interop.Word.Range
        Dim mySection As Microsoft.Office.Interop.Word.Section
        Dim myHeadersFooters As Microsoft.Office.Interop.Word.HeadersFooters
        Dim myFooters As Microsoft.Office.Interop.Word.HeaderFooter


        mySection = myWordDoc.Sections.Item(1)
        myHeadersFooters = mySection.Footers

        myFooters = myHeadersFooters.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
        myFooters.LinkToPrevious = True
        pageNumbers = myFooters.PageNumbers
        ' The second argument is FirstPage, so the number also appears on page 1.
        pageNumbers.Add(Microsoft.Office.Interop.Word.WdPageNumberAlignment.wdAlignPageNumberCenter, True)

        pageNumbers = Nothing
        myFooters = Nothing
        myHeadersFooters = Nothing
        mySection = Nothing

        Return True

Catch_Err:
        lastError = "Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description
        YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.AddPageNumbers")

        Return False

    End Function

    ''' <summary>
    ''' Returns findIn with every case-insensitive match of pattern replaced. The return value is
    ''' set to findIn first, so empty input, no match, an empty pattern or an error all give back
    ''' the original text. For example, "RE: Hello" with pattern "^re:\s*" and an empty replacement
    ''' gives "Hello".
    ''' </summary>
    Private Function ReplaceRegularExpressionMatch(ByVal findIn As String,
                                     ByVal pattern As String,
                                     ByVal replace As String) As String
        ' Replace the pattern to the replacing string on findIn

        On Error GoTo Catch_Err

        Dim lastError As String
        ReplaceRegularExpressionMatch = findIn
        If findIn <> "" Then
            If pattern <> "" Then
                ' An invalid pattern raises here and goes to the handler. regexCheck only tests
                ' for a match, and the replacement parses the pattern again with the same option.
                Dim regexCheck As New System.Text.RegularExpressions.Regex(pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If regexCheck.IsMatch(findIn) Then
                    ReplaceRegularExpressionMatch = System.Text.RegularExpressions.Regex.Replace(findIn, pattern, replace, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
                regexCheck = Nothing
            Else
                lastError = "Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: No pattern specified."
                YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.FindRegularExpressionMatch")
            End If
        End If

        Exit Function

Catch_Err:
        lastError = "Error occurred. Process #" & ProcessInfo.ProcessNumber & "  Reason: " & Err.Description
        YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.FindRegularExpressionMatch")

        ' After the error is cleared, a second message says processing goes on, and the function
        ' returns the value already set, which is findIn.
        Err.Clear()

        lastError = "Continuing..."
        YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.FindRegularExpressionMatch")

    End Function

    ''' <summary>
    ''' Returns the display name of the owner of the store that holds the mail. For a delegate
    ''' Exchange mailbox this is the mailbox's owner, and for any other store kind it is the
    ''' session's current user. On error it shows a message and returns Nothing, the default for a
    ''' String function.
    ''' </summary>
    Private Function FetchMailboxOwnerName(ByVal myRDOMail As Redemption.RDOMail) As String

        'Returns the name of the mailbox owner based on the mail item passed
        On Error GoTo Catch_Err
        Dim iErrLine As Integer
        iErrLine = 4

        Dim myRDOAddressEntry As Redemption.RDOAddressEntry
        Dim myRDOStore As Redemption.RDOStore
        Dim myRDOExchangeMailboxStore As Redemption.RDOExchangeMailboxStore

        Dim accountName As String
        Dim lastError As String

        ' Step marker 4 covers this current-user lookup, 6 the store, and 8 and 10 the two
        ' branches.
        myRDOAddressEntry = ProcessInfo.RdoSession.CurrentUser
        accountName = myRDOAddressEntry.Name
        myRDOAddressEntry = Nothing

        iErrLine = 6
        myRDOStore = myRDOMail.Store

        ' Only a delegate Exchange mailbox names another owner, so every other store kind,
        ' including the user's own mailbox, falls back to the current user.
        If myRDOStore.StoreKind = TxStoreKind.skDelegateExchangeMailbox Then
            iErrLine = 8
            ' The store is treated as an Exchange mailbox store to reach Owner, and this is done
            ' only after the kind check above.
            myRDOExchangeMailboxStore = myRDOStore
            myRDOAddressEntry = myRDOExchangeMailboxStore.Owner
            FetchMailboxOwnerName = myRDOAddressEntry.Name
            myRDOAddressEntry = Nothing
            myRDOExchangeMailboxStore = Nothing
        Else
            iErrLine = 10
            myRDOAddressEntry = ProcessInfo.RdoSession.CurrentUser
            FetchMailboxOwnerName = myRDOAddressEntry.Name
            myRDOAddressEntry = Nothing
        End If

        myRDOStore = Nothing
        ' Clears only the local ByVal copy of the reference, so the caller's variable is
        ' unaffected.
        myRDOMail = Nothing

        Exit Function

Catch_Err:
        lastError = "Error occurred at line " & iErrLine & ".Process #" & ProcessInfo.ProcessNumber & " Reason: " & Err.Description
        YSUtil_MsgBox(lastError, vbOK, "SaveAsPDFPro.FetchMailboxOwnerName")

    End Function

    ''' <summary>
    ''' Copies email fields into the PDF document info: sender name to Author, sender address to
    ''' both Keywords and Title, subject to Subject, and the current Windows user's name to Creator.
    ''' Each value is then logged. Returns True on success; on error it shows a message and returns
    ''' the False set at the start.
    ''' </summary>
    Private Function FillDocInfo(ByVal myRDOEmail As Redemption.RDOMail, ByVal myPDFDocInfo As Gnostice.PDFOne.PDFDocInfo) As Boolean
        'Get information from the Outlook email item and set the Document properties of the PDF document that will be exported
        'If you have an option of setting the Metadata values on the UI, you can replace the hardcoded values by the values from the UI

        On Error GoTo Catch_Err

        FillDocInfo = False

        myPDFDocInfo.Author = myRDOEmail.SenderName

        Dim senderEmail As String
        senderEmail = myRDOEmail.SenderEmailAddress

        myPDFDocInfo.Keywords = senderEmail
        myPDFDocInfo.Subject = myRDOEmail.Subject
        myPDFDocInfo.Title = senderEmail
        Dim myRDOAddressEntry As Redemption.RDOAddressEntry
        ' CurrentWindowsUser is used for Creator instead of the CurrentUser that
        ' FetchMailboxOwnerName uses.
        myRDOAddressEntry = ProcessInfo.RdoSession.CurrentWindowsUser
        myPDFDocInfo.Creator = myRDOAddressEntry.Name

        WriteToLog("FillDocInfo", "Process #" & ProcessInfo.ProcessNumber & " Author: " & myPDFDocInfo.Author)
        WriteToLog("FillDocInfo", "Process #" & ProcessInfo.ProcessNumber & " Keywords: " & myPDFDocInfo.Keywords)
        WriteToLog("FillDocInfo", "Process #" & ProcessInfo.ProcessNumber & " Subject: " & myPDFDocInfo.Subject)
        WriteToLog("FillDocInfo", "Process #" & ProcessInfo.ProcessNumber & " Title: " & myPDFDocInfo.Title)
        WriteToLog("FillDocInfo", "Process #" & ProcessInfo.ProcessNumber & " Creator: " & myPDFDocInfo.Creator)

        myRDOAddressEntry = Nothing

        Return True

Catch_Err:
        ' Falls through to the end, so the function returns the False assigned at its start.
        YSUtil_MsgBox("Error occurred.  Process #" & ProcessInfo.ProcessNumber & "Reason: " & Err.Description, vbOKOnly, "SaveAsPDFPro.FillDocInfo")
    End Function

End Class
End Namespace
