' Turns the current Outlook item into a Redemption message and runs a pool of PDF conversion slots
' on worker threads. The fetch decrypts signed or encrypted items, and falls back to an EntryID
' lookup and then a Drafts subject search. Slots are tracked by the shared _CProcessPDFBusy flags,
' indexed 1 to 10. InitCProcessPDF creates the processors, DoPDFQue waits for CPU headroom and
' claims the first idle slot, and each ProcessPDFFileN starts that slot's worker thread.
' WaitAndDisposeCProcessPDF waits for all flags to clear before DisposeCProcessPDF releases the
' processors; creation, dispatch and disposal all use the same m_ProcessorCount > 4 test. Errors
' caught here are shown in message boxes rather than thrown to the caller.
#Region "Options"
Option Explicit On
#End Region

#Region "Imports"
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoShared.clsShared
Imports Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports ElnetoInterfaceEngine
Imports System.Windows.Forms
Imports System.Threading
Imports System.Net.Mail

Imports Gnostice.Documents
Imports Gnostice.PDFOne
Imports InfoBox
Imports System.CodeDom
Imports sd = System.Drawing
Imports Microsoft.Office.Interop
Imports RecurrenceGenerator
Imports SaveAsPDFPro.SaveAsPDFShared
Imports SaveAsPDFPro.SaveAsPDFShared.GlobalShared
Imports Redemption
#End Region

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements IModuleAPI

    'The call starts here
    'here we should fetch the Redemption object then process it
    Private Function FetchRDOMail(ByVal olItem As Object) As Redemption.RDOMail
        ' An error before the Resume Next section jumps to L0, which reports oStage, so the stage
        ' numbers 2 to 22 show how far the method got. Between On Error Resume Next and the later
        ' On Error GoTo L0, a failing statement is skipped instead of reported.
        On Error GoTo L0

        'olItem is the current Outlook item
        FetchRDOMail = Nothing
        ' Stays Nothing when the message class is not allowed, so callers get Nothing both for
        ' skipped items and for failed fetches.
        Dim myRMItem As Redemption.RDOMail = Nothing
        Dim doesClassHaveforms As Boolean
        Dim myCurrentOutlookVersion As String
        Dim oStage As Integer = 2

        Dim retIsItSignedOrEncrypted As Boolean
        Dim id As String

        oStage = 4
        WriteToLog("ProcessItem", "Entering with subject '" & olItem.Subject & "' and type '" & TypeName(olItem) & "'")

        oStage = 6
        ' Only items whose message class MyAllowedMessageClass accepts are fetched; any other item
        ' falls straight to the final Return with myRMItem still Nothing.
        doesClassHaveforms = MyAllowedMessageClass(olItem.MessageClass)
        If (doesClassHaveforms) Then
            oStage = 8
            Dim saveOK As Boolean

            saveOK = True

            myCurrentOutlookVersion = m_engine.olApp.Version
            ' When the Outlook version string begins with "15", meeting items are not saved before
            ' the fetch; every other item type still is.
            If (myCurrentOutlookVersion.StartsWith("15")) Then
                If OutlookTypeName(olItem) = "MeetingItem" Then
                    saveOK = False
                    WriteToLog("ProcessItem", "Save declined for " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
                End If
            End If

            ''if already saved, don't save it again.  It should just be faster
            If olItem.Saved Then
                saveOK = False 'dont save it
            End If

            oStage = 10
            ''save the m
            On Error Resume Next
            ' Save runs only when the item has unsaved changes and was not declined above; if Save
            ' fails, Resume Next moves on and the fetch still goes ahead.
            If saveOK = True Then
                olItem.Save() 'save message body
                WriteToLog("ProcessItem", "Calling Save on " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
            End If

            oStage = 12
            '' Check if the item is encrypted or signed
            retIsItSignedOrEncrypted = IsItSignedOrEncrypted(olItem)
            '' The item could be encrypted or signed, get the outlook object inside the enveloped encrypted or signed message
            myRMItem = m_rdoSession.GetRDOObjectFromOutlookObject(olItem, retIsItSignedOrEncrypted)
            ' For a signed or encrypted item, the object from GetRDOObjectFromOutlookObject is
            ' cast to RDOEncryptedMessage and replaced by its decrypted message. If
            ' GetDecryptedMessage fails, the assignment does not happen and myRMItem stays
            ' Nothing.
            If retIsItSignedOrEncrypted = True Then
                ' Get the encrypted message
                oStage = 14
                Dim encryptedMessage As Redemption.RDOEncryptedMessage = CType(myRMItem, Redemption.RDOEncryptedMessage)
                '' Get the decrypted message
                myRMItem = Nothing
                oStage = 16
                myRMItem = encryptedMessage.GetDecryptedMessage()
            End If

            oStage = 18
            Call WriteToLog("FetchRDOMail", "Number of RDO attachments: " & myRMItem.Attachments.Count)

            Call WriteToLog("FetchRDOMail", "Number of Outlook attachments: " & olItem.Attachments.Count)
            ' A mismatch between the two counts, for example 2 attachments in Outlook against 0
            ' through Redemption, discards the Redemption object so it is fetched again below. The
            ' refetched item's count is only logged, not compared again.
            If olItem.Attachments.Count <> myRMItem.Attachments.Count Then
                myRMItem = Nothing
            End If

            oStage = 20
            ' The fallback order is GetMessageFromID on the Outlook EntryID first, then the Drafts
            ' item with the same subject. If both give Nothing the user sees an error box and
            ' Nothing is returned.
            If myRMItem Is Nothing Then
                id = olItem.EntryID

                '' We should be able to get the message with the standard retrieval call, the appointment item is causing an issue here
                myRMItem = m_rdoSession.GetMessageFromID(id)
                If myRMItem Is Nothing Then
                    '' If it is still not found, let's look in the drafts
                    oStage = 22

                    myRMItem = FindInDrafts(m_rdoSession, olItem.Subject)
                End If

                ' Clears any error left in Err by statements skipped under Resume Next.
                Err.Clear()
                If myRMItem Is Nothing Then
                    YSUtil_MsgBox("Error occurred: Failed to obtain item.", 0, "")
                    Return Nothing
                End If

                Call WriteToLog("FetchRDOMail", "Redo Number of RDO attachments: " & myRMItem.Attachments.Count)
            End If
            ' Restores the L0 handler. The Return that follows skips the label, so L0 runs only
            ' when an error jumps to it.
            On Error GoTo L0
        End If
        Return myRMItem

L0:
        YSUtil_MsgBox("Error occurred at line " & oStage, 0, "SaveAsPDFPro.FetchRDOMail")
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches the default Drafts folder from the highest index down to 1 and returns the first
    ''' item whose subject equals subjectToLookFor. When several drafts share a subject, the one
    ''' with the highest index wins. An empty folder skips the loop and returns Nothing, as does no
    ''' match. Any error shows a message box and also returns Nothing, because the result was set to
    ''' Nothing first.
    ''' </summary>
    Private Function FindInDrafts(ByRef myRDOSession As RDOSession, ByRef subjectToLookFor As String) As RDOMail
        On Error GoTo L0

        FindInDrafts = Nothing
        Dim rdoCurrentFolder As RDOFolder
        Dim rdoCurrentItems As RDOItems
        Dim rdoCurrentItem As RDOMail = Nothing
        Dim bFound As Boolean
        Dim i As Integer
        rdoCurrentFolder = myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
        rdoCurrentItems = rdoCurrentFolder.Items
        For i = rdoCurrentItems.Count To 1 Step -1
            rdoCurrentItem = rdoCurrentFolder.Items.Item(i)
            If rdoCurrentItem.Subject = subjectToLookFor Then
                bFound = True
                Exit For
            End If
            ' Cleared on each miss, so after the loop rdoCurrentItem holds an item only when
            ' bFound is True.
            rdoCurrentItem = Nothing
        Next

        If bFound = True Then
            FindInDrafts = rdoCurrentItem
        End If

        ' The COM references are dropped on the success path here and on the error path at L0.
        rdoCurrentItem = Nothing
        rdoCurrentItems = Nothing
        rdoCurrentFolder = Nothing
        Exit Function

L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "SaveAsPDFPro.FindInDrafts")
        rdoCurrentItem = Nothing
        rdoCurrentItems = Nothing
        rdoCurrentFolder = Nothing
        Exit Function
    End Function

#Region "CPU Watcher"
    ''' <summary>
    ''' Reads the next sample from the given counter and converts it with CInt, which rounds. A
    ''' newly created rate counter returns 0 on its first NextValue. On failure the error is shown
    ''' and 0 is returned, which DoPDFQue reads as low load and stops waiting.
    ''' </summary>
    Public Function GetCPUPercent(ByVal cpu As PerformanceCounter) As Integer
        Try
            Return CInt(cpu.NextValue)
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.GetCPUPercent")
            Return 0
        End Try
    End Function
#End Region

#Region "Background Processing"
    ''' <summary>
    ''' Resets the run totals, then creates processors for slots 1 to 4, plus 5 to 10 when
    ''' m_ProcessorCount is above 4, giving either 4 or 10 processors. Returns False only when a
    ''' constructor throws; processors created before the failure stay assigned.
    ''' </summary>
    Private Function InitCProcessPDF() As Boolean
        Try
            '' Reset the counters
            _TotalPDFCount = 0
            _TotalPDFErrorCount = 0

            '' Create all CProcessPDF classes
            CProcessPDFPro1 = New CProcessPDF
            _CProcessPDFPro2 = New CProcessPDF
            _CProcessPDFPro3 = New CProcessPDF
            _CProcessPDFPro4 = New CProcessPDF

            If (m_ProcessorCount > 4) Then
                ''- Create 6 more CProcessPDF classes here
                _CProcessPDFPro5 = New CProcessPDF
                _CProcessPDFPro6 = New CProcessPDF
                _CProcessPDFPro7 = New CProcessPDF
                _CProcessPDFPro8 = New CProcessPDF
                _CProcessPDFPro9 = New CProcessPDF
                _CProcessPDFPro10 = New CProcessPDF
            End If
            Return True

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.InitCProcessPDF")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same m_ProcessorCount test as InitCProcessPDF, so the count must not change between
    ''' the two calls. Otherwise slots 5 to 10 are disposed without having been created, or are left
    ''' undisposed. An exception stops the remaining Dispose calls, and because the catch has no
    ''' Return the function yields the default False.
    ''' </summary>
    Private Function DisposeCProcessPDF() As Boolean
        Try
            '' Dispose all CProcessPDF classes
            CProcessPDFPro1.Dispose()
            _CProcessPDFPro2.Dispose()
            _CProcessPDFPro3.Dispose()
            _CProcessPDFPro4.Dispose()

            If (m_ProcessorCount > 4) Then
                ''- Dispose 6 more CProcessPDF classes here
                _CProcessPDFPro5.Dispose()
                _CProcessPDFPro6.Dispose()
                _CProcessPDFPro7.Dispose()
                _CProcessPDFPro8.Dispose()
                _CProcessPDFPro9.Dispose()
                _CProcessPDFPro10.Dispose()
            End If
            Return True

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.DisposeCProcessPDF")
        End Try
    End Function

    ''' <summary>
    ''' Waits until conversion slots 1 to 10 are all idle, keeping messages pumping, then releases
    ''' the processors. A run that stops early uses it to end like a finished one.
    ''' </summary>
    Private Sub WaitAndDisposeCProcessPDF()
        ' Checks all ten flags whatever m_ProcessorCount is, polling every 100 ms with DoEvents so
        ' the calling thread keeps handling messages. Nothing here resets a flag, so the loop ends
        ' only after each one has been cleared elsewhere.
        While _CProcessPDFBusy(1) Or _CProcessPDFBusy(2) Or _CProcessPDFBusy(3) Or _CProcessPDFBusy(4) Or _CProcessPDFBusy(5) Or _CProcessPDFBusy(6) Or _CProcessPDFBusy(7) Or _CProcessPDFBusy(8) Or _CProcessPDFBusy(9) Or _CProcessPDFBusy(10)
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)
        End While
        DisposeCProcessPDF()
    End Sub

    ''' <summary>
    ''' Blocks the caller until one conversion slot is claimed and its worker thread started, then
    ''' returns True.
    ''' </summary>
    Public Function DoPDFQue() As Boolean
        ' Do this so that the cpu doesn't die
        Dim ok As Boolean
        ' While the counter reads above 80 percent, the method pumps messages and samples again
        ' every 50 ms; a reading of exactly 80 lets it proceed.
        Dim cpuPercent As Integer = GetCPUPercent(_CPU)
        While cpuPercent > 80
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(50)
            cpuPercent = GetCPUPercent(_CPU)
        End While

        ok = False
        ' The loop runs until a slot is claimed, and each Return True inside it is the way out.
        While ok = False
            ' find a free processor
            If Not _CProcessPDFBusy(1) Then
                _CProcessPDFBusy(1) = True
                ProcessPDFFile1()
                Return True
            End If
            If Not _CProcessPDFBusy(2) Then
                _CProcessPDFBusy(2) = True
                ProcessPDFFile2()
                Return True
            End If
            If Not _CProcessPDFBusy(3) Then
                _CProcessPDFBusy(3) = True
                ProcessPDFFile3()
                Return True
            End If
            If Not _CProcessPDFBusy(4) Then
                _CProcessPDFBusy(4) = True
                ProcessPDFFile4()
                Return True
            End If

            ' Slots 5 to 10 are tried only when m_ProcessorCount is above 4, which matches the
            ' processors InitCProcessPDF created. With 4 or fewer, the pool stays at four slots.
            If m_ProcessorCount > 4 Then
                If Not _CProcessPDFBusy(5) Then
                    _CProcessPDFBusy(5) = True
                    ProcessPDFFile5()
                    Return True
                End If
                If Not _CProcessPDFBusy(6) Then
                    _CProcessPDFBusy(6) = True
                    ProcessPDFFile6()
                    Return True
                End If
                If Not _CProcessPDFBusy(7) Then
                    _CProcessPDFBusy(7) = True
                    ProcessPDFFile7()
                    Return True
                End If
                If Not _CProcessPDFBusy(8) Then
                    _CProcessPDFBusy(8) = True
                    ProcessPDFFile8()
                    Return True
                End If
                If Not _CProcessPDFBusy(9) Then
                    _CProcessPDFBusy(9) = True
                    ProcessPDFFile9()
                    Return True
                End If
                If Not _CProcessPDFBusy(10) Then
                    _CProcessPDFBusy(10) = True
                    ProcessPDFFile10()
                    Return True
                End If
            End If

            ' Every usable slot is busy: pump messages, wait 100 ms and scan again from slot 1.
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        End While

        Return False
    End Function

    Private Function ProcessPDFFile0() As Boolean
        Try
            If (_CProcessPDFPro0Thread IsNot Nothing) Then
                If _CProcessPDFPro0Thread.IsAlive Then
                    _CProcessPDFPro0Thread.Abort()
                End If
            End If
            _CProcessPDFPro0Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile0")
        End Try

        Try
            _CProcessPDFPro0Thread = New Thread(AddressOf DoPDFWork_0)
            _CProcessPDFPro0Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile0")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Starts a fresh worker thread running DoPDFWork_1 for slot 1. A thread still alive from an
    ''' earlier dispatch is aborted first, which raises ThreadAbortException inside it. The abort
    ''' and the start sit in separate Try blocks, so a failed abort still lets the new thread start.
    ''' This method returns True even when the start fails.
    ''' </summary>
    Private Function ProcessPDFFile1() As Boolean
        Try
            If (_CProcessPDFPro1Thread IsNot Nothing) Then
                If _CProcessPDFPro1Thread.IsAlive Then
                    _CProcessPDFPro1Thread.Abort()
                End If
            End If
            _CProcessPDFPro1Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile1")
        End Try

        Try
            ' A new Thread is a foreground thread by default, so while it runs it keeps the
            ' process alive.
            _CProcessPDFPro1Thread = New Thread(AddressOf DoPDFWork_1)
            _CProcessPDFPro1Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile1")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same steps as ProcessPDFFile1 for slot 2 with DoPDFWork_2, but it returns False when the new
    ''' thread cannot be created or started.
    ''' </summary>
    Private Function ProcessPDFFile2() As Boolean
        Try
            If (_CProcessPDFPro2Thread IsNot Nothing) Then
                If _CProcessPDFPro2Thread.IsAlive Then
                    _CProcessPDFPro2Thread.Abort()
                End If
            End If
            _CProcessPDFPro2Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile2")
        End Try

        Try
            _CProcessPDFPro2Thread = New Thread(AddressOf DoPDFWork_2)
            _CProcessPDFPro2Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile2")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Slot 3 counterpart of ProcessPDFFile2: aborts any live earlier thread, starts DoPDFWork_3,
    ''' and returns False if the start fails.
    ''' </summary>
    Private Function ProcessPDFFile3() As Boolean
        Try
            If (_CProcessPDFPro3Thread IsNot Nothing) Then
                If _CProcessPDFPro3Thread.IsAlive Then
                    _CProcessPDFPro3Thread.Abort()
                End If
            End If
            _CProcessPDFPro3Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile3")
        End Try

        Try
            _CProcessPDFPro3Thread = New Thread(AddressOf DoPDFWork_3)
            _CProcessPDFPro3Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile3")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Slot 4 counterpart, the last slot DoPDFQue can reach when m_ProcessorCount is 4 or less.
    ''' </summary>
    Private Function ProcessPDFFile4() As Boolean
        Try
            If (_CProcessPDFPro4Thread IsNot Nothing) Then
                If _CProcessPDFPro4Thread.IsAlive Then
                    _CProcessPDFPro4Thread.Abort()
                End If
            End If
            _CProcessPDFPro4Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile4")
        End Try

        Try
            _CProcessPDFPro4Thread = New Thread(AddressOf DoPDFWork_4)
            _CProcessPDFPro4Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile4")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' DoPDFQue calls this only when m_ProcessorCount is above 4. Otherwise it works like
    ''' ProcessPDFFile2, using DoPDFWork_5 and _CProcessPDFPro5Thread.
    ''' </summary>
    Private Function ProcessPDFFile5() As Boolean
        Try
            If (_CProcessPDFPro5Thread IsNot Nothing) Then
                If _CProcessPDFPro5Thread.IsAlive Then
                    _CProcessPDFPro5Thread.Abort()
                End If
            End If
            _CProcessPDFPro5Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile5")
        End Try

        Try
            _CProcessPDFPro5Thread = New Thread(AddressOf DoPDFWork_5)
            _CProcessPDFPro5Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile5")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Slot 6 counterpart, reached only when m_ProcessorCount is above 4 and slots 1 to 5 are busy.
    ''' </summary>
    Private Function ProcessPDFFile6() As Boolean
        Try
            If (_CProcessPDFPro6Thread IsNot Nothing) Then
                If _CProcessPDFPro6Thread.IsAlive Then
                    _CProcessPDFPro6Thread.Abort()
                End If
            End If
            _CProcessPDFPro6Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile6")
        End Try

        Try
            _CProcessPDFPro6Thread = New Thread(AddressOf DoPDFWork_6)
            _CProcessPDFPro6Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile6")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Slot 7 counterpart, reached only when m_ProcessorCount is above 4 and slots 1 to 6 are busy.
    ''' </summary>
    Private Function ProcessPDFFile7() As Boolean
        Try
            If (_CProcessPDFPro7Thread IsNot Nothing) Then
                If _CProcessPDFPro7Thread.IsAlive Then
                    _CProcessPDFPro7Thread.Abort()
                End If
            End If
            _CProcessPDFPro7Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile7")
        End Try

        Try
            _CProcessPDFPro7Thread = New Thread(AddressOf DoPDFWork_7)
            _CProcessPDFPro7Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile7")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Slot 8 counterpart, reached only when m_ProcessorCount is above 4 and slots 1 to 7 are busy.
    ''' It returns False if DoPDFWork_8's thread cannot start.
    ''' </summary>
    Private Function ProcessPDFFile8() As Boolean
        Try
            If (_CProcessPDFPro8Thread IsNot Nothing) Then
                If _CProcessPDFPro8Thread.IsAlive Then
                    _CProcessPDFPro8Thread.Abort()
                End If
            End If
            _CProcessPDFPro8Thread = Nothing
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile8")
        End Try

        Try
            _CProcessPDFPro8Thread = New Thread(AddressOf DoPDFWork_8)
            _CProcessPDFPro8Thread.Start()

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "SaveAsPDFPro.ProcessPDFFile8")
            Return False
        End Try

        Return True
    End Function

#End Region

End Class
End Namespace
