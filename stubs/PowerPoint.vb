' Stand-in for PowerPoint automation (Microsoft.Office.Interop.PowerPoint): opens a .pptx as the texts of its slides
' and exports a text PDF with one page per slide.
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpAlertLevel
        ppAlertsNone = 1
        ppAlertsAll = 2
    End Enum
    Public Enum PpFixedFormatType
        ppFixedFormatTypeXPS = 1
        ppFixedFormatTypePDF = 2
    End Enum
    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentScreen = 1
        ppFixedFormatIntentPrint = 2
    End Enum
    Public Enum PpPrintHandoutOrder
        ppPrintHandoutVerticalFirst = 1
    End Enum
    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum
    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    <ProgId("PowerPoint.Application")>
    Public Class Application
        Public DisplayAlerts As PpAlertLevel = PpAlertLevel.ppAlertsAll
        Public ReadOnly Property Presentations As New Presentations
        Public Sub Quit()
            For Each p In Presentations.L.ToArray : p.Close() : Next
        End Sub
    End Class

    Public Class Presentations
        Friend L As New List(Of Presentation)
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Public Function Open(FileName As String, Optional [ReadOnly] As MsoTriState = MsoTriState.msoFalse,
                             Optional Untitled As MsoTriState = MsoTriState.msoFalse, Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            ' ReadOnly, Untitled and WithWindow are ignored, and no window opens.
            Dim p As New Presentation With {.Owner = Me}
            Using z As New ZipArchive(IO.File.OpenRead(FileName))
                Const A = "http://schemas.openxmlformats.org/drawingml/2006/main"
                Dim sz = Word.OfficeFiles.ZipXml(z, "ppt/presentation.xml").GetElementsByTagName("sldSz", "http://schemas.openxmlformats.org/presentationml/2006/main")
                If sz.Count > 0 Then p.Size = New iTextSharp.text.Rectangle(CSng(sz(0).Attributes("cx").Value) / 12700, CSng(sz(0).Attributes("cy").Value) / 12700)
                p.Slides = z.Entries.Where(Function(e) Regex.IsMatch(e.FullName, "^ppt/slides/slide\d+\.xml$")).OrderBy(Function(e) CInt(Regex.Match(e.Name, "\d+").Value)) _
                    .Select(Function(e) Word.OfficeFiles.Paras(Word.OfficeFiles.ZipXml(z, e.FullName), A)).ToList
            End Using
            L.Add(p)
            Return p
        End Function
    End Class

    Public Class Presentation
        Friend Owner As Presentations, Slides As List(Of String()), Size As New iTextSharp.text.Rectangle(720, 540)
        Public Saved As MsoTriState
        Public Sub ExportAsFixedFormat(Path As String, FixedFormatType As PpFixedFormatType, Optional Intent As PpFixedFormatIntent = PpFixedFormatIntent.ppFixedFormatIntentScreen,
                Optional FrameSlides As MsoTriState = 0, Optional HandoutOrder As PpPrintHandoutOrder = 1, Optional OutputType As PpPrintOutputType = 1,
                Optional PrintHiddenSlides As MsoTriState = 0, Optional PrintRange As Object = Nothing, Optional RangeType As PpPrintRangeType = 1,
                Optional SlideShowName As String = "", Optional IncludeDocProperties As Boolean = False, Optional KeepIRMSettings As Boolean = True,
                Optional DocStructureTags As Boolean = True, Optional BitmapMissingFonts As Boolean = True, Optional UseISO19005_1 As Boolean = False,
                Optional ExternalExporter As Object = Nothing)
            ' Every format type and option is ignored and a PDF of the slides' text is written.
            ' PowerPoint renders the slides themselves and can also write XPS.
            Word.OfficeFiles.WritePdf(Path, Slides, Size)
        End Sub
        Public Sub Close()
            Owner.L.Remove(Me)
        End Sub
    End Class

End Namespace
