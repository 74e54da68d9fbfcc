Option Strict Off
Option Explicit On

Namespace Microsoft.Office.Interop.Excel

''' <summary>
''' Excel's application object as a COM interface, with all its members inherited from _Application.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("000208D5-0000-0000-C000-000000000046")>
Public Interface Application
    Inherits _Application
End Interface

End Namespace
