' Stand-in for Publisher automation (Microsoft.Office.Interop.Publisher): no publication format can be read here, so a
' publication exports as a one-page text PDF that names its file.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Publisher

    Public Enum PbSaveOptions
        pbPromptToSaveChanges = 1
        pbSaveChanges = 2
        pbDoNotSaveChanges = 3
    End Enum
    Public Enum PbFixedFormatType
        pbFixedFormatTypeXPS = 1
        pbFixedFormatTypePDF = 2
    End Enum
    Public Enum PbFixedFormatIntent
        pbIntentMinimum = 1
        pbIntentStandard = 2
        pbIntentPrinting = 3
    End Enum
    Public Enum PbPrintStyle
        pbPrintStyleDefault = 0
    End Enum

    <ProgId("Publisher.Application")>
    Public Class Application
        Public Function Open(Filename As String, Optional [ReadOnly] As Boolean = False, Optional AddToRecentFiles As Boolean = True,
                             Optional SaveChanges As PbSaveOptions = PbSaveOptions.pbPromptToSaveChanges) As Document
            If Not IO.File.Exists(Filename) Then Throw New IO.FileNotFoundException("Publisher cannot find the file.", Filename)
            Return New Document(Filename)
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property FullName As String
        Friend Sub New(f As String)
            FullName = f
        End Sub
        Public ReadOnly Property Pages As New Pages
        Public Sub ExportAsFixedFormat(Format As PbFixedFormatType, Filename As String, Optional Intent As PbFixedFormatIntent = PbFixedFormatIntent.pbIntentStandard,
                Optional IncludeDocumentProperties As Boolean = True, Optional ColorDownsampleTarget As Integer = -1, Optional ColorDownsampleThreshold As Integer = -1,
                Optional OneBitDownsampleTarget As Integer = -1, Optional OneBitDownsampleThreshold As Integer = -1, Optional From As Integer = -1, Optional [To] As Integer = -1,
                Optional Copies As Integer = -1, Optional Collate As Boolean = True, Optional PrintStyle As PbPrintStyle = PbPrintStyle.pbPrintStyleDefault,
                Optional DocStructureTags As Boolean = True, Optional BitmapMissingFonts As Boolean = True, Optional UseISO19005_1 As Boolean = False,
                Optional ExternalExporter As Object = Nothing)
            ' Format and all options are ignored and one PDF page naming the file is written.
            ' Publisher renders the publication's pages and can also write XPS.
            Word.OfficeFiles.WritePdf(Filename, {New String() {"Publication: " & IO.Path.GetFileName(FullName)}})
        End Sub
        Public Sub Close()
        End Sub
    End Class

    ' A publication is shown here as a single page.
    Public Class Pages
        ''' <summary>
        ''' The count is fixed at 1, whereas Publisher counts the publication's pages.
        ''' </summary>
        Public ReadOnly Property Count As Integer = 1
    End Class

End Namespace
