''' <summary>
''' Converts bibliographic records between the ISO 2709 layout and an editable text form. The ISO
''' 2709 layout has a 24-character leader, 12-character directory entries, 0x1E field and 0x1F
''' subfield separators, and a 0x1D record end. The text form has one "tag indicators data" line per
''' field, with ■ marking subfields. MarcToTiaomu walks the directory to build the text, and
''' TiaomuToMarc rebuilds the leader, directory and data from text lines, using LenChar for lengths
''' and formatSZstring for zero-padded numbers. Lengths and offsets are bytes in the system default
''' encoding, so SubChar and LenChar must use that same encoding. RightMarc reflows bar-delimited
''' display lines, and ConVertIsbnNo turns ISBN input into a 13-digit ISBN.
''' </summary>
Module marcConvert

    ''' <summary>
    ''' Decodes CharCount bytes starting at 1-based byte position StartNum, so directory offsets
    ''' land correctly even after multi-byte characters; if CharCount exceeds the whole string's
    ''' character count, the whole string is returned.
    ''' </summary>
    Private Function SubChar(ByVal marcStr As String, ByVal StartNum As Integer, ByVal CharCount As Integer) As String '截取代码长度函数
        Dim letters() As Char, tbyte() As Byte, i As Integer

        SubChar = ""
        tbyte = System.Text.Encoding.Default.GetBytes(marcStr)
        If CharCount > System.Text.Encoding.Default.GetCharCount(tbyte) Then
            SubChar = marcStr
        Else
            letters = System.Text.Encoding.Default.GetChars(tbyte, StartNum - 1, CharCount)
            For i = 0 To letters.Length - 1

                SubChar = SubChar & letters(i)

            Next i
        End If

    End Function

    ''' <summary>
    ''' Byte length in the default encoding, the unit in which directory lengths and offsets are
    ''' counted.
    ''' </summary>
    Private Function LenChar(ByVal zdStr As String) As Long

        LenChar = System.Text.Encoding.Default.GetByteCount(zdStr)

    End Function


    ''' <summary>
    ''' Left-pads a number with zeros to varStrlen digits, e.g. (4, 37) gives "0037"; a wider number
    ''' comes back unpadded and untruncated.
    ''' </summary>
    Public Function formatSZstring(ByVal varStrlen As Long, ByVal varString As Long) As String

        Dim i As Long
        formatSZstring = ""

        For i = Len(CStr(varString)) To varStrlen - 1
            formatSZstring = formatSZstring & "0"
        Next
        formatSZstring = formatSZstring & CStr(varString)

    End Function

    Public Function formatSpaceString(ByVal varStrlen As Long, ByVal varString As String) As String

        Dim i As Long
        formatSpaceString = ""

        For i = Len(varString) To varStrlen - 1
            formatSpaceString = formatSpaceString & " "
        Next
        formatSpaceString = varString & formatSpaceString

    End Function


    ''' <summary>
    ''' Like formatSZstring but pads with spaces, e.g. (4, 37) gives "  37".
    ''' </summary>
    Public Function formatSZstringSpace(ByVal varStrlen As Long, ByVal varString As Long) As String

        Dim i As Long
        formatSZstringSpace = ""

        For i = Len(CStr(varString)) To varStrlen - 1
            formatSZstringSpace = formatSZstringSpace & " "
        Next
        formatSZstringSpace = formatSZstringSpace & CStr(varString)

    End Function


    Public Function MarcToTiaomu(ByVal tempMARC As String) As String

        ' Any failure, such as a record with no 0x1E making the directory length negative, lands
        ' on errTrap and yields "".
        On Error GoTo errTrap
        Dim intA As Long

        MarcToTiaomu = ""
        If tempMARC = "" Then Exit Function

        Dim entryCount As Integer, directoryEnd As Integer
        Dim leader, directory, fieldLines As String

        leader = Mid(tempMARC, 1, 24)

        ' As a 1-based position, the first field terminator also equals the 0-based byte offset
        ' where field data begins, given a single-byte leader and directory.
        directoryEnd = InStr(tempMARC, Chr(&H1E))
        directory = Mid(tempMARC, 25, directoryEnd - 25)
        entryCount = Len(directory) / 12

        Dim fieldData, indicators As String : fieldData = ""
        indicators = "" : fieldLines = ""
        Dim fieldLength, fieldStart As Integer
        Dim tag As String : tag = ""

        For intA = 0 To entryCount - 1
            tag = Mid(directory, intA * 12 + 1, 3)
            ' Each entry is tag (3), length (4), start (5); e.g. "200003500012" is tag 200, 35
            ' bytes at offset 12 from the data base.
            fieldLength = Mid(directory, intA * 12 + 12 - 8, 4)  '字长
            fieldStart = Mid(directory, intA * 12 + 12 - 4, 5)  '起始
            ' directoryEnd + fieldStart is the field's 0-based byte offset; the +1 cancels
            ' SubChar's StartNum - 1.
            fieldData = SubChar(tempMARC, directoryEnd + 1 + fieldStart, fieldLength)

            If fieldData = "" Then
            Else
                fieldData = Replace(fieldData, Chr(&H1E), "")
                ' Tags below 010 have no indicators and show two blanks; other fields give up
                ' their first two characters to the indicator column.
                If CInt(Val(tag)) < 10 Then
                    indicators = "  "
                    fieldData = Replace(fieldData, Chr(&H1F), "■")
                Else
                    indicators = Mid(fieldData, 1, 2)
                    fieldData = Mid(fieldData, 3, Len(fieldData) - 2)
                    fieldData = Replace(fieldData, Chr(&H1F), "■")
                End If

                ' Blank indicators become "_" so the column stays visible, e.g. "200 1_ ■aTitle".
                indicators = indicators.Replace(" ", "_")

                If fieldLines = "" Then
                    fieldLines = tag & " " & indicators & " " & fieldData
                Else
                    fieldLines = fieldLines & vbCrLf & tag + " " & indicators & " " & fieldData
                End If
            End If

        Next

        ' errTrap sits after this Return, so it runs only after an error.
        Return "000    " & leader & vbCrLf + fieldLines
