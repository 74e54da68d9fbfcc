' Stand-in for Microsoft Word automation (Microsoft.Office.Interop.Word): a document is its text in paragraphs,
' read from HTML, plain text, RTF or .docx, and saved as a text PDF (iTextSharp) on the set paper size and margins.
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Office.Core
Imports iTextSharp.text.pdf
Imports T = iTextSharp.text

Namespace Microsoft.Office.Interop.Word

    Public Enum WdPaperSize
        wdPaper11x17 = 1
        wdPaperLetter = 2
        wdPaperLegal = 4
        wdPaperExecutive = 5
        wdPaperA3 = 6
        wdPaperA4 = 7
        wdPaperA5 = 9
    End Enum
    Public Enum WdSaveFormat
        wdFormatPDF = 17
    End Enum
    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum
    Public Enum WdExportOptimizeFor
        wdExportOptimizeForPrint = 0
    End Enum
    Public Enum WdExportRange
        wdExportAllDocument = 0
    End Enum
    Public Enum WdExportItem
        wdExportDocumentContent = 0
    End Enum
    Public Enum WdExportCreateBookmarks
        wdExportCreateNoBookmarks = 0
    End Enum
    Public Enum WdProtectionType
        wdNoProtection = -1
    End Enum
    Public Enum WdAlertLevel
        wdAlertsAll = -1
        wdAlertsNone = 0
    End Enum
    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
    End Enum
    Public Enum WdPageNumberAlignment
        wdAlignPageNumberCenter = 1
    End Enum
    Public Enum WdRelativeVerticalPosition
        wdRelativeVerticalPositionParagraph = 2
    End Enum
    Public Enum WdRelativeHorizontalSize
        wdRelativeHorizontalSizeMargin = 0
    End Enum
    Public Enum WdRelativeHorizontalPosition
        wdRelativeHorizontalPositionCharacter = 3
    End Enum

    <ProgId("Word.Application")>
    Public Class Application
        Private Shared ReadOnly UserOptions As New Options
        Public AutomationSecurity As MsoAutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityLow
        Public DisplayAlerts As WdAlertLevel = WdAlertLevel.wdAlertsAll
        ''' <summary>
        ''' The version is fixed at "16.0" in this stub, whereas Word reports the version that is
        ''' installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property Documents As New Documents
        Public ReadOnly Property Options As Options = UserOptions
        Public Sub Quit(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            For Each d In Documents.L.ToArray : d.Close(SaveChanges) : Next
        End Sub
    End Class

    ' The user's options, kept for the whole process as Word keeps them between sessions.
    Public Class Options
        Public CreateBackup As Boolean, SaveInterval As Integer = 10
        Public CheckSpellingAsYouType As Boolean = True, CheckGrammarAsYouType As Boolean = True, CheckGrammarWithSpelling As Boolean = True
    End Class

    Public Class Documents
        Friend L As New List(Of Document)
        ''' <summary>
        ''' Every argument except FileName is ignored in this stub; read-only mode, passwords, the
        ''' Format converter and Visible have no effect, unlike Word, which honours them when
        ''' opening.
        ''' </summary>
        Public Function OpenNoRepairDialog(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                Optional AddToRecentFiles As Object = Nothing, Optional PasswordDocument As Object = Nothing, Optional PasswordTemplate As Object = Nothing,
                Optional Revert As Object = Nothing, Optional WritePasswordDocument As Object = Nothing, Optional WritePasswordTemplate As Object = Nothing,
                Optional Format As Object = Nothing, Optional Encoding As Object = Nothing, Optional Visible As Object = Nothing, Optional OpenAndRepair As Object = Nothing,
                Optional DocumentDirection As Object = Nothing, Optional NoEncodingDialog As Object = Nothing, Optional XMLTransform As Object = Nothing) As Document
            Dim d As New Document(Me, OfficeFiles.ReadDocText(CStr(FileName)))
            L.Add(d)
            Return d
        End Function
    End Class

    Public Class Document
        Friend Owner As Documents, Txt As String, Bold As New List(Of Boolean), Numbers As Boolean
        Public Saved As Boolean = True
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property ProtectionType As WdProtectionType = WdProtectionType.wdNoProtection
        Public ReadOnly Property ActiveWindow As New Window
        Public ReadOnly Property Shapes As New Shapes
        Public ReadOnly Property InlineShapes As New InlineShapes
        Public ReadOnly Property Sections As Sections
        Public ReadOnly Property Sentences As Sentences

        Friend Sub New(o As Documents, s As String)
            Owner = o : Txt = "" : Sections = New Sections(Me) : Sentences = New Sentences(Me)
            Edit(0, 0, s, False)
            Saved = True
        End Sub

        ' Replaces len characters at s by ins (line ends made paragraph marks), the new ones bold or not.
        Friend Function Edit(s As Integer, len As Integer, ins As String, b As Boolean) As Integer
            ins = ins.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            Txt = Txt.Remove(s, len).Insert(s, ins)
            Bold.RemoveRange(s, len) : Bold.InsertRange(s, Enumerable.Repeat(b, ins.Length))
            Saved = False
            Return ins.Length
        End Function

        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
            Return New Range(Me, If(Start Is Nothing, 0, CInt(Start)), If([End] Is Nothing, Txt.Length, CInt([End])))
        End Function

        ''' <summary>
        ''' Does nothing in this stub, while Word removes the document's protection; here
        ''' ProtectionType is always wdNoProtection, so there is nothing to remove.
        ''' </summary>
        Public Sub Unprotect(Optional Password As Object = Nothing)
        End Sub

        Public Sub SaveAs(Optional FileName As Object = Nothing, Optional FileFormat As Object = Nothing, Optional LockComments As Object = Nothing,
                Optional Password As Object = Nothing, Optional AddToRecentFiles As Object = Nothing, Optional WritePassword As Object = Nothing,
                Optional ReadOnlyRecommended As Object = Nothing, Optional EmbedTrueTypeFonts As Object = Nothing, Optional SaveNativePictureFormat As Object = Nothing,
                Optional SaveFormsData As Object = Nothing, Optional SaveAsAOCELetter As Object = Nothing, Optional Encoding As Object = Nothing,
                Optional InsertLineBreaks As Object = Nothing, Optional AllowSubstitutions As Object = Nothing, Optional LineEnding As Object = Nothing,
                Optional AddBiDiMarks As Object = Nothing)
            ' Any format other than PDF, including no format at all, writes the bare text with
            ' CRLF line ends in this stub, whereas Word saves in the requested format, or in its
            ' default document format when none is given.
            If FileFormat IsNot Nothing AndAlso CInt(FileFormat) = WdSaveFormat.wdFormatPDF Then
                Pdf(CStr(FileName))
            Else
                IO.File.WriteAllText(CStr(FileName), Txt.Replace(vbCr, vbCrLf))
            End If
            Saved = True
        End Sub

        Public Sub ExportAsFixedFormat(OutputFileName As String, ExportFormat As WdExportFormat, Optional OpenAfterExport As Boolean = False,
                Optional OptimizeFor As WdExportOptimizeFor = 0, Optional Range As WdExportRange = 0, Optional From As Integer = 1, Optional [To] As Integer = 1,
                Optional Item As WdExportItem = 0, Optional IncludeDocProps As Boolean = False, Optional KeepIRM As Boolean = True,
                Optional CreateBookmarks As WdExportCreateBookmarks = 0, Optional DocStructureTags As Boolean = True, Optional BitmapMissingFonts As Boolean = True,
                Optional UseISO19005_1 As Boolean = False, Optional FixedFormatExtClassPtr As Object = Nothing)
            ' ExportFormat, the page range, From and To, OpenAfterExport and the other options are
            ' ignored in this stub: the whole document is always written as a text PDF, unlike
            ' Word, which honours them.
            Pdf(OutputFileName)
        End Sub

        Private Sub Pdf(f As String)
            Dim p = Txt.Split(ChrW(13)), b As New List(Of Boolean), pos = 0
            For Each s In p
                b.Add(s.Length > 0 AndAlso Bold(pos))
                pos += s.Length + 1
            Next
            With PageSetup
                OfficeFiles.WritePdf(f, {p}, .Size, { .LeftMargin, .RightMargin, .TopMargin, .BottomMargin}, Numbers, b)
            End With
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            ' SaveChanges is ignored in this stub, so unsaved edits are simply dropped, while Word
            ' saves them first when asked to.
            Owner.L.Remove(Me)
        End Sub
    End Class

    Public Class Range
        Private ReadOnly D As Document
        Public Start As Integer, [End] As Integer
        Friend B As Boolean
        Friend Sub New(doc As Document, s As Integer, e As Integer)
            D = doc : Start = s : [End] = e
        End Sub
        Public ReadOnly Property Font As New Font(Me)
        Public Property Text As String
            Get
                Return D.Txt.Substring(Start, [End] - Start)
            End Get
            Set(value As String)
                [End] = Start + D.Edit(Start, [End] - Start, value, B)
            End Set
        End Property
        Friend Sub SetBold(v As Boolean)
            B = v
            For i = Start To [End] - 1 : D.Bold(i) = v : Next
        End Sub
        Public Sub InsertAfter(s As String)
            [End] += D.Edit([End], 0, s, B)
        End Sub
        Public Sub InsertParagraphAfter()
            InsertAfter(vbCr)
        End Sub
        Public Sub Delete()
            D.Edit(Start, [End] - Start, "", False) : [End] = Start
        End Sub
    End Class

    Public Class Font
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public Property Bold As Boolean
            Get
                ' Gives the flag last set through this Range (False for a new one), not the
                ' boldness of its text; Word reports the text's own state and a mixed value when
                ' only part of it is bold.
                Return R.B
            End Get
            Set(v As Boolean)
                R.SetBold(v)
            End Set
        End Property
    End Class

    ' Word's sentences, taken here as the paragraphs, each with its paragraph mark.
    Public Class Sentences
        Private ReadOnly D As Document
        Friend Sub New(doc As Document)
            D = doc
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return D.Txt.Split(ChrW(13)).Length
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As Range
            Get
                Dim p = D.Txt.Split(ChrW(13)), s = 0
                For k = 0 To i - 2 : s += p(k).Length + 1 : Next
                Return New Range(D, s, Math.Min(s + p(i - 1).Length + 1, D.Txt.Length))
            End Get
        End Property
    End Class

    Public Class PageSetup
        Public PaperSize As WdPaperSize = WdPaperSize.wdPaperLetter
        Public TopMargin As Single = 72, BottomMargin As Single = 72, LeftMargin As Single = 72, RightMargin As Single = 72
        Friend Function Size() As T.Rectangle
            Select Case PaperSize
                Case WdPaperSize.wdPaperLegal : Return T.PageSize.Legal
                Case WdPaperSize.wdPaperA3 : Return T.PageSize.A3
                Case WdPaperSize.wdPaperA4 : Return T.PageSize.A4
                Case WdPaperSize.wdPaperA5 : Return T.PageSize.A5
                Case WdPaperSize.wdPaperExecutive : Return T.PageSize.Executive
                Case WdPaperSize.wdPaper11x17 : Return T.PageSize._11X17
                Case Else : Return T.PageSize.Letter
            End Select
        End Function
    End Class

    Public Class Sections
        Private ReadOnly D As Document
        Friend Sub New(doc As Document)
            D = doc
        End Sub
        Default Public ReadOnly Property Item(i As Integer) As Section
            Get
                ' Only section 1 exists in this stub, while Word has one section for each section
                ' break in the document.
                If i <> 1 Then Throw New ArgumentOutOfRangeException(NameOf(i))
                Return New Section With {.Footers = New HeadersFooters With {.D = D}}
            End Get
        End Property
    End Class
    Public Class Section
        Public Property Footers As HeadersFooters
    End Class
    Public Class HeadersFooters
        Friend D As Document
        Default Public ReadOnly Property Item(i As WdHeaderFooterIndex) As HeaderFooter
            Get
                Return New HeaderFooter With {.PageNumbers = New PageNumbers With {.D = D}}
            End Get
        End Property
    End Class
    Public Class HeaderFooter
        Public LinkToPrevious As Boolean
        Public Property PageNumbers As PageNumbers
    End Class
    ' Page numbers added here are printed centred at the foot of every page of the PDF.
    Public Class PageNumbers
        Friend D As Document
        ''' <summary>
        ''' The alignment and FirstPage arguments are ignored in this stub; numbers always go
        ''' centred on every page, including the first, whereas Word honours both.
        ''' </summary>
        Public Sub Add(Optional PageNumberAlignment As Object = Nothing, Optional FirstPage As Object = Nothing)
            D.Numbers = True
        End Sub
    End Class

    Public Class Window
        Public ReadOnly Property View As New View
    End Class
    Public Class View
        Public ReadingLayout As Boolean
    End Class

    ' Drawn shapes are kept but not rendered in the text PDF.
    Public Class Shapes
        Private ReadOnly L As New List(Of Shape)
        Public Function AddLine(BeginX As Single, BeginY As Single, EndX As Single, EndY As Single, Optional Anchor As Object = Nothing) As Shape
            L.Add(New Shape)
            Return L.Last
        End Function
    End Class
    Public Class Shape
        Public RelativeVerticalPosition As WdRelativeVerticalPosition, RelativeHorizontalSize As WdRelativeHorizontalSize
        Public RelativeHorizontalPosition As WdRelativeHorizontalPosition
        Public TopRelative As Single, LeftRelative As Single, WidthRelative As Single
        Public ReadOnly Property Line As New LineFormat
    End Class
    Public Class LineFormat
        Public ReadOnly Property ForeColor As New ColorFormat
        Public Style As MsoLineStyle, Weight As Single, Visible As MsoTriState
    End Class
    Public Class ColorFormat
        Public RGB As Integer
    End Class

    ' A document read from text has no inline pictures or embedded objects.
    Public Class InlineShapes
        Private ReadOnly L As New List(Of InlineShape)
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As InlineShape
            Get
                Return L(i - 1)
            End Get
        End Property
    End Class
    Public Class InlineShape
        Public HasChart As MsoTriState, OLEFormat As OLEFormat
    End Class
    Public Class OLEFormat
        Public ClassType As String, IconLabel As String
    End Class

    ' Reading of office files as text and writing of text PDFs, shared by the Word, PowerPoint and Publisher stand-ins.
    Friend Module OfficeFiles
        Friend Function ReadDocText(f As String) As String
            Select Case IO.Path.GetExtension(f).ToLower
                Case ".htm", ".html"
                    Dim s = Regex.Replace(IO.File.ReadAllText(f), "<(script|style|head|title)\b.*?</\1\s*>|<!--.*?-->", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                    s = Regex.Replace(s, "\s+", " ")
                    s = Regex.Replace(Regex.Replace(s, "</t[dh]\s*>", " ", RegexOptions.IgnoreCase), "<(br|/?(p|div|tr|li|h[1-6]))\b[^>]*>", vbCr, RegexOptions.IgnoreCase)
                    s = Net.WebUtility.HtmlDecode(Regex.Replace(s, "<[^>]*>", ""))
                    Return Regex.Replace(s, " *\r[\r ]*", vbCr).Trim(" "c, ChrW(13))
                Case ".docx", ".docm", ".dotx", ".dotm"
                    Using z As New ZipArchive(IO.File.OpenRead(f))
                        Return String.Join(vbCr, Paras(ZipXml(z, "word/document.xml"), "http://schemas.openxmlformats.org/wordprocessingml/2006/main"))
                    End Using
                Case ".rtf"
                    Using r As New RichTextBox With {.Rtf = IO.File.ReadAllText(f)}
                        Return r.Text.Replace(vbLf, vbCr).TrimEnd(ChrW(13))
                    End Using
            End Select
            Dim t = IO.File.ReadAllText(f)
            If t.Contains(ChrW(0)) Then Throw New IO.InvalidDataException("The file " & f & " is damaged or in a format that cannot be read.")
            Return t
        End Function

        Friend Function ZipXml(z As ZipArchive, name As String) As XmlDocument
            Dim x As New XmlDocument
            Using s = z.GetEntry(name).Open()
                x.Load(s)
            End Using
            Return x
        End Function

        ' The texts of the paragraphs (p elements) of an Office Open XML part, in the given namespace.
        Friend Function Paras(x As XmlDocument, ns As String) As String()
            Return x.GetElementsByTagName("p", ns).Cast(Of XmlElement).Select(Function(p) String.Concat(p.GetElementsByTagName("t", ns).Cast(Of XmlNode).Select(Function(n) n.InnerText))).ToArray
        End Function

        ' Writes each group of paragraphs from a new page, in Helvetica; bold flags the paragraphs in order.
        Friend Sub WritePdf(f As String, groups As IEnumerable(Of String()), Optional size As T.Rectangle = Nothing, Optional m As Single() = Nothing,
                            Optional numbers As Boolean = False, Optional bold As IList(Of Boolean) = Nothing)
            If m Is Nothing Then m = {36, 36, 36, 36}
            Dim d As New T.Document(If(size, T.PageSize.Letter), m(0), m(1), m(2), m(3)), k = 0
            Using fs As New IO.FileStream(f, IO.FileMode.Create)
                Dim w = PdfWriter.GetInstance(d, fs)
                If numbers Then w.PageEvent = New PageNumberFooter
                d.Open()
                For Each g In groups
                    d.NewPage()
                    For Each s In If(g.Length = 0, {""}, g)
                        d.Add(New T.Paragraph(If(s = "", " ", s), New T.Font(T.Font.HELVETICA, 11, If(bold IsNot Nothing AndAlso bold(k), T.Font.BOLD, T.Font.NORMAL))))
                        k += 1
                    Next
                Next
                d.Close()
            End Using
        End Sub

        Private Class PageNumberFooter
            Inherits PdfPageEventHelper
            Public Overrides Sub OnEndPage(w As PdfWriter, d As T.Document)
                ColumnText.ShowTextAligned(w.DirectContent, T.Element.ALIGN_CENTER, New T.Phrase(w.PageNumber.ToString, New T.Font(T.Font.HELVETICA, 9)), (d.Left + d.Right) / 2, d.Bottom / 2, 0)
            End Sub
        End Class
    End Module

End Namespace
