' PICK（提取数据到 Excel）、JOINFILE（J 合并、E 分解）、JOINDRAWINGNEW（合并到图册）经宿主运行：
' 一个文件夹里三张图，a、b 各有一个 A4 图框，c 有两个。
Imports System.Globalization
Imports System.Windows.Forms

Public Class BatchCommandTests
    ''' <summary>
    ''' Coordinates and numbers are written with the invariant culture, so a decimal comma from the
    ''' machine's locale can never mix with the commas that separate x, y and z in a record.
    ''' </summary>
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>一个图框（句柄从 h 起，原点 x,0）：282×200 的 ZALRIZA 块参照带属性，框内一个 40×20 的型材（图层 1）、
    ''' 模具费及其右侧的价格、表面处理和装饰面计价面积；profile 为 False 时框内没有型材。</summary>
    Private Shared Function Frame(h As Integer, x As Double, bsth As String, price As String, Optional profile As Boolean = True) As String()
        ' Each point is offset from the frame origin x and always has z = 0. For example, with x =
        ' 400, p(240, 5) gives "640,5,0", so the second frame in c.dwg lies 400 units to the right
        ' of the first.
        Dim p = Function(dx As Double, dy As Double) (x + dx).ToString(Inv) & "," & dy.ToString(Inv) & ",0"
        ' Handles are written as uppercase hex. A frame uses handles h through h+12, so frames
        ' started at &H100 and &H200 never share a handle. For example, h = &H100 and k = 6 give
        ' "106".
        Dim n = Function(k As Integer) (h + k).ToString("X")
        ' The closing Where drops only the Polyline record when profile is False. The block
        ' reference, its five attributes and the six texts stay, so the frame is still complete
        ' apart from its section.
        Return {
            $"BlockReference|{n(0)}|Block=10|Pos={p(0, 0)}",
            $"AttributeReference|{n(1)}|Owner={n(0)}|AttTag=BSTH|Text={bsth}|Pos={p(240, 5)}",
            $"AttributeReference|{n(2)}|Owner={n(0)}|AttTag=KHTH|Text=K{bsth}|Pos={p(240, 10)}",
            $"AttributeReference|{n(3)}|Owner={n(0)}|AttTag=MJ|Text=800|Pos={p(240, 15)}",
            $"AttributeReference|{n(4)}|Owner={n(0)}|AttTag=WD|Text=45|Pos={p(240, 20)}",
            $"AttributeReference|{n(5)}|Owner={n(0)}|AttTag=ZL|Text=1.2|Pos={p(240, 25)}",
            $"Polyline|{n(6)}|LayerName=1|Verts={p(100, 100)};{p(140, 100)};{p(140, 120)};{p(100, 120)}|Bulges=0;0;0;0|IsClosed=True",
            $"DBText|{n(7)}|Text=模具费|Pos={p(200, 30)}",
            $"DBText|{n(8)}|Text={price}|Pos={p(210, 30)}",
            $"DBText|{n(9)}|Text=1.表面处理是:|Pos={p(20, 40)}",
            $"DBText|{n(10)}|Text=阳极氧化|Pos={p(60, 40)}",
            $"DBText|{n(11)}|Text=装饰面计价面积|Pos={p(20, 60)}",
            $"DBText|{n(12)}|Text=0.15|Pos={p(34, 60)}"}.Where(Function(r) profile OrElse Not r.StartsWith("Polyline")).ToArray
    End Function
    ''' <summary>
    ''' This is the block definition with handle 10 that every frame's "Block=10" points to. Its
    ''' closed outline is 282×200, which gives the frame its size.
    ''' </summary>
    Private Shared ReadOnly Block As String() = {"BlockTableRecord|10|RecordName=ZALRIZA-A4", "Polyline|11|Owner=10|Verts=0,0;282,0;282,200;0,200|Bulges=0;0;0;0|IsClosed=True"}

    ''' <summary>文件夹中的 a.dwg（A-001，价格 1500）、b.dwg（A-002，价格 *）、c.dwg（A-003、没有型材的 A-004），返回 a。</summary>
    Private Shared Function Folder() As Drawing
        ' The Drawing constructor creates a fresh temporary directory for a.dwg, and b.dwg and
        ' c.dwg are written into that same directory, so the batch dialogs list exactly these
        ' three files.
        Dim a As New Drawing("a.dwg", Block.Concat(Frame(&H100, 0, "A-001", "1500")).ToArray)
        Dim dir = Path.GetDirectoryName(a.Path)
        For Each f In {New With {.Name = "b.dwg", .Recs = Block.Concat(Frame(&H100, 0, "A-002", "*"))},
                       New With {.Name = "c.dwg", .Recs = Block.Concat(Frame(&H100, 0, "A-003", "1500")).Concat(Frame(&H200, 400, "A-004", "1500", False))}}
            ' These files are written in the same form as the Drawing constructor writes: a header
            ' line, then one record per line with "|" turned into Tab.
            File.WriteAllLines(Path.Combine(dir, f.Name), {"AUTOCAD-STAND-IN DRAWING 1"}.Concat(f.Recs.Select(Function(r) r.Replace("|", vbTab))))
        Next
        Return a
    End Function

    ''' <summary>把对话框的全部文件移入待处理列表（&gt;&gt;），按开始。</summary>
    Private Shared Sub QueueAllAndStart(s As HostSession, title As String)
        ' WaitForForm returns only after the form has finished loading. After that, ">>" moves
        ' every listed file into the queue and "开始" starts the run.
        Dim f = s.WaitForForm(title)
        s.Press(f, ">>")
        s.Press(f, "开始")
    End Sub

    ''' <summary>Excel 替身把交给用户的工作簿写成文本并在标准输出上说出路径：测试期间把标准输出接到 sink。</summary>
    Private Shared Function WithConsole(sink As StringWriter, body As Func(Of String)) As String
        ' The writer is wrapped in Synchronized because the host thread writes to the console
        ' while the test thread may read the sink.
        Dim old = Console.Out
        Console.SetOut(TextWriter.Synchronized(sink))
        Try
            Return body()
        Finally
            ' The old writer is restored in Finally, so a failing body cannot leave later tests
            ' writing into this sink.
            Console.SetOut(old)
        End Try
    End Function
    Private Shared Function ExcelRows(console As String) As List(Of String())
        ' The path is the text after the first "Excel: " up to the end of that line. For example,
        ' "Excel: /tmp/w.txt\n…" gives "/tmp/w.txt". If no such line was printed, indexing (1)
        ' throws.
        Dim p = console.Split({"Excel: "}, StringSplitOptions.None)(1).Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)(0)
        ' The workbook text has one row per line, with cells split at Tab. Row 0 is the header.
        Return File.ReadAllLines(p).Select(Function(l) l.Split(ChrW(9))).ToList
    End Function

    ''' <summary>在标题为 title 的对话框中按“选择文件”，在文件对话框里打开扩展名大写的 D.DWG，返回随后的全部文件列表（批处理时名字后再补“.dwg”）。</summary>
    Private Shared Function ChooseUpperCaseDwg(title As String, ParamArray command As String()) As String
        Using s As New HostSession(Folder().Path)
            s.Send(command)
            Dim f = s.WaitForForm(title)
            ' PressLater is used because this button's handler opens a modal Open dialog. Press
            ' would wait on Invoke until that dialog closed, and the test would hang.
            s.PressLater(f, "选择文件")
            Dim dlg = s.WaitForForm("Open")
            ' The file-name box is found as the first ComboBox whose text is empty. It is filled
            ' with the path of D.DWG, which the Drawing constructor created, with no records, in a
            ' directory of its own.
            s.OnForm(dlg, Sub(x) x.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "").Text = New Drawing("D.DWG").Path)
            s.Press(dlg, "Open")
            Dim names = Function() String.Join(",", CType(f.Controls.Find("ListBox1", True)(0), ListBox).Items.Cast(Of String))
            ' The list is polled for up to 10 seconds until it no longer contains a comma, that
            ' is, until only the chosen file is left. If it times out, the joined list is returned
            ' and the caller's assertion shows it.
            Dim t = DateTime.Now.AddSeconds(10)
            While CStr(f.Invoke(names)).Contains(",") AndAlso DateTime.Now < t
                Threading.Thread.Sleep(50)
            End While
            Dim listed As String = f.Invoke(names)
            s.Press(f, "退出")
            ' The drawing is not saved, and any close confirmation is answered "Yes".
            s.Finish(False, True)
            Return listed
        End Using
    End Function

    <Fact>
    Public Sub Pick_WritesOneRowPerFrame()
        Dim a = Folder()
        Dim out As New StringWriter
        WithConsole(out, Function()
                             Using s As New HostSession(a.Path)
                                 s.Send("PICK")
                                 Dim f = s.WaitForForm("提取图纸数据到EXCEL")
                                 ' When the dialog opens, the open drawing a.dwg must already be
                                 ' selected, shown without its extension.
                                 s.OnForm(f, Sub(x) Assert.Equal("a", CType(x.Controls.Find("ListBox1", True)(0), ListBox).SelectedItem))
                                 s.Press(f, ">>")
                                 s.Press(f, "开始")
                                 Return s.Finish(False, True)
                             End Using
                         End Function)
        Dim rows = ExcelRows(out.ToString)
        Assert.Equal("本司编号|客户图号|面积(MM^2)|外接圆(MM)|重量(KG/M)|模具类别|表面处理|实际面积(M^2/M)|计价面积(M^2/M)|模具费用|机台|模具规格|备注", String.Join("|", rows(0)))
        ' Within c.dwg the rows come out as A-004 before A-003. Files keep their order a, b, c.
        Assert.Equal({"A-001", "A-002", "A-004", "A-003"}, rows.Skip(1).Select(Function(r) r(0)))
        ' In order, the columns are the BSTH, KHTH, MJ, WD and ZL attributes, the die type, the
        ' text to the right of "1.表面处理是:", then 0, the text next to "装饰面计价面积", the text next to
        ' "模具费", and the looked-up machine and die size.
        Assert.Equal("A-001|KA-001|800|45|1.2|平模|阳极氧化|0|0.15|1500|600T|Φ150×50|", String.Join("|", rows(1)))
        ' A-002's price text is "*". From the die-fee column on, its row shows 800, the machine,
        ' the die size and the remark "报价按常规".
        Assert.Equal("800|600T|Φ150×50|报价按常规", String.Join("|", rows(2).Skip(9)))
        ' 没有型材的框：模具类别为“错误”，不查价，同一文件其余的框照常写出
        Assert.Equal("A-004|KA-004|800|45|1.2|错误|阳极氧化|0|0.15|1500|||", String.Join("|", rows(3)))
    End Sub

    <Fact>
    Public Sub Pick_ListsChosenUpperCaseDwgWithoutExtension()
        Assert.Equal("D", ChooseUpperCaseDwg("提取图纸数据到EXCEL", "PICK"))
    End Sub

    ''' <summary>图形文件的记录（HEADER 除外），各字段按 Tab 分开。</summary>
    Private Shared Function RecordsOf(file As String) As List(Of String())
        ' Skip(2) drops the format line and the header line that a saved file carries as its
        ' second line. The tests read INSBASE and CLAYER from that header line.
        Return IO.File.ReadAllLines(file).Skip(2).Select(Function(l) l.Split(ChrW(9))).ToList
    End Function
    Private Shared Function Field(r As String(), name As String) As String
        ' This returns the text after "name=" in the first field that starts with it. For example,
        ' "Pos=10.1,5.1,0" gives "10.1,5.1,0". It throws if the record has no such field.
        Return r.First(Function(f) f.StartsWith(name & "=")).Substring(name.Length + 1)
    End Function

    <Fact>
    Public Sub JoinFile_J_MergesAllFramesInARow()
        Dim a = Folder()
        Dim merged = Path.Combine(Path.GetDirectoryName(a.Path), "merged.dwg")
        Using s As New HostSession(a.Path)
            ' "J" answers JOINFILE's prompt by choosing merge.
            s.Send("JOINFILE", "J")
            QueueAllAndStart(s, "合并图纸")
            Assert.True(s.WaitFor("图纸合并已完成！"), s.Text)
            s.Send("SAVEAS " & merged)
            s.Finish(False, True)
        End Using
        ' Merging must not leave a Temp directory at the root of the system drive.
        Assert.False(Directory.Exists(Environ("SystemDrive") & "\Temp\"))
        ' 模型空间中的图框：各文件的框依次排成一行（同一文件的框相接，文件之间隔 50），且带着属性
        Dim recs = RecordsOf(merged)
        ' r(1) is the handle of the *Model_Space record. Comparing whole fields against
        ' "Owner=<handle>" then keeps only entities in model space.
        Dim ms = "Owner=" & recs.First(Function(r) r.Contains("RecordName=*Model_Space"))(1)
        Dim frames = recs.Where(Function(r) r(0) = "BlockReference" AndAlso r.Contains(ms)).ToList
        ' A-003 and A-004 both come from c.dwg and are 297 apart. The step from one file to the
        ' next is 347, which is 50 more.
        Assert.Equal({"10.1,5.1,0", "357.1,5.1,0", "704.1,5.1,0", "1001.1,5.1,0"}, frames.Select(Function(r) Field(r, "Pos")))
        ' Each frame's BSTH attribute is found through Owner = frame handle. This shows the
        ' attributes were carried over and the frames keep file order.
        Assert.Equal({"A-001", "A-002", "A-003", "A-004"}, frames.Select(Function(f) Field(recs.First(Function(r) r.Contains("Owner=" & f(1)) AndAlso r.Contains("AttTag=BSTH")), "Text")))
    End Sub

    <Fact>
    Public Sub JoinFile_J_ListsChosenUpperCaseDwgWithoutExtension()
        Assert.Equal("D", ChooseUpperCaseDwg("合并图纸", "JOINFILE", "J"))
    End Sub

    <Fact>
    Public Sub JoinFile_E_WritesEachFrameToItsOwnDrawing()
        Dim dir = Path.GetDirectoryName(Folder().Path)
        Dim text As String
        ' The host is opened on c.dwg itself, the file that holds two frames.
        Using s As New HostSession(Path.Combine(dir, "c.dwg"))
            ' "E" chooses split, and "100 200" answers the next prompt.
            s.Send("JOINFILE", "E", "100 200")
            text = s.Finish(False, True)
        End Using
        Assert.Contains("CAD文件保存在" & dir & "/下！", text)
        ' Each output file is named after its frame's BSTH text. Its INSBASE is the frame origin
        ' shifted by (-10,-5), so 0 gives -10 and 400 gives 390.
        For Each f In {New With {.Name = "A-003", .Base = "-10,-5,0"}, New With {.Name = "A-004", .Base = "390,-5,0"}}
            Dim file = Path.Combine(dir, f.Name & ".dwg")
            Assert.Contains("INSBASE=" & f.Base, IO.File.ReadAllLines(file)(1))
            Dim recs = RecordsOf(file)
            ' A file holding exactly one BSTH attribute and six texts, the number one frame has,
            ' shows that only that frame's content went into it.
            Assert.Equal({f.Name}, recs.Where(Function(r) r.Contains("AttTag=BSTH")).Select(Function(r) Field(r, "Text")))
            Assert.Equal(6, recs.Where(Function(r) r(0) = "DBText").Count)
        Next
    End Sub

    <Fact>
    Public Sub JoinDrawingNew_MakesNewDrawingFromTemplateCurrent()
        Dim a = Folder()
        Dim book = Path.Combine(Path.GetDirectoryName(a.Path), "book.dwg")
        Dim text As String
        Using s As New HostSession(a.Path)
            s.Send("JOINDRAWINGNEW")
            QueueAllAndStart(s, "整理图册")
            ' SAVEAS saves whichever drawing is current after the command.
            s.Send("SAVEAS " & book)
            text = s.Finish(False, True)
        End Using
        Assert.DoesNotContain("出错", text)
        Assert.Contains("已关闭 " & a.Path, text)
        Assert.Contains("已关闭 " & book, text)
        ' The saved book holds no block reference or text, so it is not a.dwg saved under a new
        ' name.
        Assert.DoesNotContain(RecordsOf(book), Function(r) r(0) = "BlockReference" OrElse r(0) = "DBText")
    End Sub

    <Fact>
    Public Sub JoinDrawingNew_ListsChosenUpperCaseDwgWithoutExtension()
        Assert.Equal("D", ChooseUpperCaseDwg("整理图册", "JOINDRAWINGNEW"))
    End Sub

    ''' <summary>Esc 监视（CheckESC → GetAsyncKeyState，stubs/User32 读 X 键盘）：开始时按住 Esc，当前文件做完就停。</summary>
    <Fact>
    Public Sub Pick_EscStopsBatchAfterCurrentFile()
        Dim a = Folder()
        Dim out As New StringWriter
        ' Each call runs the external xdotool and waits for it. "keydown Escape" keeps Esc held
        ' down until "keyup Escape" is sent.
        Dim xdotool = Sub(args As String) Process.Start("xdotool", args).WaitForExit()
        Try
            WithConsole(out, Function()
                                 Using s As New HostSession(a.Path)
                                     s.Send("PICK")
                                     Dim f = s.WaitForForm("提取图纸数据到EXCEL")
                                     s.Press(f, ">>")
                                     ' 在窗体的界面线程上按下 Esc 再按开始：窗体本身来不及把 Esc 当作取消键
                                     s.OnForm(f, Sub(x)
                                                     xdotool("keydown Escape")
                                                     ' Only the form's top-level buttons are searched,
                                                     ' and spaces are removed from captions before
                                                     ' comparing.
                                                     x.Controls.OfType(Of Button).First(Function(b) b.Text.Replace(" ", "") = "开始").PerformClick()
                                                 End Sub)
                                     Return s.Finish(False, True)
                                 End Using
                             End Function)
        Finally
            ' Esc is released in Finally, so a failure cannot leave the key held down for later
            ' tests.
            xdotool("keyup Escape")
        End Try
        Dim rows = ExcelRows(out.ToString)
        Assert.Equal("A-001", rows(1)(0))
        ' Processing every file would give 5 rows, a header plus four frames, so fewer rows means
        ' the batch stopped early.
        Assert.True(rows.Count < 5, String.Join(" ", rows.Select(Function(r) r(0))))
    End Sub
End Class