errTrap:
        Return ""

    End Function

    Public Function TiaomuToMarc(ByVal MARCSource As String) As String

        Dim i, j, k As Long
        Dim FieldArr() As String
        Dim stdStr, sfu001 As String
        Dim bGJ22 As Boolean
        Dim ldrnr As String
        Dim recordLength As Long
        Dim directory, data, leader, stamp As String
        ' Bars count as subfield markers. The appended CRLF makes n input lines split into n+1
        ' pieces, and the loops stop before the last, LF-only piece.
        MARCSource = Replace(MARCSource, "|", "■")
        MARCSource = MARCSource + vbCrLf
        TiaomuToMarc = ""
        On Error GoTo errTrap
        bGJ22 = False
        ldrnr = ""
        FieldArr = Split(MARCSource, vbCr)
        ' Ten input lines or fewer are rejected with "".
        If UBound(FieldArr) > 10 Then
            For i = 0 To UBound(FieldArr) - 1


                FieldArr(i) = Replace(FieldArr(i), vbLf, "")
                If Left(FieldArr(i), 3) = "225" Then
                    bGJ22 = True
                End If
                ' Bars are already markers here; a marker or a blank at leader 5-8 stays a blank.
                If Left(FieldArr(i), 3) = "LDR" Then
                    ldrnr = Replace(Mid(FieldArr(i), 13, 4), "■", " ")
                End If

            Next
        Else
            Return ""
        End If

        Dim tag As String
        tag = "" : stdStr = ""
        data = ""

        ' Without an LDR line the leader comes from a template: "oam2" when a 225 line was seen,
        ' "nam0" otherwise. "#" stands for a blank, and the length and base address are
        ' overwritten at the end.
        If ldrnr = "" Then
            If bGJ22 Then
                leader = "00000oam2#22000001##450#"
            Else
                leader = "00000nam0#22000001##450#"
            End If
        Else
            leader = "00000" & ldrnr & "#22000001##450#"
        End If

        directory = "" : sfu001 = ""
        stamp = Format(Now, "yyyyMMddHHmmss") & ".0"

        For i = 0 To UBound(FieldArr) - 1
            If Left(FieldArr(i), 3) = "001" Then
                ' 001 is read from column 5 with "_" turned back into blanks; without it an id is
                ' made from "01" plus day and 12-hour time.
                sfu001 = Trim(Replace(Mid(FieldArr(i), 5), "_", " "))
                Exit For
            End If
        Next
        If sfu001 = "" Then
            sfu001 = "01" & Format(Now, "ddhhmmss")
        End If
        ' 001 comes first at offset 0, then 005 (16 bytes); lengths include the terminator, e.g. a
        ' 10-byte 001 gives "001001100000" and "005001700011".
        directory = "001" & formatSZstring(4, LenChar(sfu001) + 1) + "00000"
        data = sfu001 & Chr(&H1E)

        directory = directory & "005" & formatSZstring(4, LenChar(stamp) + 1) + formatSZstring(5, LenChar(sfu001) + 1)
        data = data & stamp & Chr(&H1E)

        ' Scanning tags in ascending order sorts the directory whatever the input order; tags
        ' found in Form1.TextBox7.Text are left out.
        For i = 10 To 999
            tag = formatSZstring(3, i)
            For j = 0 To UBound(FieldArr) - 1
                If Left(FieldArr(j), 3) = tag And InStr(1, Form1.TextBox7.Text, tag) = 0 Then
                    Dim subArr() As String
                    subArr = Split(FieldArr(j), "■")
                    stdStr = ""
                    ' Tag plus the two indicator characters at columns 5-6, "_" read as a blank; the
                    ' tag is stripped again before the data is stored.
                    stdStr = Left(subArr(0), 3) & Replace(Mid(subArr(0), 5, 2), "_", " ")
                    For k = 1 To UBound(subArr)
                        Dim r, t As Long
                        ' Subfields coded 9 or A are inserted just after the first subfield a,
                        ' before the next delimiter; with no subfield a, or a last, they are
                        ' appended. r + t is that next delimiter's absolute position.
                        If InStr(1, Mid(Trim(subArr(k)), 1, 1), "9") = 0 And InStr(1, Mid(Trim(subArr(k)), 1, 1), "A") = 0 Then
                            stdStr = stdStr & Chr(&H1F) & Left(subArr(k), 1) & Trim(Right(subArr(k), Len(subArr(k)) - 1))
                        Else
                            If InStr(1, stdStr, Chr(&H1F) & "a") Then
                                r = InStr(1, stdStr, Chr(&H1F) & "a")
                                If r Then
                                    t = InStr(1, Mid(stdStr, r + 1), Chr(&H1F))
                                End If
                                If t Then
                                    stdStr = Mid(stdStr, 1, r + t - 1) & Chr(&H1F) & Left(subArr(k), 1) & Trim(Right(subArr(k), Len(subArr(k)) - 1)) & Mid(stdStr, r + t)
                                Else
                                    stdStr = stdStr & Chr(&H1F) & Left(subArr(k), 1) & Trim(Right(subArr(k), Len(subArr(k)) - 1))
                                End If
                            Else
                                stdStr = stdStr & Chr(&H1F) & Left(subArr(k), 1) & Trim(Right(subArr(k), Len(subArr(k)) - 1))
                            End If
                        End If
                    Next

                    If stdStr <> "" Then
                        ' The stored field drops the 3-character tag but gains a terminator, hence
                        ' LenChar - 2; e.g. "2001 "+US+"aAbc" (10 bytes) stores 8 at the current
                        ' data length.
                        directory = directory & tag & formatSZstring(4, LenChar(stdStr) - 2) & formatSZstring(5, LenChar(data))
                        data = data + Right(stdStr, Len(stdStr) - 3) & Chr(&H1E)
                    End If

                    ' i is always at least 10, so only the next line decides: adjacent lines with
                    ' this tag are all taken, but a later non-adjacent one is never reached.
                    If i > 1 And j < UBound(FieldArr) Then
                        If Left(FieldArr(j + 1), 3) = tag Then
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If

                End If
            Next
        Next

        ' Data, 24-byte leader, directory terminator, record terminator and directory bytes.
        recordLength = LenChar(data) + 24 + 1 + 1 + LenChar(directory)
        leader = Replace(leader, "#", " ")
        leader = formatSZstring(5, recordLength) & Right(leader, 19)
        ' Positions 13-17 take the base address; e.g. three directory entries give 36 + 24 + 1 =
        ' "00061".
        leader = Left(leader, 12) & formatSZstring(5, Len(directory) + 24 + 1) & Right(leader, 7)
        Return leader & directory & Chr(&H1E) & data & Chr(&H1D)
