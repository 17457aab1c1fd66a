''' <summary>CheckErr's message boxes, read and closed from a timer that ticks inside their modal loop.</summary>
Public Class KeyStatusTests
    ''' <summary>The text of the message box with that caption that the action shows, or Nothing.</summary>
    Public Shared Function MessageOf(ByVal caption As String, ByVal action As Action) As String
        Dim text As String = Nothing
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = caption)
                                   If box Is Nothing Then Return
                                   text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                   box.Close()
                               End Sub
        timer.Start()
        action()
        timer.Stop()
        Return text
    End Function

    Private Function Shown(ByVal code As Integer) As String
        Return MessageOf("信息提示", Sub() Assert.Equal("", CheckErr(code)))
    End Function

    <Fact>
    Public Sub EachCodeIsExplained()
        Assert.Equal("对不起，校验PIN密码失败！", Shown(PIN_ERR))
        Assert.Equal("对不起，设备未打开！", Shown(OPENNOT_ERR))
        Assert.Equal("密码错误！", Shown(-8))
        Assert.Equal("对不起，未知错误码！99", Shown(99))
        Assert.Null(Shown(OP_OK))
    End Sub
End Class
