Public Class Form1
    ' The records of the last search, in the order ListBox1 lists them.
    Private records As New Collections.Generic.List(Of String)

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        checkDog()
        ComboBox1.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' SYS fetches one record by its number, ISB first turns an old ISBN into its 13-digit form;
    ''' every record found is listed by its 200 line.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim found As String, index As String = Strings.Left(ComboBox1.Text, 3)
        Select Case index
            Case "SYS" : found = FindMarc(Val(TextBox1.Text), NLCDB)
            Case "ISB" : found = FindCyriZo(ConVertIsbnNo(TextBox1.Text), "ISB", NLCDB)
            Case Else : found = FindCyriZo(TextBox1.Text, index, NLCDB)
        End Select
        records.Clear()
        ListBox1.Items.Clear()
        For Each record As String In Split(found, "|")
            If record <> "" Then
                records.Add(record)
                ListBox1.Items.Add(Array.Find(Split(MarcToTiaomu(record), vbCrLf), Function(line) line.StartsWith("200")) & "")
            End If
        Next
        If records.Count = 0 Then MsgBox("没有检索到记录", MsgBoxStyle.Information, "信息提示")
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        If ListBox1.SelectedIndex >= 0 Then ShowMarc(records(ListBox1.SelectedIndex))
    End Sub

    ''' <summary>
    ''' TextBox2 joins its lines with LF alone under Mono; RightMarc needs each line to end in CR.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim marc As String = TiaomuToMarc(RightMarc(Join(TextBox2.Lines, vbCrLf)))
        If marc = "" Then
            MsgBox("MARC字段不够,生成不了记录", MsgBoxStyle.Information, "信息提示")
        Else
            ShowMarc(marc)
        End If
    End Sub

    Private Sub ShowMarc(ByVal marc As String)
        Dim preview As New Form2
        preview.RichTextBox1.Text = MarcToTiaomu(marc)
        preview.Show()
    End Sub
End Class
