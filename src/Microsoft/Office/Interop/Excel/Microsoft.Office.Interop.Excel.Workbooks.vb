Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel

''' <summary>
''' Embedded interop type: only the members declared here can be called through it.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("000208DB-0000-0000-C000-000000000046"), System.Runtime.InteropServices.TypeIdentifier()>
Public Interface Workbooks
    Inherits System.Collections.IEnumerable
    <System.Runtime.InteropServices.DispId(118)> ReadOnly Property Count() As Integer
    ''' <summary>
    ''' Default member, so the collection can be indexed directly. The index is passed as a Variant.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(0)> Default ReadOnly Property _Default(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Workbook
    ''' <summary>
    ''' Only Filename is required; the other fourteen parameters are marked optional and passed as
    ''' Variants. There are fifteen managed parameters (indexes 0 to 14). LCIDConversion(15) makes
    ''' the runtime pass the caller's locale ID as an extra sixteenth argument after CorruptLoad.
    ''' Adding or removing a parameter here shifts where that locale ID lands. [ReadOnly] is escaped
    ''' because ReadOnly is a Visual Basic keyword.
    ''' </summary>
    <System.Runtime.InteropServices.LCIDConversion(15), System.Runtime.InteropServices.DispId(1923)> Function Open(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal Filename As String, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal UpdateLinks As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal [ReadOnly] As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Format As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Password As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal WriteResPassword As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal IgnoreReadOnlyRecommended As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Origin As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Delimiter As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Editable As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Notify As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Converter As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal AddToMru As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Local As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal CorruptLoad As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Workbook
End Interface
End Namespace
