' Stand-in for Excel automation: opens .csv, .xls and .xlsx workbooks (cells read through ExcelDataReader) and exports the used range of each sheet as a table in a PDF.
Imports System.Runtime.InteropServices
Imports ExcelDataReader
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Microsoft.Office.Interop.Excel

Namespace ExcelStub

<ProgId("Excel.Application")>
Public Class ExcelApplication
    Implements Microsoft.Office.Interop.Excel.Application
    Private ReadOnly Books As New ExcelWorkbooks

    Public ReadOnly Property Workbooks As Workbooks Implements _Application.Workbooks
        Get
            Return Books
        End Get
    End Property
    Public ReadOnly Property _Default As String Implements _Application._Default
        Get
            Return "Microsoft Excel"
        End Get
    End Property
    ''' <summary>
    ''' These settings are only stored in this stub and nothing reads them, unlike Excel, where they
    ''' govern alerts, link prompts, user input and the window.
    ''' </summary>
    Public Property AskToUpdateLinks As Boolean = True Implements _Application.AskToUpdateLinks
    Public Property DisplayAlerts As Boolean = True Implements _Application.DisplayAlerts
    Public Property Interactive As Boolean = True Implements _Application.Interactive
    Public Property Visible As Boolean Implements _Application.Visible
    Public Property ShowWindowsInTaskbar As Boolean = True Implements _Application.ShowWindowsInTaskbar
    Public Property ShowStartupDialog As Boolean = True Implements _Application.ShowStartupDialog
    ''' <summary>
    ''' Quit only forgets the open workbooks in this stub; Excel closes the application.
    ''' </summary>
    Public Sub Quit() Implements _Application.Quit
        Books.List.Clear()
    End Sub
End Class

Public Class ExcelWorkbooks
    Implements Workbooks
    Friend ReadOnly List As New List(Of ExcelWorkbook)

    Public ReadOnly Property Count As Integer Implements Workbooks.Count
        Get
            Return List.Count
        End Get
    End Property
    ''' <summary>
    ''' Only a number works as the index in this stub, unlike Excel, which also accepts a workbook's
    ''' name.
    ''' </summary>
    Default Public ReadOnly Property _Default(Index As Object) As Workbook Implements Workbooks._Default
        Get
            Return List(CInt(Index) - 1)
        End Get
    End Property
    ''' <summary>
    ''' Every optional argument is ignored in this stub, unlike Excel, which uses them, for example
    ''' Password to open a protected workbook.
    ''' </summary>
    Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook Implements Workbooks.Open
        Dim book As New ExcelWorkbook(Me, Filename)
        List.Add(book)
        Return book
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

' A workbook is its sheets; it also serves as its own Worksheets collection.
Public Class ExcelWorkbook
    Implements Workbook, Sheets
    Private ReadOnly Owner As ExcelWorkbooks
    Private ReadOnly List As New List(Of ExcelWorksheet)

    Friend Sub New(owner As ExcelWorkbooks, fileName As String)
        Me.Owner = owner
        Using stream = File.OpenRead(fileName), reader = If(Path.GetExtension(fileName).ToLowerInvariant() = ".csv", ExcelReaderFactory.CreateCsvReader(stream), ExcelReaderFactory.CreateReader(stream))
            Do
                Dim sheet As New ExcelWorksheet With {.Name = If(reader.Name, Path.GetFileNameWithoutExtension(fileName))}
                While reader.Read()
                    sheet.Rows.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader.GetValue(i))).ToArray())
                End While
                sheet.Trim()
                List.Add(sheet)
            Loop While reader.NextResult()
        End Using
    End Sub
    Public ReadOnly Property Worksheets As Sheets Implements Workbook.Worksheets
        Get
            Return Me
        End Get
    End Property
    Public Property DoNotPromptForConvert As Boolean Implements Workbook.DoNotPromptForConvert
    Public Property Saved As Boolean = True Implements Workbook.Saved
    ''' <summary>
    ''' SaveChanges is ignored and nothing is written in this stub, whereas Excel saves the workbook
    ''' when SaveChanges is True.
    ''' </summary>
    Public Sub Close(Optional SaveChanges As Object = Nothing) Implements Workbook.Close
        Owner.List.Remove(Me)
    End Sub
    Default Public ReadOnly Property _Default(Index As Object) As Object Implements Sheets._Default
        Get
            If TypeOf Index Is String Then Return List.First(Function(s) String.Equals(s.Name, Index, StringComparison.OrdinalIgnoreCase))
            Return List(CInt(Index) - 1)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements Sheets.GetEnumerator, IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function

    ' Each sheet's used range becomes a table on its own page(s), text only, in Helvetica.
    Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing) Implements Workbook.ExportAsFixedFormat
        ' XPS, which Excel also exports, throws in this stub.
        If Type <> XlFixedFormatType.xlTypePDF Then Throw New NotSupportedException("Only PDF export is available.")
        Dim font As New iTextSharp.text.Font(iTextSharp.text.Font.HELVETICA, 9)
        Dim doc As New Document(PageSize.A4)
        Using output = File.Create(CStr(Filename))
            PdfWriter.GetInstance(doc, output)
            doc.Open()
            For Each sheet In List
                Dim used = sheet.UsedRange
                Dim table As New PdfPTable(used.Columns.Count) With {.WidthPercentage = 100}
                For r = 1 To used.Rows.Count
                    For c = 1 To used.Columns.Count
                        table.AddCell(New Phrase(sheet.Cell(r, c), font))
                    Next
                Next
                doc.Add(table)
                doc.NewPage()
            Next
            doc.Close()
        End Using
    End Sub
End Class

Public Class ExcelWorksheet
    Implements Worksheet
    Public Name As String
    Friend ReadOnly Rows As New List(Of String())

    ' Drops trailing empty cells and rows, so the rows hold just the used range from A1.
    Friend Sub Trim()
        For i = 0 To Rows.Count - 1
            Rows(i) = Rows(i).Take(Array.FindLastIndex(Rows(i), Function(s) s <> "") + 1).ToArray()
        Next
        While Rows.Count > 0 AndAlso Rows(Rows.Count - 1).Length = 0
            Rows.RemoveAt(Rows.Count - 1)
        End While
    End Sub
    Friend Function Cell(row As Integer, column As Integer) As String
        If row > Rows.Count OrElse column > Rows(row - 1).Length Then Return ""
        Return Rows(row - 1)(column - 1)
    End Function
    Public ReadOnly Property UsedRange As Range Implements Worksheet.UsedRange
        Get
            Return New ExcelRange(Me, 1, 1, Math.Max(1, Rows.Count), Math.Max(1, Rows.Select(Function(r) r.Length).DefaultIfEmpty(0).Max()))
        End Get
    End Property
    Public ReadOnly Property Cells As Range Implements Worksheet.Cells
        Get
            Return New ExcelRange(Me, 1, 1, 1048576, 16384)
        End Get
    End Property
End Class

' A block of cells; Rows and Columns give the same block counted by rows or by columns.
Public Class ExcelRange
    Implements Range
    Private ReadOnly Sheet As ExcelWorksheet
    Private ReadOnly Row, Column, RowCount, ColumnCount As Integer
    Private ReadOnly CountBy As Char

    Friend Sub New(sheet As ExcelWorksheet, row As Integer, column As Integer, rowCount As Integer, columnCount As Integer, Optional countBy As Char = "C"c)
        Me.Sheet = sheet : Me.Row = row : Me.Column = column : Me.RowCount = rowCount : Me.ColumnCount = columnCount : Me.CountBy = countBy
    End Sub
    ''' <summary>
    ''' Gives the raw value of the top-left cell as a string in this stub, whereas Excel gives the
    ''' displayed, formatted text, and Null for a multi-cell range whose texts differ.
    ''' </summary>
    Public ReadOnly Property Text As Object Implements Range.Text
        Get
            Return Sheet.Cell(Row, Column)
        End Get
    End Property
    Public ReadOnly Property Count As Integer Implements Range.Count
        Get
            Return If(CountBy = "R"c, RowCount, If(CountBy = "L"c, ColumnCount, RowCount * ColumnCount))
        End Get
    End Property
    Public ReadOnly Property Rows As Range Implements Range.Rows
        Get
            Return New ExcelRange(Sheet, Row, Column, RowCount, ColumnCount, "R"c)
        End Get
    End Property
    Public ReadOnly Property Columns As Range Implements Range.Columns
        Get
            Return New ExcelRange(Sheet, Row, Column, RowCount, ColumnCount, "L"c)
        End Get
    End Property
    Public Property _Default(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Object Implements Range._Default
        Get
            Return New ExcelRange(Sheet, Row + CInt(RowIndex) - 1, Column + CInt(ColumnIndex) - 1, 1, 1)
        End Get
        Set(value As Object)
            ' Writing a cell throws in this stub, whereas Excel sets the cell's value.
            Throw New NotSupportedException("Cells are read-only here.")
        End Set
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(0, RowCount * ColumnCount).Select(Function(i) New ExcelRange(Sheet, Row + i \ ColumnCount, Column + i Mod ColumnCount, 1, 1)).GetEnumerator()
    End Function
End Class

End Namespace
