' Implements the module interface the host engine uses to identify, start and stop this add-in.
' Startup loads language strings, keeps the engine reference, stores the add-in id in settings,
' then starts DoWordStartUp on a new thread and returns at once. Shutdown cleans up a MAPI utility
' object, logs that the module is stopping and drops the engine reference. The remaining fields
' hold state for the PDF worker objects and threads numbered 0 to 10, their busy flags, a CPU
' counter, a timer and the progress form.
Option Strict Off
Option Explicit On
Imports ElnetoShared
Imports ElnetoInterfaceEngine

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements IModuleAPI

    ''' <summary>
    ''' The Key property returns this number as a string, and startup saves it under "AddInId" in
    ''' the application settings.
    ''' </summary>
    Const m_addInId As Integer = 66
    Const m_explorerButton As Integer = 1
    Const m_inspectorButton As Integer = 2
    Const m_explorerButtonPortfolio As Integer = 3

    Private WithEvents m_TimedRuleTimer As New ElnetoTimers.COutlookTimer
    ' ReSharper disable once NotAccessedField.Local
    Private m_TimedRuleTimerRunning As Boolean
    Private Const m_timerIntervalDefault As Integer = 5
    Public WithEvents _FrmProgress As frmProgress
    Private m_engine As IEngineAPI
    Private m_langStrings As Dictionary(Of String, String)
    '******************************************************
    ReadOnly _CProcessPDFBusy(11) As Boolean
    Dim _CancelConversion As Boolean
    Dim _ProcessingMultiPDFBusy As Boolean
    Dim _NextIndexToComplete As Integer
    ''' <summary>
    ''' Reads total processor time across all processors through the "_Total" instance; the first
    ''' NextValue reading of a percentage counter like this is 0.
    ''' </summary>
    ReadOnly _CPU As New PerformanceCounter("Processor", "% Processor Time", "_Total")
    Private _CProcessPDFPro0Thread, _CProcessPDFPro1Thread, _CProcessPDFPro2Thread, _CProcessPDFPro3Thread, _CProcessPDFPro4Thread As Threading.Thread
    Private _CProcessPDFPro5Thread, _CProcessPDFPro6Thread, _CProcessPDFPro7Thread, _CProcessPDFPro8Thread, _CProcessPDFPro9Thread, _CProcessPDFPro10Thread As Threading.Thread

    Private _WorkStutLock As Boolean = False
    Private _WorkStut As CProcessPDF.PassProccesStut

    Private WithEvents CProcessPDFPro0 As CProcessPDF
    Private WithEvents CProcessPDFPro1 As CProcessPDF
    Private WithEvents CProcessPDFPro2 As CProcessPDF
    Private WithEvents CProcessPDFPro3 As CProcessPDF
    Private WithEvents CProcessPDFPro4 As CProcessPDF
    Private WithEvents CProcessPDFPro5 As CProcessPDF
    Private WithEvents CProcessPDFPro6 As CProcessPDF
    Private WithEvents CProcessPDFPro7 As CProcessPDF
    Private WithEvents CProcessPDFPro8 As CProcessPDF
    Private WithEvents CProcessPDFPro9 As CProcessPDF
    Private WithEvents CProcessPDFPro10 As CProcessPDF
    Private _ProcessPDFBusy As Boolean
    '*********************************************************
    Private _ErrorText As String

#Disable Warning IDE1006 ' Naming Styles
    Private Sub Class_Terminate_Renamed()
#Enable Warning IDE1006 ' Naming Styles
        ' The null-conditional call avoids an error when the timer has already been released.
        m_TimedRuleTimer?.StopTimer()
        m_TimedRuleTimer = Nothing
        m_engine = Nothing
    End Sub

    Private ReadOnly Property KeyIModuleAPI() As String Implements IModuleAPI.Key
        Get
            Return CStr(m_addInId)
        End Get
    End Property
    Private ReadOnly Property RegistryNameIModuleAPI() As String Implements IModuleAPI.RegistryName
        Get
            Return m_section
        End Get
    End Property
    Private ReadOnly Property FriendlyNameIModuleAPI() As String Implements IModuleAPI.FriendlyName
        Get
            Return m_friendlyName
        End Get
    End Property
    Private ReadOnly Property User() As String Implements IModuleAPI.User
        Get
            Return CYSUtil.YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    Private ReadOnly Property VersionIModuleAPI() As String Implements IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString()
        End Get
    End Property

    Private Function YSStartupIModuleAPI(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        ' On any error, control jumps to errHandler, shows a message box and then falls off the
        ' end, so the function returns 0 just as it does on success.
        On Error GoTo errHandler
        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, m_section)
        ' Only the first engine passed in is kept; a later startup call with a different engine
        ' leaves the stored reference unchanged.
        If m_engine Is Nothing Then
            m_engine = DirectCast(Engine, IEngineAPI)
        End If
        SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AddInId", CStr(m_addInId))
        ' A Thread is foreground by default, so this work can keep the process alive until it
        ' finishes even though startup has already returned.
        Dim t As New Threading.Thread(AddressOf DoWordStartUp)
        t.Start()
        Return 0
errHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "SaveAsPDFPro.Startup")
        Err.Clear()
    End Function
    Private Function YSShutdownIModuleAPI() As Integer Implements IModuleAPI.YSShutdown
        On Error GoTo errHandler
        ' Late-bound creation by ProgID; Option Strict Off lets the Object result be assigned to
        ' the typed variable without a cast.
        Dim oMAPIUtils As Redemption.MAPIUtils = CreateObject("SSOutlook.SSMAPIUtils")
        oMAPIUtils.Cleanup()
        oMAPIUtils = Nothing
        Dim clog As New CLog()
        clog.SaveMessage(m_section, "Shutdown", "SaveAsPDFPro is stopping", False)
        clog = Nothing
        m_engine = Nothing

        ' Both this exit and the error path return the Integer default of 0.
        Exit Function
errHandler:
        CYSUtil.YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.YSShutdown")
        Exit Function
    End Function


End Class
End Namespace
