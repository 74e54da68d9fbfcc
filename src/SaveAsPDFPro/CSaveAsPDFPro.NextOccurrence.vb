' Works out the next run date of a recurring series as a string, and returns the text "Series
' Ended" when there is no further date. When a last-run date is given, it moves five minutes past
' that date and asks RecurrenceHelper for the next date that has not expired. Otherwise it keeps
' the stored next date, unless that date falls before the current minute; then it asks for the
' date after it. Any runtime error is shown through YSUtil_MsgBox and also returns "Series Ended".
Imports ElnetoShared.CYSUtil

Namespace SaveAsPDFPro
Partial Public Class CSaveAsPDFPro
    Implements ElnetoInterfaceEngine.IModuleAPI

    Public Function GetNextOccurrenceDate(seriesInfo As String, NextDate As String, LastDate As String) As String
        Dim objDate As Date
        Dim resultString As String = "Series Ended"
        Dim resultDate As Date
        Dim dateString As String

        Dim schedDate As Date

        Dim sourceString As String

        Dim msgString As String
        Dim msgResult As MsgBoxResult

        On Error GoTo Error_Handler

        If LastDate <> "" Then
            ' Converting the text to a Date raises an error when the text cannot be parsed, and
            ' that error jumps to Error_Handler.
            objDate = LastDate

            WriteToLog("GetNextOccurrenceDate", "Original lastDate: " & objDate)

            'add five minutes
            objDate = objDate.AddMinutes(5)

            If seriesInfo <> "" Then
                dateString = RecurrenceGenerator.RecurrenceHelper.GetNextDateIfNotExpired(objDate, seriesInfo)

                If dateString = "" Then
                    dateString = "Series Ended"
                End If
            Else
                dateString = "Series Ended"
            End If
        Else
            dateString = NextDate

            'if dateString is empty, then mark the series as ended
            If dateString = "" Then
                dateString = "Series Ended"
            Else
                resultDate = dateString
                schedDate = Now()
                ' Removes the whole seconds from the current time, so the cutoff is the start of
                ' the current minute. For example, at 10:30:45 the cutoff becomes 10:30:00 plus
                ' any fraction of a second, so a next date of 10:29 is recomputed and 10:31 is
                ' returned unchanged.
                schedDate = schedDate.AddSeconds(-schedDate.Second)

                'do deep comparison
                If resultDate < schedDate Then
                    dateString = RecurrenceGenerator.RecurrenceHelper.GetNextDateIfNotExpired(resultDate, seriesInfo)

                    'if the dateString is empty, then mark the series as ended
                    If dateString = "" Then
                        dateString = "Series Ended"
                    End If
                End If
            End If
        End If

        GetNextOccurrenceDate = dateString
        Exit Function
Error_Handler:
        msgString = "Error occurred.  Reason: " & Err.Description
        msgResult = MsgBoxResult.Ok
        sourceString = "SaveAsPDFPro.CScheduledEmail.GetNextOccurrenceDate"
        YSUtil_MsgBox(msgString, msgResult, sourceString)

        GetNextOccurrenceDate = resultString
        Exit Function
    End Function

    Public Delegate Sub DoFileCountUpdate(ByVal FileCount As Integer)

    Public Delegate Sub DoFileUpdate(ByVal FileName As String)

End Class
End Namespace
