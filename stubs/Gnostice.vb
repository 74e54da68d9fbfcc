' Stand-in for Gnostice PDFOne / Documents / Converter, the PDF library: loads, merges, attaches, flattens and saves PDFs through iTextSharp.LGPLv2.Core.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace Gnostice.Core
End Namespace
Namespace Gnostice.Core.DOM
End Namespace

Namespace Gnostice.PDFOne
    Public Enum PDFCompressionLevel
        Lowest
        Low
        Normal
        Best
    End Enum
    Public Enum PDFVersion
        v1_4
        v1_5
        v1_6
    End Enum
    Public Enum PDFPageElementType
        Image = 29
    End Enum
    Public Enum ItemsRenderingRule
        ExcludeAllExceptTheseAnnots
        ExcludeAllExceptTheseFormfields
    End Enum
    Public Enum ColorMode
        LogoColor
    End Enum
    <Flags> Public Enum ItemsToRender
        Text = 1
        Outlines = 2
        Annotations = 4
        Formfields = 8
        Attachments = 16
    End Enum

    Public Class ImageSettings
        Public Property ColorMode As ColorMode
    End Class
    Public Class RenderingSettings
        Public Property AnnotsRenderingRule As ItemsRenderingRule
        Public Property FormfieldsRenderingRule As ItemsRenderingRule
        Public Property Image As ImageSettings
        Public Property ItemsToRender As ItemsToRender
    End Class
    Public Class Preferences
        Public Property RenderingSettings As RenderingSettings
    End Class
    Public Class PDFDocInfo
        Public Property Author As String
        Public Property Keywords As String
        Public Property Subject As String
        Public Property Title As String
        Public Property Creator As String
    End Class

    Public Class PDFDocument
        Implements IDisposable
        Private data As Byte(), src As String
        Public Property CompressionLevel As PDFCompressionLevel?
        Public Property Version As PDFVersion?
        Public ReadOnly Property DocInfo As New PDFDocInfo

        Public Sub New(key As String)
        End Sub
        Public Sub Load(path As String)
            Load(New IO.MemoryStream(IO.File.ReadAllBytes(path)))
            src = path
        End Sub
        Public Sub Load(s As IO.Stream)
            Dim ms As New IO.MemoryStream
            s.CopyTo(ms)
            Call New PdfReader(ms.ToArray()).Close()
            data = ms.ToArray()
        End Sub
        Public Sub Merge(files As IEnumerable)
            data = Concat({data}.Concat(From f In files.Cast(Of String)() Select PdfBytes(f)))
        End Sub
        Public Sub AttachDocument(path As String)
            Dim n = IO.Path.GetFileName(path)
            Stamp(Sub(s) s.AddFileAttachment(n, IO.File.ReadAllBytes(path), path, n))
        End Sub
        ''' <summary>
        ''' The pages argument is ignored in this stub and every form field in the document is
        ''' flattened, whereas PDFOne flattens only those on the given pages.
        ''' </summary>
        Public Sub FlattenFormFields(pages As String)
            Stamp(Sub(s) s.FormFlattening = True)
        End Sub
        Public Function GetAllFormFields(pages As String) As ArrayList
            Return New ArrayList(New PdfReader(data).AcroFields.Fields.Keys)
        End Function
        Public Function GetPageElements(pages As String, type As PDFPageElementType) As ArrayList
            Dim r As New PdfReader(data), found As New ArrayList
            For i = 1 To r.NumberOfPages
                Dim xo = r.GetPageN(i).GetAsDict(PdfName.Resources)?.GetAsDict(PdfName.Xobject)
                If xo Is Nothing Then Continue For
                For Each k As PdfName In xo.Keys
                    Dim o = TryCast(PdfReader.GetPdfObject(xo.Get(k)), PdfDictionary)
                    If o IsNot Nothing AndAlso PdfName.Image.Equals(o.Get(PdfName.Subtype)) Then found.Add(o)
                Next
            Next
            Return found
        End Function
        ''' <summary>
        ''' Throws in this stub, whereas PDFOne renders the pages into a multi-page TIFF file.
        ''' </summary>
        Public Sub SaveAsMultiPageTiff(pages As String, path As String, dpi As Integer)
            Throw New NotSupportedException("rendering PDF pages needs a renderer")
        End Sub
        Public Sub Save(Optional path As String = Nothing)
            Dim c = CompressionLevel
            Stamp(Sub(s)
                      If c.HasValue Then s.Writer.CompressionLevel = 3 * c.Value
                      If c >= PDFCompressionLevel.Normal AndAlso Version.GetValueOrDefault(PDFVersion.v1_5) <> PDFVersion.v1_4 Then s.SetFullCompression()
                      Dim info = s.Reader.Info
                      For Each k In {"Author", "Keywords", "Subject", "Title", "Creator"}
                          Dim v = CallByName(DocInfo, k, CallType.Get)
                          If v IsNot Nothing Then info(k) = v
                      Next
                      s.MoreInfo = info
                  End Sub, If(Version.HasValue, "456"(Version.Value), ChrW(0)))
            path = If(path, src)
            IO.File.WriteAllBytes(path, data)
        End Sub
        Public Sub Close()
            data = Nothing
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Sub Stamp(edit As Action(Of PdfStamper), Optional ver As Char = ChrW(0))
            Dim ms As New IO.MemoryStream, s As New PdfStamper(New PdfReader(data), ms, ver)
            edit(s)
            s.Close()
            data = ms.ToArray()
        End Sub

        ' A file's PDF bytes; a file that is not a PDF is read as an image and put on a page of its own.
        Friend Shared Function PdfBytes(path As String) As Byte()
            Dim b = IO.File.ReadAllBytes(path)
            If Text.Encoding.ASCII.GetString(b, 0, Math.Min(1024, b.Length)).Contains("%PDF-") Then Return b
            Dim ms As New IO.MemoryStream, im = Image.GetInstance(b)
            Dim doc As New Document(New Rectangle(im.Width, im.Height), 0, 0, 0, 0)
            PdfWriter.GetInstance(doc, ms)
            doc.Open()
            doc.Add(im)
            doc.Close()
            Return ms.ToArray()
        End Function
        ' The pages of all the given PDFs, in order, as one PDF.
        Friend Shared Function Concat(pdfs As IEnumerable(Of Byte())) As Byte()
            Dim ms As New IO.MemoryStream, doc As New Document, cp As New PdfCopy(doc, ms)
            doc.Open()
            For Each b In pdfs
                Dim r As New PdfReader(b)
                For i = 1 To r.NumberOfPages
                    cp.AddPage(cp.GetImportedPage(r, i))
                Next
            Next
            doc.Close()
            Return ms.ToArray()
        End Function
    End Class
End Namespace

Namespace Gnostice.Documents
    Public Enum PageRange
        All
    End Enum
    Public Enum PortfolioCreationMode
        Never
    End Enum
    Public Class PDFPortfolioSettings
        Public Property PortfolioCreationMode As PortfolioCreationMode
    End Class
End Namespace

Namespace Gnostice.Documents.PDF
    Public Class PDFEncoderSettings
        Public Property PDFPortfolioSettings As New Gnostice.Documents.PDFPortfolioSettings
    End Class
End Namespace

Namespace Gnostice.Converter
    Public Enum ConversionMode
        ConvertToSingleFile
    End Enum
    Public Class ConverterSettings
        Public Property PageRange As Gnostice.Documents.PageRange
    End Class
    Public Class DocumentConverter
        ' Writes all the inputs (PDFs and images) into one PDF, outputFolder\baseName.extension.
        Public Sub ConvertToFile(inputs As IEnumerable(Of String), extension As String, outputFolder As String, baseName As String, mode As ConversionMode,
                                 encoder As Gnostice.Documents.PDF.PDFEncoderSettings, settings As ConverterSettings, options As String)
            ' Mode, encoder, settings and options are ignored in this stub, and the output is
            ' always PDF whatever the extension names, unlike Gnostice's converter, which writes
            ' the format the extension names.
            IO.File.WriteAllBytes(IO.Path.Combine(outputFolder, baseName & "." & extension),
                Gnostice.PDFOne.PDFDocument.Concat(inputs.Select(AddressOf Gnostice.PDFOne.PDFDocument.PdfBytes)))
        End Sub
    End Class
End Namespace
