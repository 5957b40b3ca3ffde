' Lists PDF file names from a server's "pdf" folder and lets the user open them or copy them into
' a local folder. When the form loads, it moves itself to the lower-right corner of the screen and
' searches with FindFileName, which a caller sets before showing the form. FindPDF gets the whole
' folder listing over FTP through ReTurnFTPFileString, keeps the names that contain the search
' text, and puts them in the sorted list box. The title then shows how many names matched. Opening
' and exporting files use the UNC path \\server\pdf\name, built from the same PDF服务器 setting, so
' the FTP folder and the file share must be the same folder.
Imports System.IO
Imports System.Net
Imports System.Text

Public Class PDF窗体

    ''' <summary>
    ''' Search text run automatically on Load. If it is empty or shorter than three characters, no
    ''' search runs and the title stays "PDF".
    ''' </summary>
    Public FindFileName As String = ""

    Private Sub PDF窗体_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Puts the window flush against the bottom-right corner of the screen's working area,
        ' which excludes the taskbar.
        Me.Location = New Point(My.Computer.Screen.WorkingArea.Right - Me.Width, My.Computer.Screen.WorkingArea.Bottom - Me.Height)
        ListBox1.Items.Clear()
        ' Sorting keeps the results alphabetical whatever order the FTP listing returns.
        ListBox1.Sorted = True
        FindPDF(FindFileName)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Only the trimmed length is checked; FindPDF then matches the untrimmed text, including
        ' any spaces.
        If Len(Trim(TextBox1.Text)) >= 3 Then
            Call FindPDF(TextBox1.Text)
        Else
            MsgBox("关键字长度至少三位数!", MsgBoxStyle.OkOnly, "提示")
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Public Sub FindPDF(FindStr As String)
        ListBox1.Items.Clear()
        ' Search text containing "Drawing" (case-sensitive) or shorter than three characters skips
        ' the FTP call, leaves the list empty and returns focus to the text box.
        If Not FindStr.Contains("Drawing") And Len(FindStr) >= 3 Then
            Dim AddStr As String = ReTurnFTPFileString()
            Dim array() As String
            ' The listing arrives with its line breaks already replaced by commas, so each element
            ' is one file name.
            array = AddStr.Split(",")
            For Each item In array
                ' Both sides are upper-cased, so matching ignores case; Like wildcards in the
                ' search text ("*", "?", "#") still act as patterns, and "[" is matched as itself.
                If item.ToUpper Like "*" & FindStr.ToUpper.Replace("[", "[[]") & "*" Then
                    ' With CheckBox1 unchecked, names containing "(" are left out; with it
                    ' checked, every match is listed.
                    If CheckBox1.Checked = False Then
                        If item.Contains("(") = False Then ListBox1.Items.Add(item)
                    Else
                        ListBox1.Items.Add(item)
                    End If

                ElseIf item Like "*" & FindStr.Replace("[", "[[]") & "*" Then
                    If CheckBox1.Checked = False Then
                        If item.Contains("(") = False Then ListBox1.Items.Add(item)
                    Else
                        ListBox1.Items.Add(item)
                    End If
                End If
            Next
            ' The title shows the match count, for example "PDF(12)".
            Me.Text = "PDF(" & ListBox1.Items.Count & ")"
            ListBox1.Focus()
        Else
            Me.Text = "PDF"
            TextBox1.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Returns the directory listing as one comma-separated string. On any error it shows the
    ''' message and returns "", which FindPDF splits into a single empty element.
    ''' </summary>
    Public Function ReTurnFTPFileString()
        Try
            Dim url As String = "ftp://" & My.Settings.PDF服务器 & "/pdf/"
            Dim responseString As String
            Dim request As FtpWebRequest = WebRequest.Create(url)
            request.UseBinary = True
            request.Credentials = New NetworkCredential("<FTP_USER>", "<FTP_PASSWORD>")
            ' ListDirectory returns bare file names, one per line, with no size or date columns.
            request.Method = WebRequestMethods.Ftp.ListDirectory


            Dim ftpResponse As FtpWebResponse = request.GetResponse
            Dim responseStream As Stream = ftpResponse.GetResponseStream

            Dim reader As StreamReader = New StreamReader(responseStream, Encoding.UTF8)

            responseString = reader.ReadToEnd
            reader.Close()
            responseStream.Close()
            ftpResponse.Close()

            ' Only CR LF pairs are replaced by commas, so the listing must use CR LF line ends.
            Return responseString.Replace(vbNewLine, ",")
        Catch ex As System.Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
            Return ""
        End Try
    End Function

    Private Sub ListBox1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDoubleClick
        If e.Button = MouseButtons.Left Then
            ' The clipboard is cleared first. If opening fails, it stays empty; on success it
            ' receives the name without its extension, so "A123.pdf" gives "A123".
            Clipboard.Clear()
            Dim PdfPath As String = "\\" & My.Settings.PDF服务器 & "\pdf\" & ListBox1.SelectedItem
            Try
                ' Process.Start hands the path to the shell, which opens the file in its
                ' associated application.
                Process.Start(PdfPath)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
                Exit Sub
            End Try

            Clipboard.SetText(Path.GetFileNameWithoutExtension(PdfPath))
        End If
    End Sub

    Private Sub ListBox1_MouseClick(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseClick

    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        For i As Integer = 0 To ListBox1.SelectedItems.Count - 1
            ' Only the first selected name goes to the clipboard, with its last four characters
            ' cut off ("A123.pdf" gives "A123"). Every selected file is opened, and a failure on
            ' one shows a message and moves on to the next.
            If i = 0 Then
                Clipboard.Clear()
                Clipboard.SetText(Mid(ListBox1.SelectedItems(0).ToString, 1, Len(ListBox1.SelectedItems(0).ToString) - 4))
            End If
            Try
                Process.Start("\\" & My.Settings.PDF服务器 & "\pdf\" & ListBox1.SelectedItems(i).ToString)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Handles ToolStripMenuItem2 (the export item). It copies each selected file from the share
    ''' into the chosen folder, overwriting files with the same name. The first exception stops the
    ''' loop, and files already copied stay in place.
    ''' </summary>
    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem2.Click
        Try
            If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then
                Dim Directory As String
                Directory = FolderBrowserDialog1.SelectedPath
                Directory = Directory & "\"
                Dim Filename, newFilename As String
                For i As Integer = ListBox1.SelectedItems.Count - 1 To 0 Step -1
                    Filename = "\\" & My.Settings.PDF服务器 & "\pdf\" & ListBox1.SelectedItems(i).ToString
                    newFilename = Directory & ListBox1.SelectedItems(i).ToString
                    File.Copy(Filename, newFilename, True)
                Next
                MsgBox("PDF文件已复制完成!", MsgBoxStyle.OkOnly, "提示")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub

    Private Sub ListBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDown
        If e.Button = MouseButtons.Right Then
            ' Right-clicking does not change the selection, so the labels reflect the existing
            ' selection. Any count other than one is appended, for example "打开文件(3)".
            ContextMenuStrip1.Show(ListBox1, New Point(e.X, e.Y))
            If ListBox1.SelectedItems.Count = 1 Then
                ToolStripMenuItem1.Text = "打开文件"
                ToolStripMenuItem2.Text = "导出PDF"
            Else
                ToolStripMenuItem1.Text = "打开文件(" & ListBox1.SelectedItems.Count & ")"
                ToolStripMenuItem2.Text = "导出PDF(" & ListBox1.SelectedItems.Count & ")"
            End If
        End If
    End Sub

    Private Sub PDF窗体_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress

    End Sub
End Class
