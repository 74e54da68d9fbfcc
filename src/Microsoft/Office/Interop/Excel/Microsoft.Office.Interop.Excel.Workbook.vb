Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel

''' <summary>
''' Calls go through IDispatch using the DispIds below, which must match Excel's own.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("000208DA-0000-0000-C000-000000000046")>
Public Interface Workbook
    <System.Runtime.InteropServices.DispId(494)> ReadOnly Property Worksheets() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Sheets
    <System.Runtime.InteropServices.DispId(2541)> Property DoNotPromptForConvert() As Boolean
    ''' <summary>
    ''' Setting this to True marks the workbook unchanged, so closing it raises no save prompt.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(298)> Property Saved() As Boolean
    ''' <summary>
    ''' Type chooses PDF or XPS output; Filename is passed as a VARIANT and may be omitted.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(2493)> Sub ExportAsFixedFormat(<System.Runtime.InteropServices.In()> ByVal Type As XlFixedFormatType, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Filename As Object)
    ''' <summary>
    ''' SaveChanges is passed as a VARIANT, and False closes without writing back to the file.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(277)> Sub Close(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal SaveChanges As Object)
End Interface

End Namespace
