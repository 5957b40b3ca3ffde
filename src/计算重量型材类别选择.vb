''' <summary>
''' Asks AS for the profile category written to the frame's LB attribute: sets XClB to the chosen
''' or typed category on OK, and leaves it empty ("") on cancel or close, which AS reports as a
''' cancel. The drawing check skips a category containing 胶条 as a strip.
''' </summary>
Public Class 计算重量型材类别选择
    Private Confirmed As Boolean = False

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' With an empty category, OK does nothing.
        Dim s As String = Trim(ComboBox1.Text)
        If s <> "" Then
            XClB = s
            Confirmed = True
            Me.Close()
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub 计算重量型材类别选择_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not Confirmed Then
            XClB = ""
        End If
    End Sub
End Class
