' Stands in for the claim service that the custom claim action calls, on loopback only.
' mono ClaimService.exe PORT DATAFILE [MAXREQUESTS] [MAXSECONDS] serves http://127.0.0.1:PORT/; DATAFILE
' holds one "timestamp<TAB or ;>claimnumber" a line. Each SOAP request's ReportTimestamp is answered with
' the claim number held for it, or a Message when none is held. It stops after MAXREQUESTS requests or
' MAXSECONDS seconds (default 600).
Imports System.Net
Imports System.Security
Imports System.Xml

Module ClaimService

  Sub Main(args As String())
    Dim claims As New Dictionary(Of String, String)
    For Each line In File.ReadAllLines(args(1))
      Dim parts = line.Split({ControlChars.Tab, ";"c}, 2)
      If parts.Length = 2 Then claims(parts(0).Trim()) = parts(1).Trim()
    Next
    Dim maxRequests = If(args.Length > 2, CInt(args(2)), Integer.MaxValue)
    Dim deadline = Date.Now.AddSeconds(If(args.Length > 3, CInt(args(3)), 600))
    Dim listener As New HttpListener
    listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
    listener.Start()
    Console.WriteLine("Claim service listening on 127.0.0.1:" & args(0))
    For n = 1 To maxRequests
      Dim pending = listener.GetContextAsync()
      Dim left = deadline - Date.Now
      If left.Ticks <= 0 OrElse Not pending.Wait(left) Then Exit For
      Dim context = pending.Result
      Dim reply As String
      Try
        Dim request As New XmlDocument
        request.Load(context.Request.InputStream)
        Dim stamp = request.SelectSingleNode("//ReportTimestamp").InnerText.Trim()
        Dim asked = request.SelectSingleNode("//ClaimNumber")?.InnerText
        Dim claim As String = "", message As String = ""
        If Not claims.TryGetValue(stamp, claim) Then message = "No claim on file for report " & stamp
        Console.WriteLine("Report " & stamp & " claim " & asked & " -> " & If(message = "", claim, message))
        reply = "<GetClaimNumberResponse><ClaimNumber>" & SecurityElement.Escape(claim) & "</ClaimNumber><Message>" & SecurityElement.Escape(message) & "</Message></GetClaimNumberResponse>"
      Catch ex As Exception
        context.Response.StatusCode = 500
        reply = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
      End Try
      Dim body = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & reply & "</soap:Body></soap:Envelope>")
      context.Response.ContentType = "text/xml; charset=utf-8"
      context.Response.ContentLength64 = body.Length
      context.Response.KeepAlive = False
      context.Response.OutputStream.Write(body, 0, body.Length)
      context.Response.Close()
    Next
    listener.Stop()
  End Sub

End Module
