' Declares an enumerable COM collection of sheets. Each sheet comes back as a late-bound IDispatch
' object, either through For Each or by index.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Namespace Microsoft.Office.Interop.Excel

<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("000208D7-0000-0000-C000-000000000046")>
Public Interface Sheets
    Inherits System.Collections.IEnumerable
    ''' <summary>
    ''' DispId -4 is the enumerator member; the custom marshaler wraps the returned IEnumVARIANT as
    ''' a .NET IEnumerator, which is what lets For Each work.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(-4)> Function GetEnumerator() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator
    ''' <summary>
    ''' Index is marshaled as a VARIANT, so either a number or a name string can be passed.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(0)> Default ReadOnly Property _Default(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)> Object

End Interface
End Namespace
