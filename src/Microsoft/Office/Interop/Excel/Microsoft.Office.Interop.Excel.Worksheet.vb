Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel

''' <summary>
''' Only two worksheet members are declared, and both are reached through IDispatch by DispId.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("000208D8-0000-0000-C000-000000000046")>
Public Interface Worksheet
    ''' <summary>
    ''' The range covering the sheet's used cells.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(412)> ReadOnly Property UsedRange() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Range
    ''' <summary>
    ''' Every cell of the sheet as one Range.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(238)> ReadOnly Property Cells() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Range
End Interface

End Namespace
