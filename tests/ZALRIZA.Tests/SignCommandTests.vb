' N（签名）和 AT（日期）经宿主运行：签名取自插件旁的 Name 文件夹，A4/A3 由插入点处的图框决定。
Imports System.Windows.Forms

Public Class SignCommandTests
    ''' <summary>
    ''' Same yyyy.MM.dd form that the commands write as the date text.
    ''' </summary>
    Private Shared ReadOnly Today As String = DateTime.Now.ToString("yyyy.MM.dd")

    Private Shared Sub AssertPoint(expected As Double(), actual As String)
        ' Parses "x,y[,z]" with the invariant culture and compares x and y to 6 decimal places; z
        ' is ignored.
        Dim a = actual.Split(","c).Select(Function(x) Double.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray
        Assert.Equal(expected(0), a(0), 6)
        Assert.Equal(expected(1), a(1), 6)
    End Sub

    <Fact>
    Public Sub N_InsertsChosenSignatureAndDate_A4ThenA3()
        ' A4 图框块的一条格线过 (100,10)；A3 图框块（名含 ZY_A3）插在 (500,0)，其格线过 (800,10)。
        Dim d As New Drawing("a.dwg", "TextStyleTableRecord|10|RecordName=NOTE",
                             "BlockTableRecord|20|RecordName=ZALRIZA_A4", "Line|21|Owner=20|P1=100,0,0|P2=100,30,0",
                             "BlockTableRecord|30|RecordName=ZALRIZA_ZY_A3", "Line|31|Owner=30|P1=300,0,0|P2=300,40,0",
                             "BlockReference|40|Block=20", "BlockReference|41|Block=30|Pos=500,0,0")
        Dim nameDir = Path.Combine(HostSession.PluginFolder, "Name")
        Directory.CreateDirectory(nameDir)
        Try
            ' Each name drawing holds one 15×5 line, which becomes the signature block's only
            ' entity.
            For Each n In {"张三", "李四", "基本"}
                File.WriteAllLines(Path.Combine(nameDir, n & ".dwg"), {"AUTOCAD-STAND-IN DRAWING 1", "Line" & vbTab & "10" & vbTab & "P1=0,0,0" & vbTab & "P2=15,5,0"})
            Next
            Using s As New HostSession(d.Path)
                ' 第三次在插入点提示处按 ESC：什么也不插入。
                For Each pt In {"100,10", "800,10", "ESC"}
                    s.Send("N")
                    Dim f = s.WaitForForm("请选择你的名字")
                    Dim items As List(Of String) = Nothing
                    s.OnForm(f, Sub(x)
                                    Dim lb = CType(x.Controls("ListBox1"), ListBox)
                                    items = lb.Items.Cast(Of String).OrderBy(Function(i) i).ToList
                                    lb.SelectedItem = "张三"
                                End Sub)
                    ' Only two names are listed, sorted, so the 基本 drawing is kept out of the
                    ' choice.
                    Assert.Equal({"李四", "张三"}.OrderBy(Function(i) i), items)
                    s.Press(f, "确认")
                    s.Send(pt)
                    ' The echoed reply shows the point prompt was reached, ESC included.
                    Assert.True(s.WaitFor("请选择一个插入点: " & pt))
                Next
                Assert.DoesNotContain("出错", s.Finish())
            End Using
        Finally
            Directory.Delete(nameDir, True)
        End Try
        Dim blk = d.OfType("BlockTableRecord").Single(Function(r) r.ContainsKey("RecordName") AndAlso r("RecordName") = "张三")
        Assert.Single(d.OfType("Line").Where(Function(r) r("Owner") = blk("Handle")))
        Dim refs = d.OfType("BlockReference").Where(Function(r) r("Block") = blk("Handle")).ToList
        Dim texts = d.OfType("DBText")
        ' Two references: the ESC pass inserted nothing.
        Assert.Equal(2, refs.Count)
        AssertPoint({100, 10}, refs(0)("Pos"))
        Assert.False(refs(0).ContainsKey("Scale"))
        AssertPoint({800, 10}, refs(1)("Pos"))
        ' A4 insertions stay unscaled; inside the A3 frame the block is scaled by 1.6.
        Assert.Equal("1.6,1.6,1.6", refs(1)("Scale"))
        Assert.Equal(2, texts.Count)
        AssertPoint({119.5, 11.5}, texts(0)("Pos"))
        Assert.Equal("4", texts(0)("H"))
        ' On A4 the date sits 19.5 right of and 1.5 above the picked point, at height 4. For A3
        ' each value is multiplied by 1.6: x is 800 + 31.2, y is 10 + 2.4, and the height is 6.4.
        AssertPoint({831.2, 12.4}, texts(1)("Pos"))
        Assert.Equal("6.4", texts(1)("H"))
        For Each t In texts
            Assert.Equal(Today, t("Text"))
            Assert.Equal("0.6", t("WF"))
            ' Style is the handle of the NOTE text style, and the width factor is 0.6.
            Assert.Equal("10", t("Style"))
        Next
    End Sub

    <Fact>
    Public Sub N_WithoutNameFolderOrChoice_InsertsNothing()
        Dim nameDir = Path.Combine(HostSession.PluginFolder, "Name")
        Using s As New HostSession(New Drawing("a.dwg").Path)
            s.Send("N")
            Dim box = s.WaitForForm("提示")
            ' The message names the plugin folder the command searched.
            Assert.Equal("路径：" & HostSession.PluginFolder & "/下未检测到Name文件夹！", HostSession.MessageText(box))
            s.Press(box, "OK")
            Directory.CreateDirectory(nameDir)
            Try
                File.WriteAllLines(Path.Combine(nameDir, "张三.dwg"), {"AUTOCAD-STAND-IN DRAWING 1"})
                s.Send("N")
                ' Cancelling the name choice ends the command with *取消*.
                s.Press(s.WaitForForm("请选择你的名字"), "取消")
                Assert.True(s.WaitFor("*取消*"), s.Text)
            Finally
                Directory.Delete(nameDir, True)
            End Try
            s.Finish(False)
        End Using
    End Sub

    <Fact>
    Public Sub AT_AddsDateOnlyA3WhenShortestCrossingLineIs50To60()
        ' 炸开的 A3 图框：过 (100,10) 的两条线中最短的长 56。
        Dim d As New Drawing("a.dwg", "Line|100|P1=100,0,0|P2=100,56,0", "Line|101|P1=50,10,0|P2=200,10,0")
        ' ESC at the point prompt writes no text.
        d.Run("AT", "ESC")
        Assert.Empty(d.OfType("DBText"))
        ' The date lands 2.4 right of and 2.4 above the point, at height 6.4, the same height N
        ' uses in an A3 frame.
        d.Run("AT", "100,10")
        Dim t = d.OfType("DBText").Single
        AssertPoint({102.4, 12.4}, t("Pos"))
        Assert.Equal("6.4", t("H"))
        Assert.Equal(Today, t("Text"))
        ' AT writes the date only; no signature block is inserted.
        Assert.Empty(d.OfType("BlockReference"))
    End Sub
End Class
