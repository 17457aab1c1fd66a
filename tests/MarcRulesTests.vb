''' <summary>The conversions that the jobs rest on.</summary>
Public Class MarcRulesTests
    ''' <summary>
    ''' Joins with CR LF, the line break that TiaomuToMarc and MarcToTiaomu split on.
    ''' </summary>
    Private Shared Function Lines(ParamArray fields As String()) As String
        Return Join(fields, vbCrLf)
    End Function

    ''' <summary>
    ''' Each line holds the tag in columns 1-3, the indicators in 5-6 and the data from column 8,
    ''' with subfields marked by a bar.
    ''' </summary>
    Private ReadOnly Record As String = Lines("001    012000101", "010    |a978-7-5321-4567-6", "101 0  |achi", "102    |aCN",
        "105    |ay   z   000yy", "106    |ar", "200 1  |a山水之间|f李明著|9shan shui", "210    |a上海|d2020", "215    |a256页",
        "330    |a散文", "701  0 |a李明")

    <Fact>
    Public Sub RecordIsBuiltWithRightDirectoryAndReadBack()
        ' Tags listed in TextBox7 are left out of a built record, and the window is shared with
        ' other tests.
        My.MyProject.Forms.Form1.TextBox7.Text = ""
        Dim marc As String = TiaomuToMarc(Record)
        Dim bytes As Byte() = Text.Encoding.Default.GetBytes(marc)
        ' The first five characters give the length in bytes of the default encoding, so a
        ' character of several bytes counts by its bytes.
        Assert.Equal(bytes.Length, CInt(marc.Substring(0, 5)))
        Assert.Equal("nam0", marc.Substring(5, 4))
        ' Characters 12-16 hold the base address of the data. It must fall just after the first
        ' 1E, the one that ends the directory.
        Dim base As Integer = CInt(marc.Substring(12, 5))
        Assert.Equal(marc.IndexOf(ChrW(&H1E)) + 1, base)
        Dim fields As New Collections.Generic.Dictionary(Of String, String), nextStart As Integer = 0
        ' Each 12-character entry from offset 24 holds the tag (3), the length (4) and the start
        ' (5). Every field must begin where the one before it ended.
        For entry As Integer = 24 To base - 2 Step 12
            Dim length As Integer = CInt(marc.Substring(entry + 3, 4)), start As Integer = CInt(marc.Substring(entry + 7, 5))
            Assert.Equal(nextStart, start)
            fields(marc.Substring(entry, 3)) = Text.Encoding.Default.GetString(bytes, base + start, length)
            nextStart = start + length
        Next
        ' Only the record terminator may follow the last field.
        Assert.Equal(bytes.Length - 1, base + nextStart)
        ' A 005 field is added though the input has none.
        Assert.Equal({"001", "005", "010", "101", "102", "105", "106", "200", "210", "215", "330", "701"}, fields.Keys.ToArray())
        ' The data starts with the two indicators, and subfield 9 is moved to follow a.
        Assert.Equal("1 " & ChrW(&H1F) & "a山水之间" & ChrW(&H1F) & "9shan shui" & ChrW(&H1F) & "f李明著" & ChrW(&H1E), fields("200"))
        Dim shown As String = MarcToTiaomu(marc)
        ' A 000 line shows the leader first, and blank indicators are shown as underscores.
        Assert.StartsWith("000    " & marc.Substring(0, 24) & vbCrLf & "001 __ 012000101" & vbCrLf & "005 __ ", shown)
        Assert.Contains(vbCrLf & "200 1_ ■a山水之间■9shan shui■f李明著" & vbCrLf, shown)
        Assert.EndsWith(vbCrLf & "701 _0 ■a李明", shown)
        ' The 005 timestamp changes between builds, so it is blanked before a record is compared
        ' with the one rebuilt from its own display.
        Dim stamp As New Text.RegularExpressions.Regex("\d{14}\.0")
        Assert.Equal(stamp.Replace(marc, ""), stamp.Replace(TiaomuToMarc(shown), ""))
        ' A LDR line supplies leader positions 5-8, and a bar there becomes a space.
        Assert.Equal("nam ", TiaomuToMarc(Lines("LDR    00000nam 2200000   450 ", Record)).Substring(5, 4))
        Assert.Equal("oam ", TiaomuToMarc(Lines("LDR    00000oam|2200000   450 ", Record)).Substring(5, 4))
    End Sub

    <Fact>
    Public Sub TooFewLinesGiveNoRecord()
        ' Three fields are too few to build a record. Text without a directory terminator gives no
        ' display.
        Assert.Equal("", TiaomuToMarc(Lines("001    1", "200 1  |a书名", "701  0 |a著者")))
        Assert.Equal("", MarcToTiaomu("no directory terminator"))
    End Sub

    <Fact>
    Public Sub RightMarcRealignsAndDropsLines()
        ' Given CR LF lines, RightMarc returns lines ending in CR, realigned to the columns. It
        ' drops LDR and 090, turns dashes in 100 into spaces, and splits joined tag and indicators
        ' such as 2001 and 7011.
        Assert.Equal("001 012" & vbCr & "010    |a978" & vbCr & "100    |a2020 03 15" & vbCr & "200 1  |a书名" & vbCr & "701 1  |a著者" & vbCr & "702  0 |a译者",
            RightMarc(Join({"001012", "LDR 00000nam", "010|a978", "090  |aI267", "100  |a2020-03-15", "2001 |a书名", "7011|a著者", "702 0|a译者"}, vbCr & vbLf)))
    End Sub

    <Fact>
    Public Sub OldIsbnGetsNewFormAndCheckDigit()
        ' Ten digits gain 978 and a new check digit. Spaces and hyphens are stripped from
        ' thirteen, and a too-short number comes back unchanged.
        Assert.Equal("9787532145676", ConVertIsbnNo("7-5321-4567-0"))
        Assert.Equal("9787532145676", ConVertIsbnNo(" 978-7-5321-4567-6 "))
        Assert.Equal("7-5321", ConVertIsbnNo("7-5321"))
    End Sub

    <Fact>
    Public Sub HtmlToMarcReadsTheRowsBetweenTheComments()
        ' The rows lie between the two filename comments, laid out as OpacServer's Entry writes
        ' them.
        Dim body As String = "<!-- filename: full-000-body -->" & vbCrLf & "<table><tr><td class=td1 nowrap>001</td><td class=td1>0120</td></tr>" &
            "<tr><td class=td1 nowrap>100</td><td class=td1>|a2020-03-15</td></tr><tr><td class=td1 nowrap>2001</td><td class=td1>|a山&amp;水|f李&nbsp;明</td></tr>" &
            "<tr><td class=td1 nowrap>701 0</td><td class=td1>|a李明</td></tr><tr><td class=td1 nowrap>70110</td><td class=td1>|a王</td></tr></table>" & vbCrLf & "<!-- filename: full-set-tail -->"
        ' HTML entities are decoded, with nbsp becoming a space. Every line ends in CR LF, hence
        ' the final empty element.
        Assert.Equal(Lines("001    0120", "100    |a2020 03 15", "200 1  |a山&水|f李 明", "701  0 |a李明", "701 10 |a王", ""),
            HtmlToMARC("<html><head><title>full</title></head><body>" & body))
        ' Without the page head before the body, nothing is read.
        Assert.Equal("", HtmlToMARC(body))
    End Sub

    <Fact>
    Public Sub UTF8EncodeURIEncodesAllButAscii()
        ' Each character outside ASCII becomes its UTF-8 bytes as %XX, while ASCII letters and the
        ' space pass unchanged.
        Assert.Equal("%E5%B1%B1%E6%B0%B4 a%C3%A9%E0%B8%81", UTF8EncodeURI("山水 aéก"))
    End Sub
End Class
