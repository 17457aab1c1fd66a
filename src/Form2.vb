''' <summary>
''' Colours the RichTextBox text once when the form loads: the first three characters and the three
''' after each line feed turn blue, and each "■" turns red with the character after it. The
''' selection is then cleared so that no text stays highlighted.
''' </summary>
Public Class Form2

    Private Sub Form2_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
    End Sub

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim k As Long
        RichTextBox1.SelectionStart = 0
        RichTextBox1.SelectionLength = 3
        RichTextBox1.SelectionColor = Color.Blue
        For k = 0 To RichTextBox1.TextLength - 1
            ' The loop index counts from zero, as SelectionStart does, while Mid counts from one,
            ' so the same character is read at k + 1.
            If Mid(RichTextBox1.Text, k + 1, 1) = "■" Then
                RichTextBox1.SelectionStart = k
                RichTextBox1.SelectionLength = 2
                RichTextBox1.SelectionColor = Color.Red
            End If
            If Mid(RichTextBox1.Text, k + 1, 1) = vbLf Then
                RichTextBox1.SelectionStart = k + 1
                RichTextBox1.SelectionLength = 3
                RichTextBox1.SelectionColor = Color.Blue
            End If
        Next
        RichTextBox1.SelectionStart = 0
        RichTextBox1.SelectionLength = 0
        RichTextBox1.Refresh()
    End Sub
End Class