errTrap:
        If Err.Number <> 0 Then
            TiaomuToMarc = ""
            Err.Clear()
            Exit Function
        End If
        Return TiaomuToMarc
    End Function

    Public Function RightMarc(ByVal marcs As String) As String

        Dim s() As String = Split(marcs, vbLf)
        Dim str, lng As String
        Dim i, intA, k As Long
        RightMarc = ""

        For intA = 0 To UBound(s)
            ' Lines not starting with a digit, or with 090 in their first four characters, are
            ' dropped; 100 and 105 lines get "-" turned to blanks.
            If IsNumeric(Left(s(intA), 1)) And InStr(1, Mid(s(intA), 1, 4), "090") = 0 Then
                If InStr(1, Mid(s(intA), 1, 4), "100") > 0 Or InStr(1, Mid(s(intA), 1, 4), "105") > 0 Then
                    s(intA) = Replace(s(intA), "-", " ")
                End If


                If InStr(1, Mid(s(intA), 1, 5), "010|") > 0 Then
                    str = ""
                    k = InStr(1, s(intA), "|a")
                    If k > 0 Then
                        str = Mid(s(intA), k + 3)
                        i = InStr(1, str, "|")
                    End If
                    If i > 2 Then
                        lng = Mid(str, 1, i - 2)
                    End If
                End If

                If InStr(1, Mid(s(intA), 1, 4), "005") Or InStr(1, Mid(s(intA), 1, 3), "001") Then
                    ' Pieces are joined with nothing added, so any CR left at each piece's end by
                    ' the LF split is what separates output lines.
                    RightMarc = RightMarc & (Mid(s(intA), 1, 3) & " " & Mid(s(intA), 4, Len(s(intA))))
                Else
                    ' A bar at column 4 means no indicators (four blanks); a bar at column 6
                    ' splits off two indicators, e.g. "2001 |aX" becomes "200 1  |aX".
                    If Mid(s(intA), 4, 1) = "|" Then
                        RightMarc = RightMarc & (Mid(s(intA), 1, 3) & "    " & Mid(s(intA), 4, Len(s(intA))))
                    Else
                        If Mid(s(intA), 6, 1) = "|" Then
                            RightMarc = RightMarc & Mid(s(intA), 1, 3) & " " & Mid(s(intA), 4, 2) & " " & Mid(s(intA), 6, Len(s(intA)))
                        Else
                            ' A lone non-blank, non-bar character at column 4 is taken as one
                            ' indicator followed by two blanks.
                            If Mid(s(intA), 6, 1) <> "|" And Mid(s(intA), 4, 1) <> "|" And Mid(s(intA), 4, 1) <> " " Then
                                RightMarc = RightMarc & (Mid(s(intA), 1, 3) & " " & Mid(s(intA), 4, 1) & "  " & Mid(s(intA), 5, Len(s(intA))))
                            Else
                                RightMarc = RightMarc & (Mid(s(intA), 1, 3) & " " & Mid(s(intA), 4, 2) & " " & Mid(s(intA), 6, Len(s(intA))))
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Function
    Public Function ConVertIsbnNo(ByVal isbn As String)
        Dim i, j, x, y As Long
        On Error Resume Next
        Dim sbtstr As String
        isbn = Trim(isbn)
        sbtstr = isbn
        isbn = ""
        ' Only digit characters survive, so hyphens, spaces and a final X go; fewer than nine
        ' digits returns the trimmed original.
        For i = 1 To Len(sbtstr)
            If IsNumeric(Mid(sbtstr, i, 1)) Then
                isbn = isbn & Mid(sbtstr, i, 1)
            End If
        Next
        If isbn = "" Or Len(isbn) < 9 Then ConVertIsbnNo = sbtstr : Exit Function
        If Mid(isbn, 1, 4) = "978-" Then
            isbn = Mid(isbn, 4)
        End If
        If Mid(isbn, 1, 3) = "978" And isbn = Replace(isbn, "-", "") And Len(isbn) = 13 Then
            ConVertIsbnNo = isbn
            Exit Function
        End If
        isbn = Replace(isbn, "-", "")
        ' A 12-digit 978 string is used as is; anything else is treated as ISBN-10, prefixed with
        ' 978 and stripped of its last digit.
        If Mid(isbn, 1, 3) = "978" And Len(isbn) = 12 Then
            isbn = isbn
        Else
            isbn = 978 & Left(isbn, Len(isbn) - 1)
        End If
        ' Odd positions weigh 1, even 3; e.g. 0306406152 becomes 978030640615, sums 27 and 22,
        ' 3*22+27 = 93, check 10-3 = 7, giving 9780306406157.
        For j = 1 To Len(isbn)
            If j Mod 2 = 0 Then
                x = x + CInt(Mid(isbn, j, 1))
            Else
                y = y + CInt(Mid(isbn, j, 1))
            End If
        Next
        If Err.Number = 0 Then
            ' Right(..., 1) makes a sum ending in 0 give check digit 0 rather than 10.
            ConVertIsbnNo = isbn & Right(10 - CInt(Right(x * 3 + y, 1)), 1)
            ' E.g. an ISBN-10 ending in X leaves nine digits and a 12-character result, so the
            ' original is returned.
            If Len(ConVertIsbnNo) <> 13 Then ConVertIsbnNo = sbtstr
        Else
            ConVertIsbnNo = sbtstr
        End If
    End Function
End Module
