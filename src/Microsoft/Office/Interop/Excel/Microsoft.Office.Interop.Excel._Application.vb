' Declares the COM application object. It gives access to the workbook collection, a string
' default member, and Quit. It also has switches for alerts, interactivity, visibility, taskbar
' windows, link-update prompts and the startup dialog.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Namespace Microsoft.Office.Interop.Excel

''' <summary>
''' DefaultMember marks _Default as the default for .NET reflection. This matches DispId 0, the COM
''' default member, which returns a BSTR string.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Reflection.DefaultMember("_Default"), System.Runtime.InteropServices.Guid("000208D5-0000-0000-C000-000000000046")>
Public Interface _Application
    <System.Runtime.InteropServices.DispId(572)> ReadOnly Property Workbooks() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Workbooks
    <System.Runtime.InteropServices.DispId(992)> Property AskToUpdateLinks() As Boolean
    <System.Runtime.InteropServices.DispId(0)> ReadOnly Property _Default() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> String
    <System.Runtime.InteropServices.DispId(343)> Property DisplayAlerts() As Boolean
    <System.Runtime.InteropServices.DispId(361)> Property Interactive() As Boolean
    <System.Runtime.InteropServices.DispId(302)> Sub Quit()
    <System.Runtime.InteropServices.DispId(558)> Property Visible() As Boolean
    <System.Runtime.InteropServices.DispId(1807)> Property ShowWindowsInTaskbar() As Boolean
    <System.Runtime.InteropServices.DispId(1960)> Property ShowStartupDialog() As Boolean
End Interface

End Namespace
