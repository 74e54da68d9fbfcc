Imports System.Text
Imports iTextSharp.text.pdf
Imports SaveAsPDFPro
Imports SaveAsPDFPro.SaveAsPDFShared

''' <summary>CProcessPDF saving mails of a store on disk as PDF: names, page text, archive, portfolio, raw attachments, footers.</summary>
Public Class ConversionTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temp folder holding the store, the Out and Att folders and
    ''' Log.txt. Dispose removes it all.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "conv_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Session As Redemption.RDOSession

    Public Sub New()
        Dim app As New Microsoft.Office.Interop.Outlook.Application(Path.Combine(Root, "Store"))
        Session = New Redemption.RDOSession With {.MAPIOBJECT = app.GetNamespace("MAPI").MAPIOBJECT}
        ' SAVEASPDF_APPDATA points at Root, so the Log.txt that Logged reads is written inside
        ' this test's folder. The variable is process-wide, so Dispose clears it.
        Environment.SetEnvironmentVariable("SAVEASPDF_APPDATA", Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SAVEASPDF_APPDATA", Nothing)
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>Puts a mail in the Inbox; attachments are name, content (text or bytes) pairs.</summary>
    Private Function PutMail(subject As String, body As String, ParamArray atts() As Object) As Redemption.RDOMail
        ' The message is multipart/mixed with boundary b1, and the body is its first, plain-text
        ' part.
        Dim sb As New StringBuilder("From: Ann Smith <ann@example.com>" & vbCrLf & "To: Bob Jones <bob@example.com>" & vbCrLf & "Subject: " & subject & vbCrLf &
            "Date: Mon, 01 Apr 2024 10:00:00 +0000" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b1""" & vbCrLf & vbCrLf &
            "--b1" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & body & vbCrLf)
        ' Attachments are consumed in pairs: a file name at each even index, its content at the
        ' next. An odd count makes atts(i + 1) go out of range.
        For i = 0 To atts.Length - 1 Step 2
            ' String contents are UTF-8 encoded; anything else must already be a Byte array or the
            ' conversion fails.
            Dim data As Byte() = If(TypeOf atts(i + 1) Is String, Encoding.UTF8.GetBytes(CStr(atts(i + 1))), atts(i + 1))
            ' Every attachment is sent as base64 octet-stream with its file name in
            ' Content-Disposition.
            sb.Append("--b1" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & "Content-Disposition: attachment; filename=""" & atts(i) & """" & vbCrLf &
                "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Convert.ToBase64String(data) & vbCrLf)
        Next
        ' The closing "--b1--" boundary ends the multipart body.
        File.WriteAllText(Path.Combine(Root, "Store", "Inbox", Guid.NewGuid().ToString("N") & ".eml"), sb.ToString() & "--b1--" & vbCrLf)
        Return Session.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox).Items.Cast(Of Redemption.RDOMail)().First(Function(m) m.Subject = subject)
    End Function

    Private Function NewRule() As CRule
        ' With renaming off, the PDF is named after the subject, as in "Quarterly numbers.pdf".
        ' Each attachment is saved on its own into Att rather than merged into one file.
        Return New CRule With {.Enabled = True, .PDFFileOptionsRenameWanted = False, .PDFFileOptionsSaveAllAsOneWanted = False, .PDFFileOptionsSaveAttachmentsWanted = True,
            .PDFFileOptionsSaveFolder = Path.Combine(Root, "Out"), .PDFFileOptionsSaveAttachmentsFolder = Path.Combine(Root, "Att")}
    End Function

    ''' <summary>
    ''' The two Bates arguments are handed to ProcessInfo unchanged.
    ''' BatesFooterNumbersMailAndAttachments passes a semicolon-separated range for the attachments.
    ''' </summary>
    Private Function Save(rule As CRule, mail As Redemption.RDOMail, Optional bates As String = "", Optional attachmentBates As String = "") As String
        Dim p As New CProcessPDF
        p.ProcessInfo.Rule = rule
        p.ProcessInfo.RdoSession = Session
        p.ProcessInfo.RDOMail = mail
        p.ProcessInfo.BatesNumber = bates
        p.ProcessInfo.AttchmentBates = attachmentBates
        Assert.True(p.ProcessToPDF(), p.ProcessInfo.ErrorText)
        Return p.ProcessInfo.SavedFileName
    End Function

    ''' <summary>The lines that source wrote to this test's Log.txt.</summary>
    Private Function Logged(source As String) As String()
        ' Log lines are tab-separated and matched with tabs on both sides of source. A source name
        ' that appears only inside a longer one is not counted.
        Return File.ReadAllLines(Path.Combine(Root, "Log.txt")).Where(Function(l) l.Contains(vbTab & source & vbTab)).ToArray()
    End Function

    ''' <summary>The text shown on each page (Tj/TJ strings), one string a page.</summary>
    Private Shared Function Pages(pdf As String) As List(Of String)
        Dim r As New PdfReader(pdf), result As New List(Of String)
        For page = 1 To r.NumberOfPages
            Dim sb As New StringBuilder, ops As New List(Of PdfObject)
            ' Only the page's own content stream is parsed, so text drawn by form XObjects or
            ' annotations does not appear in the result.
            Dim parser As New PdfContentParser(New PrTokeniser(r.GetPageContent(page)))
            ' Each Parse call fills ops with one instruction's operands followed by its operator,
            ' so the operator is always the last element.
            Do While parser.Parse(ops).Count > 0
                Dim op = ops(ops.Count - 1).ToString()
                ' For Tj, ' and ", the shown string is the operand just before the operator. For
                ' ", that comes after the two spacing numbers.
                If op = "Tj" OrElse op = "'" OrElse op = """" Then sb.Append(CType(ops(ops.Count - 2), PdfString).ToUnicodeString())
                ' TJ takes an array as its only operand. Only its strings are kept, and the
                ' kerning numbers between them are dropped.
                If op = "TJ" Then sb.Append(String.Concat(CType(ops(0), PdfArray).ArrayList.OfType(Of PdfString)().Select(Function(s) s.ToUnicodeString())))
                ' A space at each ET keeps text from separate text blocks from running together in
                ' Contains checks.
                If op = "ET" Then sb.Append(" ")
            Loop
            result.Add(sb.ToString())
        Next
        r.Close()
        Return result
    End Function

    ''' <summary>A one-page PDF with a filled-in text field.</summary>
    Private Shared Function FormPDF() As Byte()
        Dim ms As New MemoryStream, doc As New iTextSharp.text.Document
        Dim w = PdfWriter.GetInstance(doc, ms)
        doc.Open()
        doc.Add(New iTextSharp.text.Paragraph("Order form"))
        ' A text field named "name" is added as an annotation with its value already filled in.
        ' SavesMailAndEachAttachmentAsPDF checks that the saved copy has no form fields left.
        w.AddAnnotation(New TextField(w, New iTextSharp.text.Rectangle(100, 600, 300, 630), "name") With {.Text = "Ann Smith"}.GetTextField())
        doc.Close()
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub SavesMailAndEachAttachmentAsPDF()
        ' wide.csv: 27 headers and a blank one, a row of figures for an address, and a totals row without one.
        Dim wide = "Email," & String.Join(",", Enumerable.Range(2, 26).Select(Function(c) "C" & c)) & "," & vbCrLf & "ann@example.com," & String.Join(",", Enumerable.Range(2, 27)) & vbCrLf &
            "," & String.Join(",", Enumerable.Range(2, 27))
        ' The four attachments cover plain text, a two-column CSV, a PDF with a form field, and
        ' the wide CSV, all in one mail.
        Dim pdf = Save(NewRule(), PutMail("Quarterly numbers", "Sales rose this quarter.", "notes.txt", "Remember the meeting", "data.csv", "Item,Count" & vbCrLf & "Widget,12", "form.pdf", FormPDF(), "wide.csv", wide))
        Assert.Equal(Path.Combine(Root, "Out", "Quarterly numbers.pdf"), pdf)
        Dim text = String.Join(" ", Pages(pdf))
        Assert.Contains("Quarterly numbers", text)
        Assert.Contains("Sales rose this quarter.", text)
        Assert.Contains("Remember the meeting", String.Join(" ", Pages(Path.Combine(Root, "Att", "notes.pdf"))))
        Assert.Contains("Widget", String.Join(" ", Pages(Path.Combine(Root, "Att", "data.pdf"))))
        ' The last word of each SaveXLSAsPDF log line is the sheet range. A1:B2 is data.csv: two
        ' columns, header plus one row. A1:AA2 is wide.csv: 27 columns, A to AA, and two rows. So
        ' the blank-headed column and the totals row without an address are left out.
        Assert.Equal({"A1:B2", "A1:AA2"}, Logged("SaveXLSAsPDF").Select(Function(l) l.Substring(l.LastIndexOf(" ") + 1)))
        Dim form As New PdfReader(Path.Combine(Root, "Att", "form.pdf"))
        ' The filled-in field does not survive as an AcroForm field in the attachment's saved PDF.
        Assert.Empty(form.AcroFields.Fields)
        form.Close()
    End Sub

    <Fact>
    Public Sub MonolithicArchiveGrowsByOneMailPerRun()
        Dim rule = NewRule()
        rule.PDFFileOptionsMonolithicFileWanted = True
        rule.PDFFileOptionsMonolithicFileName = Path.Combine(Root, "Archive", "Archive.pdf")
        ' After the first save the archive holds exactly the first mail's pages, so it was created
        ' from that PDF.
        Dim first = Pages(Save(rule, PutMail("First mail", "Alpha body")))
        Assert.Equal(first, Pages(rule.PDFFileOptionsMonolithicFileName))
        Dim second = Pages(Save(rule, PutMail("Second mail", "Beta body")))
        Dim archive = Pages(rule.PDFFileOptionsMonolithicFileName)
        ' The second run appends: the archive's page count is the sum of both PDFs, and its last
        ' page carries the second body.
        Assert.Equal(first.Count + second.Count, archive.Count)
        Assert.Contains("Beta body", archive.Last())
    End Sub

    <Fact>
    Public Sub PortfolioCarriesEachAddedPDF()
        Dim rule = NewRule()
        rule.PDFFileOptionsPortfolioWanted = True
        rule.PortfolioSettingsPDFPortfolioFileName = Path.Combine(Root, "Portfolio.pdf")
        Save(rule, PutMail("First mail", "Alpha body"))
        Save(rule, PutMail("Second mail", "Beta body"))
        Dim r As New PdfReader(rule.PortfolioSettingsPDFPortfolioFileName)
        ' A Collection entry in the catalog is what makes the file a portfolio rather than a plain
        ' PDF.
        Assert.NotNull(r.Catalog.Get(PdfName.Collection))
        Dim names = CType(PdfReader.GetPdfObject(r.Catalog.Get(PdfName.Names)), PdfDictionary)
        ' Embedded files are read from the Names/EmbeddedFiles name tree, whose keys are the
        ' attached file names.
        Dim files = PdfNameTree.ReadTree(CType(PdfReader.GetPdfObject(names.Get(PdfName.Embeddedfiles)), PdfDictionary))
        r.Close()
        ' The keys are sorted before comparing because the test does not depend on the tree's
        ' order.
        Assert.Equal({"First mail.pdf", "Second mail.pdf"}, files.Keys.Cast(Of String)().OrderBy(Function(k) k).ToArray())
        ' The portfolio's first page carries the text "PDF Portfolio".
        Assert.Contains("PDF Portfolio", Pages(rule.PortfolioSettingsPDFPortfolioFileName)(0))
    End Sub

    <Fact>
    Public Sub UnreadableAttachmentIsKeptRawAndTheMailStillSaved()
        Dim broken As Byte() = Encoding.ASCII.GetBytes("this is not an image")
        ' The image and the Word file get bytes that are neither. The text file contains a NUL
        ' character.
        Dim pdf = Save(NewRule(), PutMail("Scan attached", "See the scan.", "scan.png", broken, "report.docx", broken, "log.txt", "line one" & vbNullChar))
        Assert.Contains("See the scan.", String.Join(" ", Pages(pdf)))
        ' Attachments that could not be converted are copied to Att byte for byte under their own
        ' names, and no PDF is left for the image.
        Assert.Equal(broken, File.ReadAllBytes(Path.Combine(Root, "Att", "scan.png")))
        Assert.False(File.Exists(Path.Combine(Root, "Att", "scan.pdf")))
        Assert.Equal(broken, File.ReadAllBytes(Path.Combine(Root, "Att", "report.docx")))
        Assert.Equal("line one" & vbNullChar, File.ReadAllText(Path.Combine(Root, "Att", "log.txt")))
        ' Two lines are logged under SaveAsPDFPro.OpenWordDoc while the mail itself is still
        ' saved.
        Assert.Equal(2, Logged("SaveAsPDFPro.OpenWordDoc").Length)
    End Sub

    <Fact>
    Public Sub BatesFooterNumbersMailAndAttachments()
        Dim rule = NewRule()
        rule.ActionsWatermarkFooterWanted = True
        rule.ActionsWatermarkFooterLeft = "Custom Text 1"
        rule.ActionsWatermarkFooterCustomText1 = "Confidential"
        rule.ActionsWatermarkFooterRight = "Bates Number"
        rule.PDFFileOptionsIncrementBatesAttachments = True
        ' The mail gets 000041, and the attachments get the range 000042;000044.
        Dim pdf = Save(rule, PutMail("Contract", "Signed copy.", "a.txt", "First part", "b.txt", "Second part"), "000041", "000042;000044")
        ' The right footer puts the mail's Bates number on every page, while the left footer's
        ' custom text is checked on page one.
        Assert.All(Pages(pdf), Sub(p) Assert.Contains("000041", p))
        Assert.Contains("Confidential", Pages(pdf)(0))
        ' With incrementing on, attachments are numbered from the range's first value, keeping
        ' leading zeros: a.pdf gets 000042 and b.pdf 000043.
        Assert.Contains("000042", Pages(Path.Combine(Root, "Att", "a.pdf"))(0))
        Assert.Contains("000043", Pages(Path.Combine(Root, "Att", "b.pdf"))(0))
    End Sub
End Class
