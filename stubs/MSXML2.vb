' Stand-in for MSXML2 (Microsoft XML Core Services): the HTTP request and DOM document the claim
' service call uses, handing on to System.Net and System.Xml.
Imports System.Net
Imports System.Xml

Namespace MSXML2

  Public Class ServerXMLHTTP60
    Private m_request As HttpWebRequest
    Public Property status As Integer
    Public Property responseText As String

    ''' <summary>
    ''' varAsync is ignored, so send always blocks until the response is read. In MSXML, opening
    ''' with varAsync True makes send return at once.
    ''' </summary>
    Public Sub open(bstrMethod As String, bstrUrl As String, Optional varAsync As Object = False)
      m_request = CType(WebRequest.Create(bstrUrl), HttpWebRequest)
      m_request.Method = bstrMethod
    End Sub

    Public Sub setRequestHeader(bstrHeader As String, bstrValue As String)
      If String.Equals(bstrHeader, "Content-Type", StringComparison.OrdinalIgnoreCase) Then m_request.ContentType = bstrValue Else m_request.Headers(bstrHeader) = bstrValue
    End Sub

    ' An unreachable server throws, as the real send raises an error; an HTTP error status does not.
    Public Sub send(Optional varBody As Object = Nothing)
      If varBody IsNot Nothing Then
        Dim bytes = Text.Encoding.UTF8.GetBytes(CStr(varBody))
        Using s = m_request.GetRequestStream() : s.Write(bytes, 0, bytes.Length) : End Using
      End If
      Dim response As HttpWebResponse
      Try
        response = CType(m_request.GetResponse(), HttpWebResponse)
      Catch ex As WebException When ex.Response IsNot Nothing
        response = CType(ex.Response, HttpWebResponse)
      End Try
      status = CInt(response.StatusCode)
      Using reader As New IO.StreamReader(response.GetResponseStream())
        responseText = reader.ReadToEnd()
      End Using
    End Sub
  End Class

  Public Class DOMDocument60
    Private ReadOnly m_doc As New XmlDocument

    Public Function loadXML(bstrXML As String) As Boolean
      Try
        m_doc.LoadXml(bstrXML)
        Return True
      Catch ex As XmlException
        Return False
      End Try
    End Function

    Public Function selectSingleNode(queryString As String) As IXMLDOMNode
      Dim node = m_doc.SelectSingleNode(queryString)
      Return If(node Is Nothing, Nothing, New IXMLDOMNode(node))
    End Function
  End Class

  Public Class IXMLDOMNode
    Private ReadOnly m_node As XmlNode
    Friend Sub New(node As XmlNode)
      m_node = node
    End Sub
    Public ReadOnly Property text As String
      Get
        Return m_node.InnerText
      End Get
    End Property
  End Class

End Namespace
