' PDF 命令（合并图纸.PDF、PDF窗体）经宿主运行，列表来自本机真实的 FTP 服务器（.ci/run 启动）。
Imports System.Windows.Forms

Public Class PdfCommandTests
    <Fact>
    Public Sub Pdf_ListsDrawingPdfAndFinds()
        Dim served = "/127.0.0.1/pdf"
        Directory.CreateDirectory(served)
        ' The extra names give each check a near miss: a numbered copy of A-001, and a name with a
        ' bracket that a pattern match would misread.
        For Each n In {"A-001.pdf", "A-001(1).pdf", "B-002.pdf", "C-003[1].pdf"}
            File.WriteAllText(Path.Combine(served, n), "%PDF-1.4")
        Next
        Using s As New HostSession(New Drawing("A-001.dwg").Path)
            s.Send("PDF")
            Dim f = s.WaitForForm("PDF(1)")
            ' Read through f.Invoke so the list box is read on the form's own thread.
            Dim names = Function() String.Join(",", f.Controls.OfType(Of ListBox).First.Items.Cast(Of String))
            ' The first list holds only the PDF named like the open drawing, so the (1) copy is
            ' left out.
            Assert.Equal("A-001.pdf", f.Invoke(names))
            s.OnForm(f, Sub(x) x.Controls.OfType(Of TextBox).First.Text = "b-0")
            ' Lower-case "b-0" finds B-002.pdf, so the search ignores case.
            s.Press(f, "查找")
            Assert.Equal("B-002.pdf", f.Invoke(names))
            ' 查找文字里的“[”按字面匹配
            s.OnForm(f, Sub(x) x.Controls.OfType(Of TextBox).First.Text = "003[")
            s.Press(f, "查找")
            Assert.Equal("C-003[1].pdf", f.Invoke(names))
            s.Press(f, "退出")
            s.Finish(False)
        End Using
    End Sub
End Class
