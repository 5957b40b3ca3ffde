''' <summary>
''' Lists the price tables (*.xls) in the 报价 folder beside the DLL and lets the user pick the one
''' BJ quotes from. Only the OK button writes My.Settings.报价类别; cancelling or closing changes
''' nothing.
''' </summary>
Public Class 报价类别选择
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If ListBox1.SelectedItem IsNot Nothing AndAlso ListBox1.SelectedItem.ToString <> "" Then
            ' The name is stored without .xls; BJ rebuilds the path as 报价\<name>.xls.
            My.Settings.报价类别 = ListBox1.SelectedItem.ToString
            Me.Close()
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub ListBox1_DoubleClick(sender As Object, e As EventArgs) Handles ListBox1.DoubleClick
        ' A double click confirms the same way as the OK button.
        Button1_Click(sender, e)
    End Sub

    Private Sub 报价类别选择_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Path As String = 常用已封装函数.GetMyDllPath() & "报价\"
        If IO.Directory.Exists(Path) Then
            For Each s As String In IO.Directory.GetFiles(Path)
                ' Only .xls itself: a "*.xls" pattern would also match .xlsx on Windows.
                If String.Compare(IO.Path.GetExtension(s), ".xls", True) = 0 Then
                    ListBox1.Items.Add(IO.Path.GetFileNameWithoutExtension(s))
                End If
            Next
        End If
        If ListBox1.Items.Count > 0 Then
            ' The current table is chosen; a setting naming no listed table leaves nothing chosen.
            ListBox1.SelectedIndex = ListBox1.Items.IndexOf(My.Settings.报价类别)
        Else
            MsgBox("路径：" & Path & "下未检测到报价文件！")
            ' Closing here leaves My.Settings.报价类别 as it was.
            Me.Close()
        End If
    End Sub
End Class
