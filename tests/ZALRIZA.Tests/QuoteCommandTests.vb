' BJ（报价）经宿主运行：1 按图框的 WD/ZL 查 常规.xls 画模具费框，2 按所选型材写重量/外接圆/开模费/机台，
' 3 汇总开模费文字，Set 用 报价类别选择 换价格表。
Imports System.Windows.Forms

Public Class QuoteCommandTests
    ' A4 图框 70（块名含 ZALRIZA，297×210，WD 50、ZL 2.5、BL 1:1、BC 0），其检查框内 1 层上一个 40×20 的闭合型材 80；
    ' A3 图框 170（块名另含 A3，420×297，插在 500,0）及其型材 180。按 常规.xls 平模，两者都是 600T、800。
    Private Shared Function Frames() As Drawing
        ' Rows read Type|Handle|Key=Value, and attributes hang on their frame through Owner. The
        ' A3 frame's WD carries a %%C prefix, yet both frames price at 800, so the prefix is
        ' dropped before the lookup.
        Return New Drawing("a.dwg", "LayerTableRecord|50|RecordName=1",
            "BlockTableRecord|60|RecordName=ZALRIZA_A4", "Polyline|61|Owner=60|Verts=0,0;297,0;297,210;0,210|Bulges=0;0;0;0|IsClosed=True",
            "BlockReference|70|Block=60", "AttributeReference|71|Owner=70|AttTag=WD|Text=50|Pos=200,20,0",
            "AttributeReference|72|Owner=70|AttTag=ZL|Text=2.5|Pos=200,15,0", "AttributeReference|73|Owner=70|AttTag=BL|Text=1:1|Pos=200,10,0",
            "AttributeReference|74|Owner=70|AttTag=BC|Text=0|Pos=200,5,0",
            "Polyline|80|LayerName=1|Verts=100,100;140,100;140,120;100,120|Bulges=0;0;0;0|IsClosed=True",
            "BlockTableRecord|160|RecordName=ZALRIZA_A3", "Polyline|161|Owner=160|Verts=0,0;420,0;420,297;0,297|Bulges=0;0;0;0|IsClosed=True",
            "BlockReference|170|Block=160|Pos=500,0,0", "AttributeReference|171|Owner=170|AttTag=WD|Text=%%C50|Pos=800,20,0",
            "AttributeReference|172|Owner=170|AttTag=ZL|Text=2.5|Pos=800,15,0", "AttributeReference|173|Owner=170|AttTag=BL|Text=1:1|Pos=800,10,0",
            "AttributeReference|174|Owner=170|AttTag=BC|Text=0|Pos=800,5,0",
            "Polyline|180|LayerName=1|Verts=750,200;790,200;790,220;750,220|Bulges=0;0;0;0|IsClosed=True")
    End Function

    ' 各文字：内容@对齐点（左基线文字为插入点）/字高，数取 3 位小数。
    Private Shared Function Texts(d As Drawing) As List(Of String)
        ' Keeps the first two comma-separated numbers, each rounded to 3 places, so
        ' "258.5,32.25,0" becomes "258.5,32.25" and a lone height such as "3.2" stays as it is.
        Dim n = Function(s As String) String.Join(",", s.Split(","c).Take(2).Select(Function(x) Math.Round(Double.Parse(x, Globalization.CultureInfo.InvariantCulture), 3)))
        Return d.OfType("DBText").Select(Function(r) r("Text") & "@" & n(If(r.ContainsKey("Align"), r("Align"), r("Pos"))) & "/" & n(r("H"))).ToList
    End Function

    <Fact>
    Public Sub BJ1_DrawsFeeBoxForA4AndA3_ThenRewritesItForBC1()
        Dim d = Frames()
        Dim text = d.Run("BJ", "1", "70", "BJ", "1", "170")
        ' Splitting on the success message gives one piece more than the number of times it
        ' appears, so 3 pieces mean both quotes succeeded.
        Assert.Equal(2, text.Split({"报价(常规)成功!"}, StringSplitOptions.None).Length - 1)
        ' A4：框右下角在 (297-12, 0+28)；A3：在 (920-19.2, 0+44.8)，各尺寸 ×1.6。
        Assert.Equal({"模具费@258.5,32.25/3.2", "￥@269.5,32.25/3.2", "800@271,32.25/3.2",
                      "模具费@858.4,51.6/5.12", "￥@876,51.6/5.12", "800@878.4,51.6/5.12"}, Texts(d))
        ' Worked A3 case: the A4 label at x 258.5 is 26.5 left of the box corner at 285 and 4.25
        ' above 28. Scaled by 1.6 this gives 900.8 − 42.4 = 858.4 and 44.8 + 6.8 = 51.6, with
        ' height 3.2 × 1.6 = 5.12. Each box is drawn with 3 lines.
        Assert.Equal(6, d.OfType("Line").Count)
        ' 框已在：再报价只改框里的字（BC 改为 1：改模费、****），不再画框。
        File.WriteAllText(d.Path, File.ReadAllText(d.Path).Replace("Pos=200,5,0" & vbTab & "Text=0", "Pos=200,5,0" & vbTab & "Text=1"))
        d.Run("BJ", "1", "70")
        ' Still 6: an existing box is rewritten, not drawn again.
        Assert.Equal(6, d.OfType("Line").Count)
        ' The first three texts belong to the A4 box.
        Assert.Equal({"改模费", "￥", "****"}, d.OfType("DBText").Take(3).Select(Function(r) r("Text")))
    End Sub

    <Fact>
    Public Sub BJ1_PriceNotInTable_MasksFeeInBox()
        Dim d = Frames()
        d.Run("BJ", "1", "70")
        ' 框已在，WD 改为 5000（超出价格表）：BC 0 的框里 800 改为 ****。
        File.WriteAllText(d.Path, File.ReadAllText(d.Path).Replace("Pos=200,20,0" & vbTab & "Text=50", "Pos=200,20,0" & vbTab & "Text=5000"))
        d.Run("BJ", "1", "70")
        ' Only the amount is masked; with BC still 0 the label stays 模具费.
        Assert.Equal({"模具费", "￥", "****"}, d.OfType("DBText").Take(3).Select(Function(r) r("Text")))
    End Sub

    <Fact>
    Public Sub BJ1_FrameWithoutBC_ShowsMessage()
        Dim d = Frames()
        ' Dropping the row that starts with the type and handle 74 removes the BC attribute.
        File.WriteAllLines(d.Path, File.ReadAllLines(d.Path).Where(Function(l) Not l.StartsWith("AttributeReference" & vbTab & "74" & vbTab)))
        Using s As New HostSession(d.Path)
            s.Send("BJ", "1", "70")
            Dim box = s.WaitForForm("提示")
            Assert.Contains("BC", HostSession.MessageText(box))
            s.Press(box, "OK")
            s.Finish()
        End Using
    End Sub

    <Fact>
    Public Sub BJ2_WritesFourTextsAtPoint_AskingAgainForNonNumericHeight()
        Dim d = Frames()
        ' Replies: mode 2, section 80, a rejected height, an empty height that takes the default
        ' 5, then the insertion point.
        Dim text = d.Run("BJ", "2", "80", "abc", "", "400,100")
        Assert.Contains("请输入字体高度(5): abc" & vbLf & "你输入的字体高度必须为数字！" & vbLf & "请输入字体高度(5): " & vbLf, text)
        Assert.Contains("报价(常规)成功!", text)
        ' 40×20：面积 800 → 2.168 KG/M，外接圆 √2000；字高 5，行距 5×1.35。
        Assert.Equal({"重量:2.168KG/M@400,120.25/5", "外接圆:44.72MM@400,113.5/5", "开模费:800RMB@400,106.75/5", "机台:600T(Φ150×50)@400,100/5"}, Texts(d))
    End Sub

    <Fact>
    Public Sub BJ3_TotalsFeeTextsAndWritesSummaryOnYes()
        ' The two fee texts hold the amounts 800, 1300 and 2000, which gives 3 sets and 4100 in
        ' all. The weight text is not selected, so ALL finds 2.
        Dim d As New Drawing("a.dwg", "DBText|100|Pos=0,5,0|H=3.5|Text=开模费:800RMB", "DBText|101|Pos=0,10,0|H=3.5|Text=开模费:1300RMB+2000RMB",
                             "DBText|102|Pos=0,20,0|H=3.5|Text=重量:2.168KG/M")
        Using s As New HostSession(d.Path)
            s.Send("BJ", "3", "ALL")
            s.Press(s.WaitForForm("是否输出到图纸?"), "Yes")
            s.Send("50,50")
            Dim text = s.Finish()
            Assert.Contains("请选择报价文字: ALL" & vbLf & "找到 2 个", text)
            Assert.Contains("总价输出成功!", text)
        End Using
        ' 字高 = 2 × 报价字体高度 (5)，两行相距 10 × 1.7。
        Assert.Equal({"开模3套,总价4100RMB(不含税,实际开模费以开模图报价为准)!@50,67/10", "星河铝业有限公司开模费报价汇总@50,50/10"}, Texts(d).Skip(3))
    End Sub

    <Fact>
    Public Sub BJSet_ChosenTableNamesNextQuote_EscEnds()
        Dim d = Frames()
        ' A copy of 常规.xls under another name shows up as a second category with the same prices.
        Dim second = Path.Combine(HostSession.PluginFolder, "报价", "常规2.xls")
        File.Copy(Path.Combine(HostSession.PluginFolder, "报价", "常规.xls"), second, True)
        Try
            Using s As New HostSession(d.Path)
                s.Send("BJ", "Set")
                Dim f = s.WaitForForm("报价类别")
                Dim items As String() = Nothing, chosen = ""
                ' Reads the sorted list and the preselected item before switching to 常规2.
                s.OnForm(f, Sub(x)
                                Dim lb = CType(x.Controls("ListBox1"), ListBox)
                                items = lb.Items.Cast(Of String).OrderBy(Function(i) i).ToArray
                                chosen = CStr(lb.SelectedItem)
                                lb.SelectedItem = "常规2"
                            End Sub)
                s.Press(f, "确认")
                Assert.Equal({"常规", "常规2"}, items)
                Assert.Equal("常规", chosen)
                ' After Set the mode prompt returns. The quote on frame 70 then uses 常规2, and a
                ' second BJ is cancelled with ESC.
                s.Send("1", "70", "BJ", "ESC")
                Dim text = s.Finish()
                ' 默认方式是上次用的 1 或 2。
                Assert.Matches("\(Set\)\] <\d>: Set\n请选择报价方式 \[图框\(1\)/图形\(2\)/总价\(3\)/设置\(Set\)\] <\d>: 1\n", text)
                Assert.Contains("报价(常规2)成功!", text)
                Assert.Contains(">: ESC" & vbLf & "*取消*" & vbLf & "命令: QSAVE", text)
            End Using
        Finally
            File.Delete(second)
            Global.ZALRIZA.My.MySettings.Default.报价类别 = "常规"   ' 设置只在本进程内存中：还原给后面的测试
        End Try
        ' Only the one quote drew a box, so there are 3 lines.
        Assert.Equal(3, d.OfType("Line").Count)
    End Sub

    <Fact>
    Public Sub BJ1_TubeOfEccentricCirclesUsesThinnestWall()
        ' 型材换成偏心的两个圆（R45、R5，圆心相距 25）：最薄壁 15，不超过 600T 的最大壁厚 60，分流模 1300。
        Dim d = Frames()
        Dim lines = File.ReadAllLines(d.Path).Where(Function(l) Not l.StartsWith("Polyline" & vbTab & "80" & vbTab)).ToList
        ' These rows go straight into the file, so the | separators are turned into tabs by hand.
        ' The inner circle's far edge is at 180 and the outer edge at 195, which leaves a wall of
        ' 15.
        lines.AddRange({"Circle|80|LayerName=1|C=150,100,0|R=45", "Circle|81|LayerName=1|C=175,100,0|R=5"}.Select(Function(r) r.Replace("|", vbTab)))
        File.WriteAllLines(d.Path, lines)
        d.Run("BJ", "1", "70")
        ' The fee is 1300, not the 800 that the solid rectangle gets.
        Assert.Equal("1300@271,32.25/3.2", Texts(d)(2))
    End Sub

    <Fact>
    Public Sub BJ1_ScaleWithSpacesIsRead()
        Dim d = Frames()
        ' Rewrites frame 70's BL attribute to a scale with spaces around the colon.
        File.WriteAllText(d.Path, File.ReadAllText(d.Path).Replace("Text=1:1" & vbTab & "Pos=200,10,0", "Text=1 : 1" & vbTab & "Pos=200,10,0"))
        Using s As New HostSession(d.Path)
            s.Send("BJ", "1", "70")
            Assert.Contains("报价(常规)成功!", s.Finish(True, True))
        End Using
        ' The spaced scale reads as 1:1, so the fee matches the plain frame.
        Assert.Equal("800@271,32.25/3.2", Texts(d)(2))
    End Sub
End Class
