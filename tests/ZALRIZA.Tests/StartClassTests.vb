' 启动类的工作经宿主运行：关闭图形时的图纸检测（普通图框；组合图主编号对 SQL 替身的胶条和穿胶前重量）、UPDATE、载入时的自动更新。
' SQL 替身须在运行（.ci/run 在测试前启动 mono bin/SqlServer.exe）。

Public Class StartClassTests
    ''' <summary>
    ''' Update source folder. The update tests create it, and CleanUp removes it along with any
    ''' parents left empty.
    ''' </summary>
    Private Shared ReadOnly Share As String = "/fileserver.example/软件/软件设置/CAD扩展工具/"   ' 即 \\fileserver.example\软件\软件设置\CAD扩展工具\
    ''' <summary>
    ''' Log file the plugin appends to. Each update adds one 更新成功 entry, which LogCount counts.
    ''' </summary>
    Private Shared ReadOnly LogFile As String = Environ("SystemDrive") & "\Program Files\Autodesk\AutoCAD 2018\ZALRIZA.txt"
    ''' <summary>
    ''' Plugin folder that updates are copied into.
    ''' </summary>
    Private Shared ReadOnly Bin As String = HostSession.PluginFolder

    ''' <summary>图框块（A4 外框 297×210，带属性）加图层 1 上 20×10 的矩形截面，以及表面处理和装饰面计价面积两行文字、总宽总高两个标注。</summary>
    Friend Shared Function Frame(name As String, ZL As String, ParamArray extra As String()) As Drawing
        ' The numbers fit the 20×10 section: MJ 200 is its area, WD 22.36 is √(20²+10²), and ZC 60
        ' is its perimeter. With the density 2.71 in Links, 200 × 2.71 / 1000 = 0.542, so ZL 0.542
        ' passes and 0.543 does not. Each "TAG=value" becomes an attribute of reference 20 with
        ' handle 40+i, placed 4 higher per tag, and the extra rows are appended after.
        Dim atts = {"BSTH=" & name, "BL=1:1", "MJ=200", "WD=22.36", "ZC=60", "ZL=" & ZL, "LB=型材"}
        Return New Drawing(name & ".dwg", {"BlockTableRecord|10|RecordName=ZALRIZA_A4", "Polyline|11|Owner=10|Verts=0,0;297,0;297,210;0,210|Bulges=0;0;0;0|IsClosed=True",
                           "BlockReference|20|Block=10|Links=2.71;2;3", "Polyline|30|LayerName=1|Verts=100,100;120,100;120,110;100,110|Bulges=0;0;0;0|IsClosed=True",
                           "DBText|31|Pos=30,60,0|Text=1.表面处理是:", "DBText|32|Pos=55,60,0|Text=阳极氧化", "DBText|33|Pos=30,50,0|Text=装饰面计价面积:", "DBText|34|Pos=51,50,0|Text=0",
                           "RotatedDimension|35|X1=100,100,0|X2=120,100,0|DimLine=110,95,0|TextPos=110,95,0",
                           "RotatedDimension|36|X1=120,100,0|X2=120,110,0|DimLine=125,105,0|TextPos=125,105,0|Rot=1.5707963267948966"}.
                           Concat(atts.Select(Function(a, i) "AttributeReference|" & (40 + i) & "|Owner=20|Pos=200," & (20 + 4 * i) & ",0|AttTag=" & a.Replace("=", "|Text="))).Concat(extra).ToArray)
    End Function

    ' 读日志时允许插件同时写它（插件以 FileShare.Read 打开写入）。
    Private Shared Function LogCount() As Integer
        If Not File.Exists(LogFile) Then Return 0
        ' The ReadWrite share lets the open succeed while the plugin still holds the file for
        ' writing. The count is the number of Split pieces minus one.
        Using r As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Text.Encoding.Default)
            Return Split(r.ReadToEnd, "更新成功").Length - 1
        End Using
    End Function
    Private Shared Sub WaitForLog(count As Integer)
        ' Polls every 50 ms for up to 30 s until a new entry appears, then asserts, so a timeout
        ' fails the test.
        Dim t = DateTime.Now.AddSeconds(30)
        While LogCount() <= count AndAlso DateTime.Now < t
            Threading.Thread.Sleep(50)
        End While
        Assert.True(LogCount() > count, "日志里没有新的 更新成功")
    End Sub
    Private Shared Sub PutFile(p As String, text As String, time As DateTime)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, text)
        ' The update compares file times, so each test sets them explicitly.
        File.SetLastWriteTime(p, time)
    End Sub
    ''' <summary>删去共享文件夹和复制到插件旁的文件，并像新开的 AutoCAD 一样让插件忘掉更新路径。</summary>
    Private Shared Sub CleanUp(ParamArray copied As String())
        Directory.Delete(Share, True)
        Dim up = Path.GetDirectoryName(Share.TrimEnd("/"c))
        ' Walks up from the share, removing each parent that is now empty. It stops at the root or
        ' at the first folder that still has entries.
        While up <> "/" AndAlso Not Directory.EnumerateFileSystemEntries(up).Any
            Directory.Delete(up) : up = Path.GetDirectoryName(up)
        End While
        For Each c In copied
            If Directory.Exists(c) Then Directory.Delete(c, True) Else File.Delete(c)
        Next
        For Each a In AppDomain.CurrentDomain.GetAssemblies.Where(Function(x) x.GetName.Name = "ZALRIZA")
            ' Clears the static UpDatePath by reflection on every loaded assembly named ZALRIZA.
            a.GetType("ZALRIZA.常用未封装函数").GetField("UpDatePath").SetValue(Nothing, "")
        Next
    End Sub

    Private Shared Sub AssertClosesSilently(drawing As String)
        Using s As New HostSession(drawing)
            s.Send("CLOSE")
            ' A correct drawing closes without any confirmation box.
            Assert.True(s.WaitFor("已关闭 "), s.Text)
            Assert.DoesNotContain("关闭已取消", s.Finish(False))
        End Using
    End Sub

    <Fact>
    Public Sub Close_CorrectDrawingClosesSilently()
        AssertClosesSilently(Frame("A-001", "0.542").Path)
    End Sub

    <Fact>
    Public Sub Close_HalfScaleFrameWithDimlfac2ClosesSilently()
        ' 1:2 的 A4 图框：40×30 截面内有 10×4 的孔，总宽总高标注用 DIMLFAC 为 2 的样式 1-2，测量值 80、60 即实际尺寸。
        Dim atts = {"BSTH=A-014", "BL=1:2", "MJ=4640", "WD=100", "ZC=280", "ZL=12.62", "LB=型材", "ZHD=2", "KHD=2"}
        Dim d As New Drawing("A-014.dwg", {"BlockTableRecord|10|RecordName=ZALRIZA_TK4", "Polyline|11|Owner=10|Verts=0,0;297,0;297,210;0,210|Bulges=0;0;0;0|IsClosed=True",
                             "BlockReference|20|Block=10|Links=2.72;1;2", "Polyline|30|LayerName=1|Verts=100,100;140,100;140,130;100,130|Bulges=0;0;0;0|IsClosed=True",
                             "Polyline|37|LayerName=1|Verts=110,110;120,110;120,114;110,114|Bulges=0;0;0;0|IsClosed=True",
                             "DBText|31|Pos=30,60,0|Text=1.表面处理是:", "DBText|32|Pos=55,60,0|Text=阳极氧化银白", "DBText|33|Pos=30,50,0|Text=装饰面计价面积:", "DBText|34|Pos=51,50,0|Text=0",
                             "DBText|38|Pos=30,40,0|Text=计算密度:2.72", "DimStyleTableRecord|39|RecordName=1-2|Dimlfac=2",
                             "RotatedDimension|35|X1=100,100,0|X2=140,100,0|DimLine=120,95,0|TextPos=120,95,0|StyleH=39",
                             "RotatedDimension|36|X1=140,100,0|X2=140,130,0|DimLine=145,115,0|TextPos=145,115,0|Rot=1.5707963267948966|StyleH=39"}.
                             Concat(atts.Select(Function(a, i) "AttributeReference|" & (40 + i) & "|Owner=20|Pos=200," & (20 + 4 * i) & ",0|AttTag=" & a.Replace("=", "|Text="))).ToArray)
        AssertClosesSilently(d.Path)
    End Sub

    <Fact>
    Public Sub Close_DrawingNumberMustMatchFileName()
        Dim d = Frame("A-001", "0.542")
        Dim other = Path.Combine(Path.GetDirectoryName(d.Path), "A-009.dwg")
        ' Renaming the file to A-009 leaves BSTH at A-001, so the number check fails.
        File.Move(d.Path, other)
        Using s As New HostSession(other)
            s.Send("CLOSE")
            Dim box = s.WaitForForm("请确认是否关闭?")
            Assert.Contains("图号错误！", HostSession.MessageText(box))
            s.Press(box, "Yes")
            s.Finish(False)
        End Using
    End Sub

    <Fact>
    Public Sub Close_WrongWeightAsks_NoKeepsOpen_YesCloses()
        Using s As New HostSession(Frame("A-001", "0.543").Path)
            s.Send("CLOSE")
            Dim box = s.WaitForForm("请确认是否关闭?")
            ' 200 × 2.71 / 1000 gives 0.542, against the frame's 0.543.
            Assert.Equal("A-001重量不对(重量应为:0.542kg/m,检测到1个截面)!", HostSession.MessageText(box))
            s.Press(box, "No")
            ' No cancels the close; the second CLOSE, answered Yes, goes through.
            Assert.True(s.WaitFor("关闭已取消。"), s.Text)
            s.Send("CLOSE")
            s.Press(s.WaitForForm("请确认是否关闭?"), "Yes")
            Assert.True(s.WaitFor("已关闭 "), s.Text)
            s.Finish(False)
        End Using
    End Sub

    ''' <summary>主编号 A-002 的图框（胶条 ZALRIZA-JT201 在 EPDMDATA 中为 0.210；分编号 ZY1001、ZY1002 在 DRAWINGDATA 中为 0.856、1.234），
    ''' 不写 without 中的句柄；first 中的图元写在它之前。</summary>
    Private Shared Function MainFrame(without As String(), ParamArray first As String()) As Drawing
        ' A row is dropped when its second |-field, the handle, is in without.
        Return New Drawing("A-002.dwg", {"BlockTableRecord|10|RecordName=ZALRIZA_A4", "Polyline|11|Owner=10|Verts=0,0;297,0;297,210;0,210|Bulges=0;0;0;0|IsClosed=True"}.Concat(first).Concat({
                             "BlockReference|20|Block=10", "AttributeReference|21|Owner=20|Pos=200,20,0|AttTag=BSTH|Text=A-002",
                             "Polyline|30|LayerName=1|Verts=100,100;120,100;120,110;100,110|Bulges=0;0;0;0|IsClosed=True",
                             "DBText|31|Pos=30,80,0|Text=胶条米重", "DBText|32|Pos=42,80,0|Text=0.2", "DBText|33|Pos=30,70,0|Text=穿胶前米重", "DBText|34|Pos=44,70,0|Text=2.0",
                             "DBText|35|Pos=30,60,0|Text=穿胶后米重", "DBText|36|Pos=44,60,0|Text=2.3", "DBText|37|Pos=30,40,0|Text=A-002=", "DBText|38|Pos=47,40,0|Text=ZY1001",
                             "DBText|39|Pos=47,36,0|Text=+ZY1002", "DBText|3A|Pos=30,20,0|Text=ZALRIZA-JT201"}.Where(Function(r) Not without.Contains(r.Split("|"c)(1)))).ToArray)
    End Function
    Private Shared Sub AssertCloseAsks(d As Drawing, message As String)
        Using s As New HostSession(d.Path)
            s.Send("CLOSE")
            Dim box = s.WaitForForm("请确认是否关闭?")
            ' Yes closes the drawing despite the reported problems.
            Assert.Equal(message, HostSession.MessageText(box))
            s.Press(box, "Yes")
            Assert.True(s.WaitFor("已关闭 "), s.Text)
            s.Finish(False)
        End Using
    End Sub

    <Fact>
    Public Sub Close_MainFrameWeightsComparedWithSql()
        ' The drawing says 0.2 against 0.210 from EPDMDATA. Before the strip it says 2.0, against
        ' 0.856 + 1.234 = 2.09 from DRAWINGDATA.
        AssertCloseAsks(MainFrame({}), "A-002胶条重量应该为0.21KG/M!A-002穿胶前重量应该为2.09KG/M!")
    End Sub

    <Fact>
    Public Sub Close_MainFrameStripWeightUnreadableIsReported()
        ' 胶条米重旁没有数值：报获取失败，穿胶后重量无从核对。
        AssertCloseAsks(MainFrame({"32"}), "A-002胶条重量获取失败!A-002穿胶前重量应该为2.09KG/M!")
    End Sub

    <Fact>
    Public Sub Close_FrameBeforeMainFrameCheckedAgainstSubnumbers()
        ' 图中第一个图框 ZY9999 不在主编号 A-002 注明的分编号里。
        AssertCloseAsks(MainFrame({}, "BlockReference|12|Block=10|Pos=400,0,0", "AttributeReference|13|Owner=12|Pos=600,20,0|AttTag=BSTH|Text=ZY9999",
                                  "Polyline|14|LayerName=1|Verts=500,100;520,100;520,110;500,110|Bulges=0;0;0;0|IsClosed=True"),
                        "分编号ZY9999与主合图里注明的分编号不一致！")
    End Sub

    <Fact>
    Public Sub Close_DimensionTextWithTwoDecimalsClosesSilently()
        ' 改写的标注文字 12.36 即测量值（保留一位是 12.4）。
        AssertClosesSilently(Frame("A-001", "0.542", "RotatedDimension|3B|X1=100,120,0|X2=112.36,120,0|DimLine=106,125,0|TextPos=106,125,0|DimText=12.36").Path)
    End Sub

    <Fact>
    Public Sub Update_CopiesShareAndPrinterFiles()
        ' The share's plugin file has an old timestamp. UPDATE still stages it, while the
        ' load-time update in the next test leaves such a file alone.
        Dim old = New DateTime(2001, 1, 1)
        PutFile(Share & "ZALRIZA.dll", "新插件", old)
        PutFile(Share & "DY/测试.pc3", "pc3", old)
        PutFile(Share & "DY/测试.pmp", "pmp", old)
        ' Printer files from the share's DY folder land under Plotters and PrinterStyleSheets
        ' beside the plugin.
        Dim pc3 = Path.Combine(Bin, "Plotters", "测试.pc3"), pmp = Path.Combine(Bin, "PrinterStyleSheets", "测试.pmp")
        Try
            Dim n = LogCount()
            Using s As New HostSession(Frame("A-001", "0.542").Path)
                WaitForLog(n)                     ' 载入时的更新先做完
                s.Send("UPDATE")
                Dim box = s.WaitForForm("更新提示(是否查看更新说明?)")
                Assert.Equal("CAD辅助绘图插件主程序已更新,请关闭CAD以完成更新!", HostSession.MessageText(box))
                s.Press(box, "No")
                ' UPDATE writes its own log entry after the one from loading.
                WaitForLog(n + 1)
                s.Finish(False)
            End Using
            ' The new plugin is staged as ZYtemp.dll, not written over ZALRIZA.dll.
            Assert.Equal("新插件", File.ReadAllText(Path.Combine(Bin, "ZYtemp.dll")))
            Assert.Equal("pc3", File.ReadAllText(pc3))
            Assert.Equal("pmp", File.ReadAllText(pmp))
        Finally
            ' Removes the staged plugin and printer files, so later tests see only what they put
            ' there.
            CleanUp(Path.Combine(Bin, "ZYtemp.dll"), Path.Combine(Bin, "DY"), pc3, pmp)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateAtLoad_CopiesOnlyNewerFiles()
        Dim old = New DateTime(2001, 1, 1)
        PutFile(Share & "ZALRIZA.dll", "旧插件", old)
        ' 更新甲 is newer on the share and is copied; 更新乙 is newer locally and is kept.
        PutFile(Share & "更新甲.txt", "服务器", DateTime.Now)
        PutFile(Path.Combine(Bin, "更新甲.txt"), "本地", old)
        PutFile(Share & "更新乙.txt", "服务器", old)
        PutFile(Path.Combine(Bin, "更新乙.txt"), "本地", DateTime.Now)
        Try
            Dim n = LogCount()
            Using s As New HostSession(Frame("A-001", "0.542").Path)
                ' Loading alone runs the update. Waiting for its log entry makes the checks below
                ' see the finished copy.
                WaitForLog(n)
                s.Finish(False)
            End Using
            Assert.Equal("服务器", File.ReadAllText(Path.Combine(Bin, "更新甲.txt")))
            Assert.Equal("本地", File.ReadAllText(Path.Combine(Bin, "更新乙.txt")))
            ' The old plugin file on the share is not staged at load.
            Assert.False(File.Exists(Path.Combine(Bin, "ZYtemp.dll")))
        Finally
            CleanUp(Path.Combine(Bin, "更新甲.txt"), Path.Combine(Bin, "更新乙.txt"))
        End Try
    End Sub
End Class
