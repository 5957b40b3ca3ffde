''' <summary>
''' Asks for the die category of MJNEW: sets MouldLB to 平模 or 分流模 on OK. Closing without OK
''' leaves MouldLB as it was.
''' </summary>
Public Class 模具类别选择窗体

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' With neither button checked, OK does nothing.
        If RadioButton1.Checked Then
            MouldLB = "平模"
        ElseIf RadioButton2.Checked Then
            MouldLB = "分流模"
        Else
            Exit Sub
        End If
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub 模具类别选择窗体_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The current category is preselected; any other value (错误, empty) checks neither.
        If MouldLB = "平模" Then
            RadioButton1.Checked = True
        ElseIf MouldLB = "分流模" Then
            RadioButton2.Checked = True
        End If
    End Sub
End Class
