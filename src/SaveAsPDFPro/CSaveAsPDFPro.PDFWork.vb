' Runs email-to-PDF conversions on worker threads and routes their progress back to the progress
' form. Some other code fills the shared _WorkStut; each DoPDFWork_N copies it into the
' ProcessInfo of its own processor object, clears _WorkStutLock, runs ProcessToPDF, then clears
' its slot in _CProcessPDFBusy. Workers 1 to 10 share the ordering position _NextIndexToComplete
' through UpdateCurrentIndex, while worker 0 runs with ordering and events turned off. Processor
' events are passed through Invoke to UpdateFileName and UpdateFileCount, which update the form
' and the global success and error totals. PreparePDFFileName builds the output name from the
' subject or from a rename rule.
Imports ElnetoShared.CYSUtil
Imports SaveAsPDFPro.SaveAsPDFShared

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements ElnetoInterfaceEngine.IModuleAPI


    ''' <summary>
    ''' Restarts worker 9: if an earlier thread is still running it is aborted and dropped, then a
    ''' new thread is started on DoPDFWork_9. Only a failure to create or start the new thread
    ''' returns False. True means the thread started, not that the conversion finished.
    ''' </summary>
    Private Function ProcessPDFFile9() As Boolean
        Try
            ' IsAlive guards Abort, so only a thread that is still running is aborted; a finished
            ' or never-created thread is simply released.
            If (_CProcessPDFPro9Thread IsNot Nothing) AndAlso (_CProcessPDFPro9Thread.IsAlive) Then
                _CProcessPDFPro9Thread.Abort()
            End If
            _CProcessPDFPro9Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.ProcessPDFFile9")
        End Try

        ' This is a separate Try, so an error while aborting is shown but does not stop the new
        ' thread from starting.
        Try
            _CProcessPDFPro9Thread = New System.Threading.Thread(AddressOf DoPDFWork_9)
            _CProcessPDFPro9Thread.Start()
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.ProcessPDFFile9")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same sequence as ProcessPDFFile9, for worker 10 and DoPDFWork_10.
    ''' </summary>
    Private Function ProcessPDFFile10() As Boolean
        Try
            If (_CProcessPDFPro10Thread IsNot Nothing) AndAlso (_CProcessPDFPro10Thread.IsAlive) Then
                _CProcessPDFPro10Thread.Abort()
            End If
            _CProcessPDFPro10Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.ProcessPDFFile10")
        End Try

        Try
            _CProcessPDFPro10Thread = New System.Threading.Thread(AddressOf DoPDFWork_10)
            _CProcessPDFPro10Thread.Start()
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.ProcessPDFFile10")
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Worker 0 runs unordered. Its index and NextIndexToComplete are fixed at 0, CompleteInOrder
    ''' is False and PDFEvents is False, so it neither waits on nor moves the shared ordering
    ''' position. Unlike workers 1 to 10, it stores the processor's ErrorText in _ErrorText
    ''' afterwards instead of calling UpdateCurrentIndex.
    ''' </summary>
    Private Sub DoPDFWork_0()
        Try
            With CProcessPDFPro0
                .ProcessInfo.ProcessNumber = 0
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = 0
                .ProcessInfo.CompleteInOrder = False
                .ProcessInfo.NextIndexToComplete = 0
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = False
                ' _WorkStutLock is cleared only after the last read of _WorkStut. Code that waits
                ' for this flag before refilling _WorkStut therefore cannot overwrite fields this
                ' worker has not yet copied.
                _WorkStutLock = False
                .ProcessToPDF()
                ' ErrorText is read only after ProcessToPDF returns normally; if ProcessToPDF
                ' throws, _ErrorText keeps its previous value.
                _ErrorText = .ProcessInfo.ErrorText
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_0")
        End Try
        ' This line sits outside the Try, so the busy slot is released whether ProcessToPDF
        ' succeeded or threw; otherwise slot 0 would stay marked busy.
        _CProcessPDFBusy(0) = False
    End Sub

    ''' <summary>
    ''' Ordered worker. It takes its item index and CompleteInOrder from _WorkStut and starts from
    ''' the current shared _NextIndexToComplete. After ProcessToPDF it passes the index that
    ''' ProcessInfo then holds to UpdateCurrentIndex, which moves the ordering position for every
    ''' processor. DoPDFWork_2 to DoPDFWork_10 repeat this with only the processor object and slot
    ''' number changed.
    ''' </summary>
    Private Sub DoPDFWork_1()
        Try
            With CProcessPDFPro1
                .ProcessInfo.ProcessNumber = 1
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                ' This value comes from the field rather than from _WorkStut, so the worker starts
                ' with the latest position published by UpdateCurrentIndex.
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                ' Every ordered worker sets PDFEvents to True; only worker 0 sets it to False.
                .ProcessInfo.PDFEvents = True
                ' As in worker 0, the lock is cleared after the final read of _WorkStut and before
                ' the long-running ProcessToPDF call.
                _WorkStutLock = False
                .ProcessToPDF()
                ' This runs only if ProcessToPDF returned without throwing; an exception skips the
                ' update and goes straight to the message box.
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_1")
        End Try
        ' The slot is released after UpdateCurrentIndex, so by the time slot 1 reads as free, the
        ' new ordering position is already published.
        _CProcessPDFBusy(1) = False
    End Sub

    Private Sub DoPDFWork_2()
        Try
            ' The Handles clauses below require CProcessPDFPro2 to be a WithEvents variable, and
            ' in VB _CProcessPDFPro2 is the field behind it. The settings therefore land on the
            ' same object whose events are handled.
            With _CProcessPDFPro2
                .ProcessInfo.ProcessNumber = 2
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_2")
        End Try
        _CProcessPDFBusy(2) = False
    End Sub

    Private Sub DoPDFWork_3()
        Try
            With _CProcessPDFPro3
                .ProcessInfo.ProcessNumber = 3
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_3")
        End Try
        _CProcessPDFBusy(3) = False
    End Sub

    Private Sub DoPDFWork_4()
        Try
            With _CProcessPDFPro4
                .ProcessInfo.ProcessNumber = 4
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_4")
        End Try
        _CProcessPDFBusy(4) = False
    End Sub

    Private Sub DoPDFWork_5()
        Try
            ' For workers 5 and above, UpdateCurrentIndex pushes new positions into these
            ' processors only when m_ProcessorCount is above 4.
            With _CProcessPDFPro5
                .ProcessInfo.ProcessNumber = 5
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_5")
        End Try
        _CProcessPDFBusy(5) = False
    End Sub

    Private Sub DoPDFWork_6()
        Try
            With _CProcessPDFPro6
                .ProcessInfo.ProcessNumber = 6
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_6")
        End Try
        _CProcessPDFBusy(6) = False
    End Sub

    Private Sub DoPDFWork_7()
        Try
            With _CProcessPDFPro7
                .ProcessInfo.ProcessNumber = 7
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_7")
        End Try
        _CProcessPDFBusy(7) = False
    End Sub

    Private Sub DoPDFWork_8()
        Try
            With _CProcessPDFPro8
                .ProcessInfo.ProcessNumber = 8
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_8")
        End Try
        _CProcessPDFBusy(8) = False
    End Sub

    Private Sub DoPDFWork_9()
        Try
            ' This body runs on the thread that ProcessPDFFile9 creates.
            With _CProcessPDFPro9
                .ProcessInfo.ProcessNumber = 9
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_9")
        End Try
        _CProcessPDFBusy(9) = False
    End Sub

    Private Sub DoPDFWork_10()
        Try
            ' This body runs on the thread that ProcessPDFFile10 creates.
            With _CProcessPDFPro10
                .ProcessInfo.ProcessNumber = 10
                .ProcessInfo.Rule = _WorkStut.Rule
                .ProcessInfo.SavedFileName = _WorkStut.SavedFileName
                .ProcessInfo.Engine = _WorkStut.Engine
                .ProcessInfo.RdoSession = _WorkStut.RdoSession
                .ProcessInfo.RDOMail = _WorkStut.RDOMail
                .ProcessInfo.index = _WorkStut.index
                .ProcessInfo.CompleteInOrder = _WorkStut.CompleteInOrder
                .ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                .ProcessInfo.BatesNumber = _WorkStut.BatesNumber
                .ProcessInfo.AttchmentBates = _WorkStut.AttchmentBates
                .ProcessInfo.PDFEvents = True
                _WorkStutLock = False
                .ProcessToPDF()
                UpdateCurrentIndex(.ProcessInfo.index)
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.DoPDFWork_10")
        End Try
        _CProcessPDFBusy(10) = False
    End Sub


    ''' <summary>
    ''' Publishes a finished worker's position. The new _NextIndexToComplete is one less than the
    ''' index passed in, and it is written both to the field and into each processor's ProcessInfo,
    ''' so processors already running see it. For example, a worker ending with index 7 sets the
    ''' position to 6 everywhere. Processors 5 to 10 are updated only when m_ProcessorCount is above
    ''' 4, and processor 0 never is. Returns False only if a write throws; the callers here ignore
    ''' the result.
    ''' </summary>
    Private Function UpdateCurrentIndex(ByVal index As Integer) As Boolean
        Try
            _NextIndexToComplete = index - 1
            _CProcessPDFPro1.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
            _CProcessPDFPro2.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
            _CProcessPDFPro3.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
            _CProcessPDFPro4.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
            If (SaveAsPDFShared.GlobalShared.m_ProcessorCount > 4) Then
                _CProcessPDFPro5.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                _CProcessPDFPro6.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                _CProcessPDFPro7.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                _CProcessPDFPro8.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                _CProcessPDFPro9.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
                _CProcessPDFPro10.ProcessInfo.NextIndexToComplete = _NextIndexToComplete
            End If
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "SaveAsPDFPro.UpdateCurrentIndex")
            ' If one write throws, the processors after it in the list keep their older position
            ' while the field already holds the new one.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the PDF file name for one email. The trimmed subject, or a placeholder when the
    ''' subject is empty, is passed through YSUtil_MakeValidFileName. When the rule asks for
    ''' renaming, GlobalShared.RenameIt receives the email, the settings and the first attachment's
    ''' file name (empty if there is none), and its result replaces the subject name. An empty
    ''' result from RenameIt falls back to the subject name. The returned name is trimmed.
    ''' </summary>
    Function PreparePDFFileName(ByVal myRDOEmail As Redemption.RDOMail, ByVal TempStut As CProcessPDF.PassProccesStut) As String
        ' Any runtime error jumps to L0. lineno records the last step reached, so the message
        ' shows where processing stopped; for example, 108 means the failure happened while
        ' reading attachments or inside RenameIt.
        On Error GoTo L0
        Dim lineno As Integer = 10
        Dim Subject As String = Trim(myRDOEmail.Subject)
        ' A subject made only of spaces also trims to an empty string, so "   " becomes "[no email
        ' subject]" before being made a valid file name.
        If Subject = "" Then Subject = "[no email subject]"
        lineno = 102
        Dim SavedFileName = YSUtil_MakeValidFileName(Subject)
        lineno = 104
        If TempStut.Rule.PDFFileOptionsRenameWanted = True Then
            lineno = 108
            Dim AttachName As String = String.Empty
            Dim atts As Redemption.RDOAttachments = myRDOEmail.Attachments
            If atts IsNot Nothing Then
                If atts.Count > 0 Then
                    ' RDO collections are indexed from 1, so Item(1) is the first attachment. Only
                    ' that one name is passed to RenameIt, even when there are several
                    ' attachments.
                    AttachName = atts.Item(1).FileName
                End If
            End If
            ' This replaces the subject-based name computed above; the rename rule decides the
            ' whole name.
            SavedFileName = GlobalShared.RenameIt(myRDOEmail, TempStut, AttachName)
            If SavedFileName = "" Then
                lineno = 110
                SavedFileName = YSUtil_MakeValidFileName(Subject)
            End If

        End If
        lineno = 120
        ' Trim also removes any leading or trailing spaces left by RenameIt or by the file-name
        ' helper.
        Return SavedFileName.Trim
