<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs as a person reaches them in the main window, the search jobs against the catalogue
''' stand-in, which the program reaches through a proxy pointed at it.
''' </summary>
Public Class FormJobsTests
    ''' <summary>
    ''' Runs once before the first test of the class. It starts the catalogue server on port 8932 in
    ''' a background thread and gives the listener half a second to open. It then points the default
    ''' proxy at that server and shows the main window, so its Load handler has run before any test
    ''' touches a control.
    ''' </summary>
    Shared Sub New()
        Dim server As New Threading.Thread(Sub() OpacServer.Serve(8932)) With {.IsBackground = True}
        server.Start()
        Threading.Thread.Sleep(500)
        PointProxyAt(8932)
        My.MyProject.Forms.Form1.Show()
    End Sub

    Private Shared Sub PointProxyAt(ByVal port As Integer)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", port)
    End Sub

    Private ReadOnly Property Main As Form1
        Get
            Return My.MyProject.Forms.Form1
        End Get
    End Property

    ''' <summary>
    ''' Fills the window as a person would and clicks Button1. The result is the 200 line that
    ''' Button1 listed for each record found, in the order the server returned them.
    ''' </summary>
    Private Function Search(ByVal index As Integer, ByVal term As String) As String()
        Main.TextBox7.Text = ""
        Main.ComboBox1.SelectedIndex = index
        Main.TextBox1.Text = term
        Main.Button1.PerformClick()
        Return Main.ListBox1.Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>
    ''' ShowMarc opens a new Form2 for each preview and earlier ones stay open, so the last one
    ''' opened is the one just shown.
    ''' </summary>
    Private Function Preview() As RichTextBox
        Return Application.OpenForms.OfType(Of Form2)().Last().RichTextBox1
    End Function

    <Fact>
    Public Sub StartSelectsTheCatalogue()
        Assert.Equal("NLC01", NLCDB)
    End Sub

    <Fact>
    Public Sub SearchListsEveryRecordFoundAndPreviewsEach()
        Dim titles = Search(1, "山水")
        Assert.Equal(3, titles.Length)
        Dim books = {"山水之间", "山水画技法", "江南山水游记"}
        ' The hits come back in catalogue order, so the record at list position i carries the
        ' system number ending in i + 1.
        For i = 0 To 2
            Assert.Contains(books(i), titles(i))
            ' Setting SelectedIndex raises SelectedIndexChanged, which opens a preview of
            ' records(i).
            Main.ListBox1.SelectedIndex = i
            Assert.Contains("200 1_ ■a" & books(i), Preview().Text)
            Assert.Contains("001 __ 01200010" & (i + 1), Preview().Text)
        Next
        Assert.Equal({"200 1_ ■a城市记忆■f赵刚著"}, Search(2, "赵刚"))
    End Sub

    <Fact>
    Public Sub SystemNumberFetchesThatRecord()
        Assert.Equal({"200 1_ ■a江南山水游记■f陈静著"}, Search(4, "12000103"))
    End Sub

    <Fact>
    Public Sub OldIsbnFindsTheRecordUnderItsNewForm()
        ' ConVertIsbnNo turns the ten-digit form into 9787532145676 before the search. The
        ' server's ISB match compares digits only, so the hyphens in the stored 010 don't matter.
        Assert.Equal({"200 1_ ■a山水之间■f李明著"}, Search(3, "7-5321-4567-0"))
    End Sub

    ''' <summary>
    ''' Tags, indicators and data are run together as RightMarc receives them; the next test expects
    ''' the 090 line dropped and the dashes in 100 turned into spaces.
    ''' </summary>
    Private ReadOnly Pasted As String() = {"001012000201", "010  |a978-7-5321-4567-6|dCNY28.00", "090  |aI267/1",
        "100  |a20200315d2020----em-y0chiy50------ea", "1010 |achi", "102  |aCN|b310000", "105  |ay   z   000yy", "106  |ar",
        "2001 |a山水之间|f李明著", "210  |a上海|c上海文艺出版社|d2020", "215  |a256页|d21cm", "330  |a散文三十篇", "690  |aI267.4|v5", "7010 |a李明|4著"}

    <Fact>
    Public Sub PastedMarcIsPreviewedWithTagsBlueAndSubfieldCodesRed()
        ' The window is shared by all tests, and tags listed in TextBox7 are left out of the
        ' record, so it is cleared first.
        Main.TextBox7.Text = ""
        Main.TextBox2.Lines = Pasted
        Main.Button2.PerformClick()
        Dim box As RichTextBox = Preview()
        Dim shown As String = box.Text
        Assert.Contains("200 1_ ■a山水之间■f李明著", shown)
        Assert.Contains("100 __ ■a20200315d2020    em y0chiy50      ea", shown)
        Assert.DoesNotContain("090", shown)
        ' The tag must be blue, the subfield mark and code red, and the data after them neither
        ' colour.
        box.Select(shown.IndexOf("200 1_"), 3)
        Assert.Equal(Drawing.Color.Blue, box.SelectionColor)
        box.Select(shown.IndexOf("■a山水"), 2)
        Assert.Equal(Drawing.Color.Red, box.SelectionColor)
        box.Select(shown.IndexOf("山水"), 2)
        Assert.NotEqual(Drawing.Color.Red, box.SelectionColor)
        Assert.NotEqual(Drawing.Color.Blue, box.SelectionColor)
    End Sub

    <Fact>
    Public Sub TagsInTextBox7AreLeftOut()
        Main.TextBox7.Text = "330 690"
        Main.TextBox2.Lines = Pasted
        Main.Button2.PerformClick()
        Dim shown As String = Preview().Text
        ' A line feed before each tag pins the match to the start of a line.
        Assert.Contains(vbLf & "215 ", shown)
        Assert.DoesNotContain(vbLf & "330 ", shown)
        Assert.DoesNotContain(vbLf & "690 ", shown)
    End Sub

    <Fact>
    Public Sub TermFoundNowhereGivesNothing()
        Assert.Equal("", FindCyriZo("无此书", "WRD", NLCDB))
    End Sub

    <Fact>
    Public Sub UnreachableCatalogueIsReported()
        Csurl = ""
        ' Nothing listens on port 1, so FindMarc reaches no server. MessageOf reads and closes the
        ' error box, and FindMarc returns the empty string.
        PointProxyAt(1)
        Try
            Assert.Equal("对不起,目前访问不到国图服务器OPAC网站咯,歇歇再试吧",
                KeyStatusTests.MessageOf("错误提示", Sub() Assert.Equal("", FindMarc(12000103, NLCDB))))
        Finally
            ' Restoring the proxy keeps later tests reaching the server on 8932.
            PointProxyAt(8932)
        End Try
    End Sub
End Class
