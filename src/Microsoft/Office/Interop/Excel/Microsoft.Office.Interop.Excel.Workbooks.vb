' Declares the COM collection of open workbooks: its count, a default indexer, and Open, which
' loads a file and returns the resulting workbook. Members are bound by DispId. On every Open call
' the runtime also passes the calling thread's locale ID as an extra argument.
Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel

<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("000208DB-0000-0000-C000-000000000046")>
Public Interface Workbooks
    Inherits System.Collections.IEnumerable
    <System.Runtime.InteropServices.DispId(118)> ReadOnly Property Count() As Integer
    ''' <summary>
    ''' Index is marshaled as a VARIANT, so either a position number or a workbook name string may
    ''' be passed. The result is typed as the Workbook interface rather than returned as a raw
    ''' IDispatch object.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(0)> Default ReadOnly Property _Default(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Workbook
    ''' <summary>
    ''' LCIDConversion(15) makes the runtime insert the current thread culture's locale ID as the
    ''' unmanaged argument at zero-based position 15. Open declares 15 parameters (Filename plus 14
    ''' optional ones), so the locale becomes the sixteenth and last argument. Filename is sent as a
    ''' BSTR. Each optional argument defaults to Nothing, which marshals as an empty VARIANT, so
    ''' only values the caller supplies explicitly reach the server filled in.
    ''' </summary>
    <System.Runtime.InteropServices.LCIDConversion(15), System.Runtime.InteropServices.DispId(1923)> Function Open(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal Filename As String, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal UpdateLinks As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal [ReadOnly] As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Format As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Password As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal WriteResPassword As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Origin As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Delimiter As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Editable As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Notify As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Converter As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal AddToMru As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal Local As Object = Nothing, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Optional ByVal CorruptLoad As Object = Nothing) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Workbook
End Interface
End Namespace
