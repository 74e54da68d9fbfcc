' Lists the fixed-layout export formats, numbered from zero: PDF, then XPS.
Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel
Public Enum XlFixedFormatType
    xlTypePDF = 0
    xlTypeXPS = 1
End Enum
End Namespace
