''' <summary>
''' Dialog that lists the signature DWGs in the Name folder. A choice made by button, Space key or
''' click writes its full path to InsertNamePath and closes the dialog, while Button2 closes it
''' without setting the path.
''' </summary>
Public Class 签名窗体
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' With nothing selected this does nothing, so the dialog stays open.
        If ListBox1.SelectedItem IsNot Nothing AndAlso ListBox1.SelectedItem.ToString <> "" Then
            InsertNamePath = GetMyDllPath() & "Name\" & ListBox1.SelectedItem.ToString & ".dwg"
            Me.Close()
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub ListBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ListBox1.KeyPress
        If e.KeyChar = ChrW(Keys.Space) Then
            Button1_Click(sender, e)
        End If
    End Sub

    Private Sub ListBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDown
        Button1_Click(sender, e)
    End Sub

    Private Sub 签名窗体_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Path As String = GetMyDllPath() & "Name\"
        Dim MyFiles As IReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Path)
        If MyFiles.ToArray.Count > 0 Then
            For Each s As String In MyFiles
                s = IO.Path.GetFileName(s)
                ' Non-DWG files and the 基本 drawing are not offered; the extension is stripped
                ' case-insensitively for display and added back in Button1_Click.
                If Not s.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then Continue For
                s = Replace(s, ".dwg", "", Compare:=CompareMethod.Text)
                If s = "基本" Then Continue For
                ListBox1.Items.Add(s)
            Next
        Else
            ' Only an empty folder shows this message; a folder holding no DWG files opens with an
            ' empty list.
            MsgBox("路径：" & Path & "下未检测到文件！")
            Me.Close()
        End If
    End Sub
End Class
