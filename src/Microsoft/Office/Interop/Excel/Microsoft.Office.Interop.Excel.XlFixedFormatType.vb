Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel
<System.Runtime.InteropServices.TypeIdentifier("00020813-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Excel.XlFixedFormatType")>
Public Enum XlFixedFormatType
    ''' <summary>
    ''' These values go to the spreadsheet as plain integers, so they must not change.
    ''' </summary>
    xlTypePDF = 0
    xlTypeXPS = 1
End Enum
End Namespace
