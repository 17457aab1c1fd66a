' Scrapes a library OPAC website and turns catalogue pages into MARC-style text lines. GetCsUrl
' reads the start page and stores the session form address in the shared Csurl. FindMarc and
' FindCyriZo call it first when Csurl is empty and build every query from it. Both fetch pages
' through GetHtmCode and pull a result set number out of the returned HTML. They then request each
' full record and pass it through HtmlToMARC and TiaomuToMarc. FindCyriZo joins the records with a
' "|" after each one.
Imports System.Web
Module mainMod
    Public dogKeys As String
    Public userPass As String
    Public Dogid As String = ""
    Public Csurl As String

    Public NLCDB As String


    ''' <summary>
    ''' Synchronous GET with timeouts in milliseconds for resolve, connect, send and receive. Any
    ''' status other than 200, or no answer at all, yields an empty string.
    ''' </summary>
    Public Function GetHtmCode(ByVal httpURL As String, ByVal CodeFormat As String) As String
        Dim HTMLcode As String = ""
        Dim xmlhttp As Object
        xmlhttp = CreateObject("MSXML2.ServerXMLHTTP")
        xmlhttp.SetTimeOuts(5000, 6000, 5000, 10000)
        xmlhttp.Open("GET", httpURL, False) 'make data request in synchrounous mode 
        Try
            xmlhttp.send()
            If xmlhttp.status = 200 Then HTMLcode = xmlhttp.responseText
        Catch
        End Try
        xmlhttp = Nothing
        GetHtmCode = HTMLcode
    End Function

    Public Function GetCsUrl() As String
        Dim HTMLcode As String = GetHtmCode("http://opac.nlc.cn/F", "utf-8")
        Dim url As String = ""
        Dim a, b As Long
        b = 0 : a = 0
        b = InStr(HTMLcode, "name=""form1""")
        If b > 0 Then
            ' Starts 16 characters after the end of the name="form1" marker and takes 100
            ' characters. For example, a marker at 500 gives a slice that starts at 528.
            url = Mid(HTMLcode, (b + Len("name=""form1""") + 16), 100)
            ' The address is cut at the closing quote and bracket. If they are missing, the whole
            ' 100-character slice is kept.
            a = InStr(url, """>")
        End If
        If a > 0 Then
            url = Mid(url, 1, a - 1)
        End If
        ' Csurl stays empty when the page could not be fetched or the marker is absent, and both
        ' search functions check for that.
        Csurl = url
        Return url
    End Function


    Public Function FindMarc(ByVal sysNum As Long, ByVal NlcDB As String) As String
        Dim QueryStr As String
        Dim cs As Long
        Dim HTMLcode As String
        Dim url As String = ""
        Dim Setno As String
        If Csurl = "" Then GetCsUrl()
        If Csurl = "" Then
            MsgBox("对不起,目前访问不到国图服务器OPAC网站咯,歇歇再试吧", MsgBoxStyle.Critical, "错误提示")
            Return ""
        End If
        QueryStr = Csurl & "?func=find-m&request=" & sysNum & "&format=000&adjacent=Y&find_base=" & NlcDB & "&find_code=SYS"
        url = ""
        HTMLcode = GetHtmCode(QueryStr, "utf-8")
        ' A MARC-format link is taken as the sign that the system-number search reached a record.
        ' Without it, no set number is scraped.
        cs = InStr(HTMLcode, "MARC格式</span></a>")

        Setno = ""
        If InStr(HTMLcode, "onclick=""var setno=") > 0 And Setno = "" And cs > 0 Then
            ' Skips 27 characters from the start of the 19-character marker and reads 10
            ' characters. Val then keeps only the leading number.
            Setno = Trim(Mid(HTMLcode, InStr(HTMLcode, "onclick=""var setno=") + 27, 10))
            Setno = Val(Setno)
            Setno = formatSZstring(6, Setno)
        End If
        ' With no set number this request still goes out with an empty set_number. The result is
        ' then whatever HtmlToMARC finds in that page.
        url = Csurl & "?func=full-set-set&set_number=" & Setno & "&set_entry=000001&format=001"
        HTMLcode = GetHtmCode(url, "utf-8")
        FindMarc = HtmlToMARC(HTMLcode)
        FindMarc = TiaomuToMarc(FindMarc) '特定条目转换MARC
    End Function
    Public Function FindCyriZo(ByVal FindStr As String, ByVal FindType As String, ByVal NlcDB As String) As String
        Dim QueryStr As String
        '检索语句及类型
        Dim cs As Long
        '记录命中结果的位置
        Dim b As Long
        '记录Marc格式链接的位置
        Dim HTMLcode As String
        Dim url As String = ""
        Dim Setno As String
        Dim Scount As Long, tmpurl As String
        '记录检索结果条数，对应的集合序号及暂用连接地址
        Dim tmpStr As String, i, j As Long
        If Csurl = "" Then GetCsUrl()
        If Csurl = "" Then
            MsgBox("对不起,目前访问不到国图服务器OPAC网站咯,歇歇再试吧", MsgBoxStyle.Critical, "错误提示")
            Return ""
        End If

        ' Only the search term is percent-encoded. FindType goes in as the find_code index
        ' unchanged.
        QueryStr = Csurl & "?func=find-m&request=" & UTF8EncodeURI(FindStr) & "&format=000&adjacent=Y&find_base=" & NlcDB & "&find_code=" & FindType
        '国图检索相关内容
        url = ""
        HTMLcode = GetHtmCode(QueryStr, "utf-8")
        '获取检索结果
        If InStr(HTMLcode, "没有搜索到任何匹配的记录.") Or InStr(HTMLcode, "数据库里没有这条请求记录.") Then
            Return ""
        End If
        cs = 0 : b = 0


        Setno = ""
        If HTMLcode = "操作超时" Then
            Return ""
        End If
        ' This exact spacing of the "record 1 of 1" text selects the single-record path. Any other
        ' page goes to the multi-record branch.
        cs = InStr(HTMLcode, "第         1 条记录(共         1 条)")
        If cs > 0 Then
            b = InStr(HTMLcode, "MARC格式</span></a>")

            If b > 0 Then
                '判断当前检索结果条数是否是1条核心记录
                If InStr(HTMLcode, "onclick=""var setno=") > 0 And Setno = "" And b > 0 Then
                    '提取唯一的结果集合号码
                    Setno = Trim(Mid(HTMLcode, InStr(HTMLcode, "onclick=""var setno=") + 27, 10))
                    '提取结果集合号码
                    Setno = Val(Setno)
                    '清除无关的字符
                    Setno = formatSZstring(6, Setno)
                    '格式化集合序号位6位
                End If


                url = Csurl & "?func=full-set-set&set_number=" & Setno & "&set_entry=000001&format=001"
                '生成检索地址url

            End If

            ' url is still empty when no MARC link was found, so its last three characters are not
            ' "001" and nothing is returned.
            If Microsoft.VisualBasic.Right(url, 3) <> "001" Then
                Return ""
            End If


            HTMLcode = GetHtmCode(url, "utf-8")
            '获取检索结果MARC
            FindCyriZo = HtmlToMARC(HTMLcode)
            FindCyriZo = TiaomuToMarc(FindCyriZo) & "|"

            '获取MARC字段内容
        Else
            ' The set number is looked for first in the SET-NUMBER line, then in the onclick
            ' attribute. The first match wins because Setno must still be empty.
            If InStr(HTMLcode, "SET-NUMBER (3200)    =") > 0 And Setno = "" Then
                Setno = Trim(Mid(HTMLcode, InStr(HTMLcode, "SET-NUMBER (3200)    =") + 23, 10))
                '提取结果集合号码
                Setno = Val(Setno)
                '清除无关的字符
                Setno = formatSZstring(6, Setno)
                '格式化集合序号位6位
            End If

            If InStr(HTMLcode, "onclick=""var setno=") > 0 And Setno = "" Then
                '提取结果集合号码
                Setno = Trim(Mid(HTMLcode, InStr(HTMLcode, "onclick=""var setno=") + 27, 10))
                '提取结果集合号码
                Setno = Val(Setno)
                '清除无关的字符
                Setno = formatSZstring(6, Setno)
                '格式化集合序号位6位
            End If

            tmpurl = Csurl & "?func=full-set-set&set_number=" & Setno & "&set_entry=000001&format=001"

            If tmpurl <> "" Then HTMLcode = GetHtmCode(tmpurl, "utf-8") Else Return ""

            cs = InStr(HTMLcode, "第         1 条记录(共    ")
            If cs > 0 Then
                ' Parses the total count. For a tmpStr of "     25 条)", 条 is at position 9, so
                ' characters 3 to 7 are taken and give 25 once spaces are removed. Without the
                ' marker, Scount stays 0 and the function returns "".
                tmpStr = Mid(HTMLcode, cs + 20, 13)
                cs = InStr(tmpStr, "条")
                tmpStr = Mid(tmpStr, 3, cs - 4)
                tmpStr = tmpStr.Replace(" ", "")
                Scount = CLng(tmpStr)
            End If
            If Scount <= 0 Then
                Return ""
            End If
            ' Caps the loop at 1000 entries, one GET request each.
            If Scount > 1000 Then Scount = 1000 '为了防止循环超过1000次
            '获取检索结果
            FindCyriZo = TiaomuToMarc(HtmlToMARC(HTMLcode)) & "|"
            '获取第一个记录

            j = InStr(1, tmpurl, "set_entry=")
            '找到集合URL中set_entry标记的位置
            For i = 2 To Scount
                ' j + 9 keeps the text up to the end of "set_entry=". The six-character entry
                ' number for i and the format are appended after it, so i = 2 requests entry 2 of
                ' the same set.
                url = Mid(tmpurl, 1, j + 9) & formatSZstring(6, i) & "&format=001"
                '生成执行循环检索的URL
                HTMLcode = GetHtmCode(url, "utf-8")
                FindCyriZo = FindCyriZo & TiaomuToMarc(HtmlToMARC(HTMLcode)) & "|"
                '循环执行获取剩余的记录
            Next
        End If

    End Function

    Public Function HtmlToMARC(ByVal HtmlStr As String) As String
        '本程序将从文件中获取的HTML内容，净化提取相关的MARC内容
        Dim BeginNum As Long
        Dim EndNum As Long
        Dim p As Long
        Dim q As Long
        BeginNum = 0 : EndNum = 0
        BeginNum = InStr(HtmlStr, "<!-- filename: full-000-body -->")
        EndNum = InStr(HtmlStr, "<!-- filename: full-set-tail -->")
        '定位MARC具体记录开始和结束的位置
        Dim myMarc As String = ""
        Dim myline As String
        Dim Zd As String, k As String
        Dim ks As Long
        myline = ""
        Dim yh() As String
        Dim ib As Long, ZdUbound As Long
        ' Both markers must be found, and each position must be 30 or more. Otherwise the page has
        ' no record table.
        If BeginNum < 30 Or EndNum < 30 Then
            Return ""
        End If
        ' Skips the 32-character start marker plus three more characters. The length makes the
        ' slice end just before the end marker.
        myMarc = Mid(HtmlStr, BeginNum + 35, EndNum - 35 - BeginNum)
        '以上是获取网站上的MARC记录，下面需要解码
        myMarc = HttpUtility.HtmlDecode(myMarc)
        Zd = "" : k = ""
        yh = Split(myMarc, "</tr>", -1, CompareMethod.Binary)
        ZdUbound = UBound(yh) - 1
        '减一是为了去除最有一行无关的小尾巴
        For ib = 0 To ZdUbound

            p = InStr(yh(ib), " nowrap>")
            q = InStr(yh(ib), "class=td1>")
            If p > 0 And q > 0 Then
                ' Reads 7 characters after the tag cell's opening. Each of the checks below finds
                ' where the cell ends and pads to 7 characters: "200<..." becomes "200    " and
                ' "2001<.." becomes "200 1  ". Once padded, no "<" is left, so later checks do
                ' nothing.
                Zd = Mid(yh(ib), p + 8, 7)
                '上面程序获取字段
                If Mid(Zd, 4, 1) = "<" Then
                    Zd = Mid(Zd, 1, 3) & "    "
                End If
                If Mid(Zd, 5, 1) = "<" Then
                    Zd = Mid(Zd, 1, 3) & " " & Mid(Zd, 4, 1) & "  "
                End If
                If Mid(Zd, 6, 1) = "<" Then
                    Zd = Mid(Zd, 1, 3) & " " & Mid(Zd, 4, 2) & " "
                End If

                '上面程序为格式化MARC字段，其实是不严谨的!
                k = Mid(yh(ib), q + 10)

                '上面语句提取字段内容K
                ks = InStr(k, "</td>")
                If ks > 0 Then
                    k = Mid(k, 1, ks - 1)
                    ' Decoded &nbsp; arrives as U+00A0 and is turned into a plain space.
                    k = k.Replace(ChrW(160), " ")
                End If
                '如何存在严谨的MARC，可能需要将空格用^^替换


                If Left(Zd, 3) = "105" Then k = k.Replace("-", " ")
                If Left(Zd, 3) = "100" Then k = k.Replace("-", " ")


                ' Each output line is the 7-character tag-and-indicator prefix, the content, then
                ' CR LF.
                myline = myline + Zd + k + vbCrLf
            End If

        Next ib
        Return myline
    End Function

    Sub checkDog()
        ' Only assigns the shared database code NLCDB.
        NLCDB = "NLC01"
    End Sub

    Function UTF8EncodeURI(ByVal szInput)
        If szInput = "" Then
            UTF8EncodeURI = szInput
            Exit Function
        End If
        Dim wch, uch, szRet
        Dim x
        Dim nAsc, nAsc2, nAsc3
        For x = 1 To Len(szInput)
            wch = Mid(szInput, x, 1)
            nAsc = AscW(wch)
            ' AscW returns a signed 16-bit value, so adding 65536 moves negative codes into the
            ' range 0 to 65535.
            If nAsc < 0 Then nAsc = nAsc + 65536
            ' Code units below 128 are passed through unchanged, with no escaping.
            If (nAsc And &HFF80) = 0 Then
                szRet = szRet & wch
            Else
                If (nAsc And &HF800) = 0 Then

                    ' Two-byte UTF-8 is used for values below &H800. And binds tighter than Or, so
                    ' this reads (nAsc And &H3F) Or &H80. Every byte is at least &H80, so Hex
                    ' always gives two digits.
                    uch = "%" & Hex(((nAsc \ 64) Or &HC0)) & "%" & Hex((nAsc And &H3F Or &H80))
                    szRet = szRet + uch
                Else

                    ' Three bytes are used for the rest. For example, 中 (20013) gives 20013\4096 =
                    ' 4 → E4, (312 And &H3F) Or &H80 = B8, and (45 Or &H80) = AD, so it is encoded
                    ' as %E4%B8%AD.
                    uch = "%" & Hex(((nAsc \ 4096) Or &HE0)) & "%" & Hex(((nAsc \ 64) And &H3F Or &H80)) & "%" & Hex((nAsc And &H3F Or &H80))
                    szRet = szRet + uch
                End If
            End If
        Next
        UTF8EncodeURI = szRet
    End Function
End Module
