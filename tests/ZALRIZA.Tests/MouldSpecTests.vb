' MJNEW（模具规格）经宿主运行：图框检查后，模具规格窗体按 常规.xls 显示机台、模具规格、类别和档次。
Imports System.Windows.Forms

Public Class MouldSpecTests
    Private Shared Function Checked(f As Form) As String()
        ' Only radio buttons placed directly in the form's top-level group boxes are read.
        Return f.Controls.OfType(Of GroupBox).SelectMany(Function(g) g.Controls.OfType(Of RadioButton)).Where(Function(r) r.Checked).Select(Function(r) r.Text).ToArray
    End Function

    ' 运行 MJNEW，返回模具规格窗体显示的：选中的单选项、模具规格、档次。
    Private Shared Function Spec(s As HostSession) As String
        Dim f = s.WaitForForm("模具规格")
        Dim shown = ""
        ' shown is set on the UI thread. OnForm waits for that to finish, so the value is ready on
        ' the next line.
        s.OnForm(f, Sub(x) shown = String.Join(",", Checked(x)) & "|" & x.Controls("ComboBox1").Text & "|" & x.Controls("ComboBox2").Text)
        ' Closing the form lets MJNEW finish, so QUIT can then be read.
        s.Press(f, "关闭")
        Return shown
    End Function

    <Fact>
    Public Sub MJNEW_ShowsSpecFromPriceTable()
        ' 与关闭时检测无误的图相同：图框 20，框内 1 层上 20×10 的截面。
        Using s As New HostSession(StartClassTests.Frame("A-001", "0.542").Path)
            ' "20" picks the frame by its handle.
            s.Send("MJNEW", "20")
            Assert.Equal("平模,600T|Φ150×50|B", Spec(s))
            s.Finish(False)
        End Using
    End Sub

    <Fact>
    Public Sub MJNEW_RegionAsksDieType()
        ' The extra region on layer 1 is a second section, so area and weight fail the check and
        ' the die type has to be asked for.
        Dim d = StartClassTests.Frame("A-001", "0.542", "Region|301|LayerName=1|Verts=150,100;160,100;160,110;150,110|Bulges=0;0;0;0")
        Using s As New HostSession(d.Path)
            s.Send("MJNEW", "20")
            Dim found = s.WaitForForm("提示")
            Assert.Equal("A-001面积不对!A-001重量不对(重量应为:0.271kg/m,检测到2个截面)!", HostSession.MessageText(found))
            s.Press(found, "OK")
            Dim ask = s.WaitForForm("请选择模具类别")
            ' Choosing RadioButton2 makes the form show 分流模 as the die type.
            s.OnForm(ask, Sub(x) CType(x.Controls.Find("RadioButton2", True)(0), RadioButton).Checked = True)
            s.Press(ask, "确定")
            Assert.StartsWith("分流模,", Spec(s))
            ' The close confirmation is answered "Yes", because the drawing check runs again at
            ' close.
            s.Finish(False, True)
        End Using
    End Sub

    <Fact>
    Public Sub MJNEW_RejectsWrongPicks()
        ' 300 不是图框；400 是没有 BSTH 属性的图框。
        Dim d = StartClassTests.Frame("A-001", "0.542", "Line|300|P2=10,0,0", "BlockReference|400|Block=10|Pos=400,0,0", "AttributeReference|401|Owner=400|AttTag=WD|Text=1|Pos=600,20,0")
        Using s As New HostSession(d.Path)
            ' Both picks are queued together. The message box has to be dismissed before the host
            ' can go on, and the command-line rejection is then checked in the output Finish
            ' returns.
            s.Send("MJNEW", "300", "MJNEW", "400")
            Dim box = s.WaitForForm("提示")
            Assert.Equal("图框未包含本司图号!", HostSession.MessageText(box))
            s.Press(box, "OK")
            Assert.Contains("你选择的图框不对!", s.Finish(False))
        End Using
    End Sub
End Class