' This label is reached only through On Error; the normal path returns before it.
L0:
        YSUtil_MsgBox("Error occurred at line " & lineno & ". Reason: " & Err.Description, , "SaveAsPDFPro.PreparePDFFileName")
        ' Inside its own body, the function name is the implicit return variable, not a recursive
        ' call. Nothing assigns it here, so after an error the caller receives Nothing instead of
        ' a name.
        Return PreparePDFFileName
    End Function

    ''' <summary>
    ''' Handles the progress form's cancel event. It records the request in _CancelConversion and
    ''' changes the label, but it does not stop any thread itself. DoEvents pumps pending window
    ''' messages so the new text paints at once.
    ''' </summary>
    Private Sub FrmProgress_CancelConversion() Handles _FrmProgress.CancelConversion
        _CancelConversion = True
        _FrmProgress.lblEmailAddress.Text = "Shutting down conversion"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The ProgressName handlers call this through Invoke, so it runs on the form's thread and can
    ''' write the label directly.
    ''' </summary>
    Public Sub UpdateFileName(ByVal FileName As String)
        _FrmProgress.lblEmailAddress.Text = FileName
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A count of 1 means a success: the global success total goes up and becomes the progress bar
    ''' value. Any other value, including 0 or 2, is counted as an error and leaves the bar
    ''' unchanged. Setting Value above ProgressBar1.Maximum throws, so Maximum must cover the number
    ''' of successes. Because the handlers below call this through Invoke, their updates to the
    ''' totals run one at a time on the form's thread.
    ''' </summary>
    Public Sub UpdateFileCount(ByVal Count As Integer)
        If Count = 1 Then
            GlobalShared._TotalPDFCount += 1
            _FrmProgress.ProgressBar1.Value = GlobalShared._TotalPDFCount
        Else
            GlobalShared._TotalPDFErrorCount += 1
        End If
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Control.Invoke runs UpdateFileName on the thread that owns _FrmProgress and blocks the
    ''' raising thread until it returns, so the label is never touched from that thread. args(0)
    ''' declares a one-element array that carries the file name as the single parameter. The
    ''' handlers for processors 2 to 10 do the same.
    ''' </summary>
    Private Sub CProcessPDFPro1_Progress(ByVal Filename As String) Handles CProcessPDFPro1.ProgressName
        Dim args(0) As Object
        args(0) = Filename

        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro2_Progress(ByVal Filename As String) Handles CProcessPDFPro2.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro3_Progress(ByVal Filename As String) Handles CProcessPDFPro3.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro4_Progress(ByVal Filename As String) Handles CProcessPDFPro4.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro5_Progress(ByVal Filename As String) Handles CProcessPDFPro5.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro6_Progress(ByVal Filename As String) Handles CProcessPDFPro6.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro7_Progress(ByVal Filename As String) Handles CProcessPDFPro7.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro8_Progress(ByVal Filename As String) Handles CProcessPDFPro8.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro9_Progress(ByVal Filename As String) Handles CProcessPDFPro9.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub

    Private Sub CProcessPDFPro10_Progress(ByVal Filename As String) Handles CProcessPDFPro10.ProgressName
        Dim args(0) As Object
        args(0) = Filename
        _FrmProgress.Invoke(New DoFileUpdate(AddressOf UpdateFileName), args)
    End Sub
    ''' <summary>
    ''' Counts follow the same pattern: the integer reaches UpdateFileCount through Invoke, so these
    ''' handlers change the GlobalShared totals and the progress bar on the form's thread. The
    ''' handlers that follow differ only in which processor they listen to.
    ''' </summary>
    Private Sub CProcessPDFPro1_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro1.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    Private Sub CProcessPDFPro2_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro2.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    Private Sub CProcessPDFPro3_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro3.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    Private Sub CProcessPDFPro4_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro4.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    Private Sub CProcessPDFPro5_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro5.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    Private Sub CProcessPDFPro6_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro6.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    Private Sub CProcessPDFPro7_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro7.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    Private Sub CProcessPDFPro8_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro8.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub

    ''' <summary>
    ''' Like the handlers above, once UpdateFileCount runs, a value of 1 from processor 9 counts as
    ''' a success and any other value counts as an error.
    ''' </summary>
    Private Sub CProcessPDFPro9_ProgressCount(ByVal FileCount As Integer) Handles CProcessPDFPro9.ProgressCount
        Dim args(0) As Object
        args(0) = FileCount
        _FrmProgress.Invoke(New DoFileCountUpdate(AddressOf UpdateFileCount), args)
    End Sub
End Class
End Namespace
