' Stand-in for RecurrenceGenerator, the date series library. A series is text such as
' "start=2026-01-05 08:00;every=1 days;end=2026-12-31": a first date, an interval in minutes, hours, days or weeks,
' and an optional last date (a date alone means the whole of that day).
Imports System.Globalization

Namespace RecurrenceGenerator
    Public Class RecurrenceHelper
        ' The first date of the series later than the given date, as "yyyy-MM-dd HH:mm:ss", or "" when the series has ended.
        Public Shared Function GetNextDateIfNotExpired(after As Date, seriesInfo As String) As String
            Dim p = seriesInfo.Split(";"c).Where(Function(x) x.Contains("=")).ToDictionary(Function(x) x.Split("="c)(0).Trim().ToLowerInvariant(), Function(x) x.Split("="c)(1).Trim())
            Dim start = Date.Parse(p("start"), CultureInfo.InvariantCulture)
            Dim every = p("every").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim unit = Array.FindIndex({"minute", "hour", "day", "week"}, Function(u) every(1).ToLowerInvariant().StartsWith(u))
            Dim stp = TimeSpan.FromMinutes(CDbl(every(0)) * {1, 60, 1440, 10080}(unit))
            If stp <= TimeSpan.Zero Then Throw New FormatException("every must be a positive number of minutes, hours, days or weeks")
            Dim nxt = start
            If after >= start Then nxt = start.AddTicks(((after - start).Ticks \ stp.Ticks + 1) * stp.Ticks)
            If p.ContainsKey("end") Then
                Dim e = Date.Parse(p("end"), CultureInfo.InvariantCulture)
                If e.TimeOfDay = TimeSpan.Zero Then e = e.AddDays(1).AddTicks(-1)
                If nxt > e Then Return ""
            End If
            Return nxt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
