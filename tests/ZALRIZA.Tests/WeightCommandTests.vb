' AS（计算重量）、TS（多线段检测）、HH（壁厚）经宿主运行。
Imports System.Windows.Forms

Public Class WeightCommandTests
    ' 图框：块名含 ZALRIZA 的块参照 30，带 AS、HH 读写的属性（句柄 31 起，值依次取自 texts）。
    Private Shared ReadOnly Tags As String() = {"MJ", "WD", "ZC", "ZL", "LB", "CZ", "ZHD", "ZH", "ZGC", "KHD", "KH", "KGC"}
    Private Shared Function Frame(texts As String(), ParamArray more As String()) As String()
        Dim r As New List(Of String) From {"BlockTableRecord|20|RecordName=ZALRIZA-A3", "Polyline|21|Owner=20|Verts=0,0;420,0;420,297;0,297|Bulges=0;0;0;0|IsClosed=True",
                                           "BlockReference|30|Block=20", "LayerTableRecord|50|RecordName=1", "LayerTableRecord|51|RecordName=8"}
        For i = 0 To Tags.Length - 1
            ' A missing or empty text leaves the attribute without a Text key, which Att reads as
            ' "".
            r.Add("AttributeReference|" & Hex(&H31 + i) & "|Owner=30|AttTag=" & Tags(i) & "|Pos=300," & (10 + 5 * i) & ",0" & If(i < texts.Length AndAlso texts(i) <> "", "|Text=" & texts(i), ""))
        Next
        r.AddRange(more)
        Return r.ToArray
    End Function
    Private Shared Function Att(d As Drawing, tag As String) As String
        Dim a = d.OfType("AttributeReference").First(Function(r) r("AttTag") = tag)
        Return If(a.ContainsKey("Text"), a("Text"), "")
    End Function
    ''' <summary>
    ''' 100×50 rectangle on layer 1: area 5000, perimeter 300, circumscribed circle √(100²+50²) =
    ''' 111.80, and 5000 × 2.71 / 1000 = 13.550 kg/m.
    ''' </summary>
    Private Const Rect As String = "Polyline|101|LayerName=1|Verts=100,100;200,100;200,150;100,150|Bulges=0;0;0;0|IsClosed=True"

    ''' <summary>选类别窗体中的类别并确认。</summary>
    Private Shared Sub ChooseCategory(s As HostSession, category As String)
        Dim f = s.WaitForForm("型材类别")
        s.OnForm(f, Sub(x) CType(x.Controls("ComboBox1"), ComboBox).SelectedItem = category)
        s.Press(f, "确认")
    End Sub

    <Fact>
    Public Sub AS_SingleMode_WritesFrameAndHyperlink()
        Dim d As New Drawing("as.dwg", Frame({}, Rect))
        Using s As New HostSession(d.Path)
            ' Picks section 101 and answers the next two prompts with empty input before the
            ' category form appears.
            s.Send("AS", "101", "", "")
            ChooseCategory(s, "门窗型材")
            s.Send("30")
            Dim text = s.Finish()
            Assert.Contains("面积:5000.00；外周长:300.00mm(180mm)；最小外接圆:111.80mm；重量:13.550kg/m", text)
            Assert.Contains("数据输入成功！", text)
        End Using
        ' WD is written with the %%C prefix, and LB gets the chosen category.
        Assert.Equal({"5000.00", "%%C111.80", "300.00", "13.550", "门窗型材"}, Tags.Take(5).Select(Function(t) Att(d, t)).ToArray)
        ' The density 2.71 is stored as the frame's first hyperlink.
        Assert.Equal("2.71;2;3", d.Record("30")("Links"))
    End Sub

    <Fact>
    Public Sub AS_Layer8StoresNegativeDensity_RerunComparesItsValue()
        Dim d As New Drawing("as.dwg", Frame({}, Rect.Replace("LayerName=1", "LayerName=8")))
        Using s As New HostSession(d.Path)
            For Each pass In {1, 2}
                s.Send("AS", "101", "", "")
                ChooseCategory(s, "幕墙型材")
                s.Send("30")
                If pass = 1 Then s.WaitFor("数据输入成功！")   ' 第一个类别窗体已关闭
            Next
            Assert.DoesNotContain("密度和上次不一样！", s.Finish())
        End Using
        ' Layer 8 stores the density negated. The second pass reads -2.71 back and finds it equal.
        Assert.Equal("-2.71;2;3", d.Record("30")("Links"))
    End Sub

    <Fact>
    Public Sub AS_FrameWithOtherHyperlink_ShowsMessage()
        ' 图框的第一个超链接不是密度：出错以消息框提示。
        Dim d As New Drawing("as.dwg", Frame({}, Rect).Select(Function(r) If(r.StartsWith("BlockReference|30|"), r & "|Links=www.example.com;网站;", r)).ToArray)
        Using s As New HostSession(d.Path)
            s.Send("AS", "101", "", "")
            ChooseCategory(s, "门窗型材")
            s.Send("30")
            s.Press(s.WaitForForm("提示"), "OK")
            s.Finish()
        End Using
    End Sub

    <Fact>
    Public Sub TS_MarksOpenEndsAndSharpJoin()
        ' Polyline 100 is open, with ends at 10,10 and 10,15. Polyline 101 is closed, with a
        ' bulge-1 half-circle from 300,0 to 300,100. Entity 102 is a circle, not a polyline.
        Dim d As New Drawing("ts.dwg", "Polyline|100|Verts=10,10;110,10;110,60;10,60;10,15|Bulges=0;0;0;0;0",
                             "Polyline|101|Verts=200,0;300,0;300,100|Bulges=0;1;0|IsClosed=True", "Circle|102|C=500,0,0|R=5")
        Dim text = d.Run("TS", "100", "TS", "101", "TS", "102")
        Assert.Contains("多线段不闭合(红色小圆圈)!", text)
        Assert.Contains("多线段闭合!多线段存在非光滑连接，请确认对外观质量无影响(黄色小圆圈)!", text)
        Assert.Contains("你选择的图元不是多线段!", text)
        Dim marks = d.OfType("Circle").Where(Function(r) r("Handle") <> "102").Select(Function(r) r("C") & " " & r("R") & " " & r("ColorIdx")).ToArray
        ' The marks are radius-1 circles: colour 1, red, for the open ends, and colour 2, yellow,
        ' for the sharp join where the half-circle ends.
        Assert.Equal({"10,15,0 1 1", "10,10,0 1 1", "300,100,0 1 2"}, marks)
    End Sub

    ''' <summary>点进文本框，用键盘（xdotool）敲入 keys，等框中显示 expected。</summary>
    Private Shared Sub TypeInto(s As HostSession, f As Form, box As String, keys As String, expected As String)
        s.OnForm(f, Sub(x) x.Activate())
        s.OnForm(f, Sub(x) x.Controls(box).Focus())
        ' xdotool types at the keyboard level, so the box's key filtering runs. The loop then
        ' polls the text for up to 10 s.
        Diagnostics.Process.Start("xdotool", "type " & keys).WaitForExit()
        Dim v = "", t = DateTime.Now.AddSeconds(10)
        Do
            s.OnForm(f, Sub(x) v = x.Controls(box).Text)
        Loop Until v = expected OrElse DateTime.Now > t
        Assert.Equal(expected, v)
    End Sub

    <Fact>
    Public Sub HH_FillsFormFromFrameAndWritesTolerances()
        ' Texts fill in Tags order: WD %%C111.80, CZ 6063-T5, ZHD 1.5, KHD 2.
        Dim d As New Drawing("hh.dwg", Frame({"", "%%C111.80", "", "", "", "6063-T5", "1.5", "", "", "2"}))
        Using s As New HostSession(d.Path)
            s.Send("HH")
            Dim f = s.WaitForForm("壁厚")
            s.OnForm(f, Sub(x)
                            ' The form starts with the frame's ZHD and KHD.
                            Assert.Equal("1.5", x.Controls("TextBox1").Text)
                            Assert.Equal("2", x.Controls("TextBox2").Text)
                            CType(x.Controls("RadioButton2"), RadioButton).Checked = True
                        End Sub)
            TypeInto(s, f, "TextBox1", "a2b.5", "2.5")   ' 字母被拒
            TypeInto(s, f, "TextBox2", "x4", "4")
            s.PressLater(f, "确定")
            Assert.True(s.WaitFor("请选择中亚图框"))
            s.Send("30")
            Assert.True(s.WaitFor("壁厚填入成功！"))
            s.Send("HH")
            f = s.WaitForForm("壁厚")
            ' The second run starts with the grade chosen before.
            s.OnForm(f, Sub(x) Assert.True(CType(x.Controls("RadioButton2"), RadioButton).Checked))
            ' Cancel leaves the attributes from the first run as they are.
            s.Press(f, "取消")
            s.Finish()
        End Using
        ' ZHD 2.5 and KHD 4 are rewritten to one decimal. Each is followed by %%P and the
        ' high-grade tolerance for that thickness.
        Assert.Equal({"2.5", "%%P", "0.15", "4.0", "%%P", "0.3"}, Tags.Skip(6).Select(Function(t) Att(d, t)).ToArray)
    End Sub

    ''' <summary>HH：选公差等级 radio，可在 TextBox1 敲入 keys，确定后选图框 30；返回写入的 ZHD…KGC。</summary>
    Private Shared Function RunHH(d As Drawing, radio As String, Optional keys As String = Nothing) As String()
        Using s As New HostSession(d.Path)
            s.Send("HH")
            Dim f = s.WaitForForm("壁厚")
            s.OnForm(f, Sub(x) CType(x.Controls(radio), RadioButton).Checked = True)
            ' The keys must show up unchanged in the box.
            If keys IsNot Nothing Then TypeInto(s, f, "TextBox1", keys, keys)
            s.PressLater(f, "确定")
            Assert.True(s.WaitFor("请选择中亚图框"))
            s.Send("30")
            Assert.True(s.WaitFor("壁厚填入成功！"))
            s.Finish()
        End Using
        Return Tags.Skip(6).Select(Function(t) Att(d, t)).ToArray
    End Function

    <Fact>
    Public Sub HH_FrameWithoutCZ_WritesTolerances()
        ' 图框没有 CZ（材质）属性。
        Dim d As New Drawing("hh.dwg", Frame({"", "%%C111.80", "", "", "", "", "1.5", "", "", "2"}).Where(Function(r) Not r.Contains("AttTag=CZ")).ToArray)
        ' A missing CZ does not stop the run. Grade 1 gives 0.15 for 1.5 and 0.2 for 2.
        Assert.Equal({"1.5", "%%P", "0.15", "2.0", "%%P", "0.2"}, RunHH(d, "RadioButton1"))
    End Sub

    <Fact>
    Public Sub HH_HighPrecisionOver250_ThickHollowGetsTolerance()
        ' 高精、外接圆 300、空心壁厚 12：KGC 与 6~10 一档相同。
        Dim d As New Drawing("hh.dwg", Frame({"", "%%C300", "", "", "", "6063-T5", "12", "", "", "12"}))
        ' At this grade, ZHD 12 gets 0.41 and KHD 12 gets 0.9.
        Assert.Equal({"12.0", "%%P", "0.41", "12.0", "%%P", "0.9"}, RunHH(d, "RadioButton2"))
    End Sub

    <Fact>
    Public Sub HH_ThicknessWithTwoDots_WritesPlaceholder()
        ' 键入 1..5（按键过滤放行）：按空处理，写 **。
        Dim d As New Drawing("hh.dwg", Frame({"", "%%C111.80", "", "", "", "6063-T5", "1.5", "", "", "2"}))
        ' Only ZHD is blanked to **; KHD keeps 2.0 with 0.2.
        Assert.Equal({"**", "%%P", "**", "2.0", "%%P", "0.2"}, RunHH(d, "RadioButton1", "1..5"))
    End Sub

    <Fact>
    Public Sub TS_MarksSelfIntersection()
        ' 闭合的“8”字形：第 1 段与第 3 段交于 (50,50)。
        Dim d As New Drawing("ts.dwg", "Polyline|100|Verts=0,0;100,100;100,0;0,100|Bulges=0;0;0;0|IsClosed=True")
        Assert.Contains("多线段存在自相交(绿色小圆圈)!", d.Run("TS", "100"))
        ' One radius-1 mark in colour 3, green, on the crossing.
        Assert.Equal({"50,50,0 1 3"}, d.OfType("Circle").Select(Function(r) r("C") & " " & r("R") & " " & r("ColorIdx")).ToArray)
    End Sub
End Class
