''' <summary>
''' Stand-in for the Windows COM component MSXML2.ServerXMLHTTP, compiled into the program so that
''' CreateObject finds it by its ProgId. Only the members that mainMod.GetHtmCode calls are here: a
''' real synchronous GET through HttpWebRequest, which follows the http_proxy setting.
''' </summary>
<Runtime.InteropServices.ProgId("MSXML2.ServerXMLHTTP")>
Public Class ServerXMLHTTP
    Private request As Net.HttpWebRequest
    Private timeout, receiveTimeout As Integer
    Public status As Integer
    Public responseText As String = ""

    Public Sub SetTimeOuts(ByVal resolveMs As Integer, ByVal connectMs As Integer, ByVal sendMs As Integer, ByVal receiveMs As Integer)
        timeout = resolveMs + connectMs + sendMs + receiveMs
        receiveTimeout = receiveMs
    End Sub

    Public Sub Open(ByVal method As String, ByVal url As String, ByVal async As Boolean)
        request = Net.WebRequest.Create(url)
        request.Method = method
        ' A connection for each request: Mono may otherwise reuse one that the server has closed.
        request.KeepAlive = False
    End Sub

    Public Sub send()
        Dim response As Net.HttpWebResponse
        If timeout > 0 Then request.Timeout = timeout : request.ReadWriteTimeout = receiveTimeout
        Try
            response = request.GetResponse()
        Catch ex As Net.WebException When ex.Response IsNot Nothing
            ' An error status is still an answer; no answer at all raises, as the component does.
            response = ex.Response
        End Try
        status = response.StatusCode
        Using reader As New IO.StreamReader(response.GetResponseStream(), Text.Encoding.GetEncoding(If(response.CharacterSet = "", "utf-8", response.CharacterSet)))
            responseText = reader.ReadToEnd()
        End Using
        response.Close()
    End Sub
End Class
