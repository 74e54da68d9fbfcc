' Declares a late-bound COM view of a block of cells: its display text, cell count, row and column
' sub-blocks, and a default indexer for single cells. Rows and Columns return this same interface,
' so calls can chain, for example taking Rows and then indexing into the result.
Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel

''' <summary>
''' Dispatch-only binding means each member is called through IDispatch using its DispId, so the
''' DispId values, not the order of declaration, pick the member.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("00020846-0000-0000-C000-000000000046")>
Public Interface Range
    Inherits System.Collections.IEnumerable

    <System.Runtime.InteropServices.DispId(138)> ReadOnly Property Text() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Object
    <System.Runtime.InteropServices.DispId(118)> ReadOnly Property Count() As Integer
    <System.Runtime.InteropServices.DispId(258)> ReadOnly Property Rows() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Range
    <System.Runtime.InteropServices.DispId(241)> ReadOnly Property Columns() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Range
    ''' <summary>
    ''' DispId 0 is the COM default member, so rng(2, 3) reaches this property; both indices are
    ''' optional and travel as VARIANTs.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(0)> Default Property _Default(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal RowIndex As Object, <System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal ColumnIndex As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Object

End Interface

End Namespace
