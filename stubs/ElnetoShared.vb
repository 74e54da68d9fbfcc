' Stand-in for ElnetoShared, the host's shared helper library: settings title, app data folder, log file, temp names, file-name and filter helpers, language strings.
Imports System.Text.RegularExpressions

Namespace ElnetoShared
    Public Module CYSUtil
        Public Function YSUtil_GetAppTitle() As String
            Return "MailModuleEngine"
        End Function

        ' Folder (with trailing separator) for the module's data and log; SAVEASPDF_APPDATA overrides it.
        Public Function YSUtil_GetAppDataFolder(Optional ByVal allUsers As Boolean = False) As String
            Dim dir As String = Environment.GetEnvironmentVariable("SAVEASPDF_APPDATA")
            If String.IsNullOrEmpty(dir) Then dir = IO.Path.Combine(Environment.GetFolderPath(If(allUsers, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData)), YSUtil_GetAppTitle())
            IO.Directory.CreateDirectory(dir)
            Return YSUtil_FixPath(dir)
        End Function

        Public Sub YSUtil_MsgBox(ByVal message As String, Optional ByVal buttons As Integer = 0, Optional ByVal source As String = "")
            Call New CLog().SaveMessage(YSUtil_GetAppTitle(), source, message, True)
            Console.Error.WriteLine(source & ": " & message)
        End Sub

        Public Function YSUtil_GetTempFileName(ByVal prefix As String) As String
            Dim f As String = YSUtil_GetTempFileNameGUID(prefix)
            IO.File.Create(f).Dispose()
            Return f
        End Function

        Public Function YSUtil_GetTempFileNameGUID(ByVal prefix As String) As String
            Return IO.Path.Combine(IO.Path.GetTempPath(), prefix & "_" & Guid.NewGuid().ToString("N") & ".tmp")
        End Function

        Public Function YSUtil_MakeValidFileName(ByVal name As String) As String
            Return Regex.Replace(If(name, ""), "[\\/:*?""<>|\x00-\x1f]", "_")
        End Function

        Public Function YSUtil_FixPath(ByVal path As String) As String
            If path = "" OrElse path.EndsWith("\") OrElse path.EndsWith("/") Then Return path
            Return path & IO.Path.DirectorySeparatorChar
        End Function

        Public Function YSUtil_CompareFilter(ByVal value As String, ByVal filter As String) As Boolean
            Return Regex.IsMatch(If(value, ""), If(filter, ""), RegexOptions.IgnoreCase)
        End Function

        Public Function YSUtil_GetMD5FromStringConvertToGUID(ByVal value As String) As Guid
            Using md5 = Security.Cryptography.MD5.Create()
                Return New Guid(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(value)))
            End Using
        End Function

        Public Function YSUtil_ChooseFolder_Display(ByVal hwnd As Integer, ByVal prompt As String, ByVal newFolderButton As Boolean, ByVal startFolder As String) As String
            Using d As New FolderBrowserDialog With {.Description = prompt, .ShowNewFolderButton = newFolderButton, .SelectedPath = startFolder}
                If d.ShowDialog(Control.FromHandle(New IntPtr(hwnd))) = DialogResult.OK Then Return d.SelectedPath
            End Using
            Return ""
        End Function

        Public Sub YSUtil_DestroyComObject(ByVal o As Object)
            If o IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(o) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
        End Sub

        Public Sub YSUtil_FlushMemoryOutLook(ByVal waitForFinalizers As Boolean)
            GC.Collect()
            If waitForFinalizers Then GC.WaitForPendingFinalizers()
        End Sub

        ' Reads section [section] of LanguageStrings.txt (lines id=text) beside the calling assembly.
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Public Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), ByVal section As String)
            strings = New Dictionary(Of String, String)
            Dim file = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetCallingAssembly().Location), "LanguageStrings.txt")
            Dim current As String = ""
            For Each line In IO.File.ReadAllLines(file)
                If line.StartsWith("[") Then
                    current = line.Trim("["c, "]"c, " "c)
                ElseIf current = section AndAlso line.Contains("=") Then
                    strings(line.Substring(0, line.IndexOf("="c)).Trim()) = line.Substring(line.IndexOf("="c) + 1)
                End If
            Next
        End Sub

        Public Function YSUtil_GetHelpForControl(ByVal strings As Dictionary(Of String, String), ByVal id As String) As String
            Dim s As String = ""
            If strings IsNot Nothing Then strings.TryGetValue(id, s)
            Return s
        End Function

        Public Sub YSUtil_SetTheme(ByVal f As Form)
            f.BackColor = SystemColors.Control
        End Sub

        ' Licence look-up: no licence exists here, so none is found.
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        Public Function OutlookTypeName(ByVal item As Object) As String
            Return TypeName(item)
        End Function
    End Module

    Public Class CLog
        Private Shared ReadOnly s_lock As New Object

        ' Appends "time<TAB>section<TAB>source<TAB>[ERROR ]message" to Log.txt in YSUtil_GetAppDataFolder().
        Public Sub SaveMessage(ByVal section As String, ByVal source As String, ByVal message As String, ByVal isError As Boolean)
            SyncLock s_lock
                IO.File.AppendAllText(YSUtil_GetAppDataFolder() & "Log.txt", Now.ToString("s") & vbTab & section & vbTab & source & vbTab & If(isError, "ERROR ", "") & message & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    Public Class CKeywords
        Private m_phrases As String() = {}
        Public Property KeywordListDelimiter As String = ";"

        Public Property KeywordList As String
            Get
                Return String.Join(KeywordListDelimiter, m_phrases)
            End Get
            Set(value As String)
                m_phrases = If(value, "").Split({KeywordListDelimiter}, StringSplitOptions.RemoveEmptyEntries)
            End Set
        End Property

        Public ReadOnly Property PhraseCount As Integer
            Get
                Return m_phrases.Length
            End Get
        End Property

        Public Function PhraseItem(ByVal index As Integer) As String
            Return m_phrases(index)
        End Function
    End Class

    ' Counts a mail's real attachments: those not marked Hidden (an attachment without Hidden counts).
    Public Class CRealAttachments
        Public Property Section As String
        Public Property olApp As Object

        Public Function Count(ByVal mail As Object) As Integer
            Dim atts As Object = mail.Attachments
            Dim n As Integer = 0
            For i As Integer = 1 To atts.Count
                Dim hidden As Boolean = False
                Try
                    hidden = atts.Item(i).Hidden
                Catch ex As MissingMemberException
                End Try
                If Not hidden Then n += 1
            Next
            Return n
        End Function
    End Class

    Public Class clsShared
    End Class

    Public Module Extensions
    End Module
End Namespace
