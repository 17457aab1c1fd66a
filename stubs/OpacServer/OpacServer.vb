''' <summary>
''' Stand-in for the catalogue's web server, which can't be reached from here: a plain HTTP server
''' on 127.0.0.1 that the program reaches through http_proxy. It answers the pages that mainMod
''' reads (the start page, func=find-m and func=full-set-set) from the records in catalogue.txt,
''' and keeps each search's hits as a numbered set.
''' </summary>
Public Module OpacServer
    ' Each record is its lines: the tag in columns 1-3, the indicators in 5-6, the data from 8.
    Private catalogue As New List(Of String())
    Private sets As New List(Of List(Of String()))

    Sub Main(ByVal args() As String)
        Serve(If(args.Length > 0, CInt(args(0)), 8931))
    End Sub

    Public Sub Serve(ByVal port As Integer)
        For Each record As String In IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.txt")).Replace(vbCr, "").Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            catalogue.Add(record.Trim(vbLf).Split(vbLf))
        Next
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Do
            Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), stream As IO.Stream = client.GetStream()
                Dim reader As New IO.StreamReader(stream)
                Dim url As String = reader.ReadLine().Split(" "c)(1)
                Do While reader.ReadLine() <> ""
                Loop
                Dim body As Byte() = Text.Encoding.UTF8.GetBytes("<html><body>" & Answer(New Uri(url)) & "</body></html>")
                Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/html; charset=utf-8" & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

    Private Function Answer(ByVal url As Uri) As String
        Dim query = Web.HttpUtility.ParseQueryString(url.Query, Text.Encoding.UTF8)
        Select Case query("func")
            Case "find-m"
                Dim term As String = query("request")
                Dim hits = catalogue.FindAll(Function(record) query("find_base") = "NLC01" AndAlso term <> "" AndAlso Array.Exists(record, Function(line) Matches(line, query("find_code"), term)))
                If hits.Count = 0 Then Return "没有搜索到任何匹配的记录."
                sets.Add(hits)
                If hits.Count = 1 Then
                    Return Entry(sets.Count, 1) & "<a href=""#"" onclick=""var setno=" & Space(8) & sets.Count & ";""><span>MARC格式</span></a>"
                End If
                Return "SET-NUMBER (3200)    = " & sets.Count & "<br>" & String.Join("<br>", hits.ConvertAll(Function(record) Field(record, "200")))
            Case "full-set-set"
                Return Entry(Val(query("set_number")), Val(query("set_entry")))
            Case Else
                Return "<form name=""form1"" id=""f"" action=""" & url.GetLeftPart(UriPartial.Authority) & "/F/" & Guid.NewGuid().ToString("N") & """></form>"
        End Select
    End Function

    ''' <summary>WRD any field, WTI the title (200), WAU the author fields (7xx), ISB 010 by its digits, SYS 001 by its number.</summary>
    Private Function Matches(ByVal line As String, ByVal code As String, ByVal term As String) As Boolean
        Dim tag As String = Left(line, 3), data As String = Mid(line, 8)
        Select Case code
            Case "WRD" : Return tag <> "LDR" AndAlso data.Contains(term)
            Case "WTI" : Return tag = "200" AndAlso data.Contains(term)
            Case "WAU" : Return tag.StartsWith("7") AndAlso data.Contains(term)
            Case "ISB" : Return tag = "010" AndAlso Digits(data).StartsWith(Digits(term))
            Case "SYS" : Return tag = "001" AndAlso Val(data) = Val(term)
        End Select
        Return False
    End Function

    Private Function Digits(ByVal text As String) As String
        Return New String(Array.FindAll(text.ToCharArray(), AddressOf Char.IsDigit))
    End Function

    Private Function Field(ByVal record As String(), ByVal tag As String) As String
        Return Web.HttpUtility.HtmlEncode(Mid(Array.Find(record, Function(line) line.StartsWith(tag)), 8))
    End Function

    ''' <summary>
    ''' Entry n of set s in the full format: the counts padded to ten places, then a row a field
    ''' between the two filename comments, the tag and indicators in one cell and the data in the next.
    ''' </summary>
    Private Function Entry(ByVal s As Integer, ByVal n As Integer) As String
        If s < 1 OrElse s > sets.Count OrElse n < 1 OrElse n > sets(s - 1).Count Then Return "没有搜索到任何匹配的记录."
        Dim page As String = "第" & Right(Space(10) & n, 10) & " 条记录(共" & Right(Space(10) & sets(s - 1).Count, 10) & " 条)" &
            vbCrLf & "<!-- filename: full-000-body -->" & vbCrLf & "<table>"
        For Each line As String In sets(s - 1)(n - 1)
            page &= "<tr><td class=td1 nowrap>" & Left(line, 3) & RTrim(Mid(line, 5, 2)) & "</td><td class=td1>" & Web.HttpUtility.HtmlEncode(Mid(line, 8)) & "</td></tr>"
        Next
        Return page & "</table>" & vbCrLf & "<!-- filename: full-set-tail -->"
    End Function
End Module
