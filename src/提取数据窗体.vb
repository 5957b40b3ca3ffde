' Lets the user pick drawing files from a folder into a work list, then reads each drawing's title
' blocks and writes one Excel row per block with its attributes, mould type, surface treatment,
' areas and mould price. The load handler and the browse button fill ListBox1 and set the folder
' in TextBox1. The add, remove and clear buttons move names into ListBox2, which is the queue that
' Button6 drains. For each queued name Button6 calls PickDrawingData, which loads the drawing into
' a side database, groups entities by title block through GetAllData and fills rows. The row
' counter is passed by reference, so each drawing's rows go below the previous drawing's rows.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.IO

Public Class 提取数据窗体
    ''' <summary>
    ''' Set once when the form object is created. An empty string means no folder is known, and Load
    ''' then leaves ListBox1 empty.
    ''' </summary>
    Public Path As String = GetCurrentDocumentPath()
    Private Sub 合并图纸_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Path <> "" Then
            Dim MyCollection As Collection = GetCADFileName(Path)
            For Each s As String In MyCollection
                ListBox1.Items.Add(s)
            Next
            OpenFileDialog1.InitialDirectory = Path
        End If
        ' Keeping ListBox2 sorted means the queue is processed in alphabetical name order, because
        ' Button6 always takes item 0.
        ListBox2.Sorted = True
        ListBox2.Sorted = True
        Label1.Text = "全部文件(" & ListBox1.Items.Count & "个文件)"
        Label2.Text = ""
        TextBox1.Text = Path
        ' Preselecting the current drawing's name lets Button2 queue it with one click.
        ListBox1.SelectedItem = GetCurrentDocumentName()
    End Sub

    ''' <summary>
    ''' Queues every listed file. Contains keeps each name at most once, so pressing the button
    ''' twice leaves the queue unchanged. The Count = 0 branch adds directly because an empty list
    ''' cannot hold a duplicate.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        For Each FileName As String In ListBox1.Items
            If ListBox2.Items.Count = 0 Then
                ListBox2.Items.Add(FileName)
            Else
                If ListBox2.Items.Contains(FileName) = False Then
                    ListBox2.Items.Add(FileName)
                End If
            End If
        Next
        ListBox1.ClearSelected()
        If ListBox2.Items.Count <> 0 Then
            Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
        Else
            Label2.Text = "未选中文件"
        End If
        ' Focus moves to the start button so that Enter can begin processing.
        Button6.Focus()
    End Sub

    ''' <summary>
    ''' Works like Button1 but only for the entries selected in ListBox1. The selection is cleared
    ''' afterwards, so a second press adds nothing new.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        For Each FileName As String In ListBox1.SelectedItems
            If ListBox2.Items.Count = 0 Then
                ListBox2.Items.Add(FileName)
            Else
                If ListBox2.Items.Contains(FileName) = False Then
                    ListBox2.Items.Add(FileName)
                End If
            End If
        Next
        ListBox1.ClearSelected()
        If ListBox2.Items.Count <> 0 Then
            Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
        Else
            Label2.Text = "未选中文件"
        End If
        Button6.Focus()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' The selection is copied to a list first, because removing items from ListBox2 while
        ' enumerating SelectedItems would change that collection during the loop.
        For Each n In ListBox2.SelectedItems.Cast(Of Object).ToList()
            ListBox2.Items.Remove(n)
        Next
        ListBox2.ClearSelected()
        If ListBox2.Items.Count <> 0 Then
            Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
            Label2.Refresh()
        Else
            Label2.Text = "未选中文件"
        End If
        If ListBox2.Items.Count > 1 Then
            Button6.Focus()
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ListBox2.Items.Clear()
        Label2.Text = "未选中文件"
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        OpenFileDialog1.Filter = "CAD文件|*.dwg"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            ' SafeFileNames holds bare names without folders. The folder is taken once from
            ' FileName and stored in TextBox1 with a trailing backslash, which Button6 relies on
            ' when it appends a name directly.
            Dim FiList As String() = OpenFileDialog1.SafeFileNames
            TextBox1.Text = IO.Path.GetDirectoryName(OpenFileDialog1.FileName) & "\"
            ' Both lists are reset because names queued from a previous folder would otherwise be
            ' resolved against the new folder.
            ListBox1.Items.Clear()
            ListBox2.Items.Clear()
            For Each FileName In FiList
                ' The extension is removed case-insensitively, so A.DWG becomes A, and Button6
                ' adds .dwg back. Every occurrence is removed, so x.dwg.dwg loses both.
                ListBox1.Items.Add(Replace(FileName, ".dwg", "", , , CompareMethod.Text))
            Next
        Else
        End If
    End Sub


    ''' <summary>
    ''' Processes ListBox2 from the front, one drawing at a time, into a hidden Excel sheet. Esc is
    ''' reset before the CheckESC thread starts and is read once after each drawing. A stop request
    ''' therefore takes effect only after the current file is finished and removed from the queue.
    ''' </summary>
    Private Sub Button6_Click_1(sender As Object, e As EventArgs) Handles Button6.Click
        If ListBox2.Items.Count > 0 Then
            Button6.Enabled = False
            Esc = False
            Dim EscThread As New Threading.Thread(AddressOf CheckESC)
            EscThread.Start()
            ' The active document stays locked for the whole run, while the drawings themselves
            ' are read into separate databases by PickDrawingData.
            Using doclock As DocumentLock = Core.Application.DocumentManager.MdiActiveDocument.LockDocument
                Dim MouldCheckExcel As Object
                Try
                    ' Excel is driven through late-bound COM, so the Object members below are
                    ' resolved at run time. If Excel cannot be created, the error is raised here.
                    MouldCheckExcel = CreateObject("Excel.application")   '打开新的Excel程序
                    MouldCheckExcel.Visible = False     '这个也可以隐藏Excel,比改窗口样式效率要高，可以100%隐藏
                    MouldCheckExcel.Workbooks.add
                    Dim MouldCheckExcelBooksSheel As Object = MouldCheckExcel.ActiveWorkbook.ActiveSheet
                    With MouldCheckExcelBooksSheel
                        .cells(1, 1).value = "本司编号"
                        .cells(1, 2).value = "客户图号"
                        .cells(1, 3).value = "面积(MM^2)"
                        .cells(1, 4).value = "外接圆(MM)"
                        .cells(1, 5).value = "重量(KG/M)"
                        .cells(1, 6).value = "模具类别"
                        .cells(1, 7).value = "表面处理"
                        .cells(1, 8).value = "实际面积(M^2/M)"
                        .cells(1, 9).value = "计价面积(M^2/M)"
                        .cells(1, 10).value = "模具费用"
                        .cells(1, 11).value = "机台"
                        .cells(1, 12).value = "模具规格"
                        .cells(1, 13).value = "备注"
                    End With
                    ' Row 1 holds the headers. nowrow is the last written row, and PickDrawingData
                    ' increments it before each write, so the first data row is 2.
                    Dim nowrow As Integer = 1
                    Do While ListBox2.Items.Count > 0
                        ' Selecting and refreshing the head item shows the user which file is
                        ' being read while the UI thread is busy in this loop.
                        ListBox2.SelectedItem = ListBox2.Items(0)
                        ListBox2.Focus()
                        ListBox2.Refresh()
                        Dim DrawingName As String = ListBox2.Items(0)
                        ' TextBox1 is used as a prefix with no separator added, so it must end
                        ' with a backslash.
                        Dim FilePath As String = TextBox1.Text & DrawingName & ".dwg"                    '图纸全路径
                        Dim ReadPath As String = FilePath
                        ' If the folder text contains a double backslash, as in a UNC share path,
                        ' the drawing is copied under the system drive's CAD folder and read from
                        ' there. That folder is deleted after the run.
                        If TextBox1.Text.Contains("\\") Then
                            ReadPath = Environ("SystemDrive") & "\CAD\" & DrawingName & ".dwg"
                            My.Computer.FileSystem.CopyFile(FilePath, ReadPath)  '局域网文件必须复制到本地文件读取
                        End If
                        PickDrawingData(ReadPath, MouldCheckExcel, nowrow)
                        ListBox2.Items.Remove(ListBox2.Items(0))
                        If Esc Then
                            Exit Do
                        End If
                        Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
                    Loop
                    ' Excel is made visible only once the queue is empty or Esc has stopped the
                    ' loop, leaving the user with the filled workbook.
                    MouldCheckExcel.Visible = True
                Catch ex As Exception
                    MouldCheckExcel.Visible = True
                    MsgBox(ex.Message, , "提示")
                End Try
            End Using

            ' This cleanup runs whether the loop finished, stopped on Esc or failed inside the
            ' Try, and the form then closes in each of those cases.
            EscThread.Abort()
            If My.Computer.FileSystem.DirectoryExists(Environ("SystemDrive") & "\CAD\") Then
                My.Computer.FileSystem.DeleteDirectory(Environ("SystemDrive") & "\CAD\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
            Me.Close()
        Else
            MsgBox("请选择要要处理的文件！", , "提示")
        End If
    End Sub
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Writes rows for one drawing starting after NowRow and leaves NowRow on the last row written.
    ''' The fallback name comes from FilePath, so a local copy under the CAD folder keeps its
    ''' original name. Any exception adds one more row marked as an invalid file, after any rows
    ''' already written.
    ''' </summary>
    Private Sub PickDrawingData(ByVal FilePath As String, xlApp As Object, ByRef NowRow As Integer)
        Dim DrawingName As String = IO.Path.GetFileNameWithoutExtension(FilePath)
        Try
            ' The drawing is loaded into a side database with no document attached.
            ' CloseInput(True) reads it in fully, so the input file is closed and the database is
            ' used only in memory.
            Using dwg As New Database(False, True)
                dwg.ReadDwgFile(FilePath, FileShare.ReadWrite, True, Nothing)
                dwg.CloseInput(True)
                Dim BrList As New List(Of BlockReference)
                Dim AllEntList As New List(Of Entity)
                Dim AllLineList As New List(Of Entity)
                Using Tr As Transaction = dwg.TransactionManager.StartTransaction
                    Dim BlockTb As BlockTable = Tr.GetObject(dwg.BlockTableId, OpenMode.ForRead)
                    Dim btr As BlockTableRecord = Tr.GetObject(BlockTb(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                    ' Only model space is scanned. Entities are sorted by type into title blocks,
                    ' long lines, and candidate texts and shapes.
                    For Each btrId As ObjectId In btr
                        Dim Ent As Entity = Tr.GetObject(btrId, OpenMode.ForRead)
                        If TypeOf (Ent) Is BlockReference Then
                            Dim br As BlockReference = Ent
                            ' A title block is a reference whose name contains "ZALRIZA" and that
                            ' carries attributes. Other references are ignored.
                            If br.Name.Contains("ZALRIZA") Then
                                If br.AttributeCollection.Count > 0 Then
                                    BrList.Add(br)
                                End If
                            End If
                        ElseIf TypeOf (Ent) Is Line Then
                            Dim Mline As Line = Ent
                            ' Only lines at least 220 units long are kept, since they serve only
                            ' to detect false title blocks below.
                            If Mline.Length >= 220 Then
                                AllLineList.Add(Ent)
                            End If
                        ElseIf TypeOf Ent Is DBText Or TypeOf Ent Is MText Then
                            AllEntList.Add(Ent)
                        ElseIf TypeOf Ent Is Circle Or
                            TypeOf Ent Is Polyline Or
                            TypeOf Ent Is Region Or
                            TypeOf Ent Is Ellipse Then
                            ' AllEntList also collects these shapes from layer
                            ' "1". GetAllData sorts them into CheckEnt and the texts into TextEnt.
                            If Ent.Layer = "1" AndAlso CAD_Entity_Type(Ent, "") Then
                                AllEntList.Add(Ent)
                            End If
                        End If
                    Next
                End Using
                If BrList.Count > 0 Then
                    '检查图签下面有没有线，有线的当作假图签来处理
                    If AllLineList.Count > 0 Then
                        ' The loop runs backwards so that RemoveAt does not shift the blocks still
                        ' to be checked. For example, with blocks 0 to 2 and block 2 crossed by a
                        ' line, block 2 is removed and blocks 1 and 0 keep their indexes. One
                        ' crossing line is enough to drop a block.
                        For i = BrList.Count - 1 To 0 Step -1
                            Dim MinPoint As Point3d = ZALRIZA.MinPoint(BrList(i))
                            Dim MaxPoint As Point3d = ZALRIZA.MaxPoint(BrList(i))
                            For Each Line As Line In AllLineList
                                If EntitySelectCrossingWindow(Line, MinPoint, MaxPoint) Then
                                    BrList.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                End If
                If BrList.Count > 0 Then
                    ' There is one list per remaining title block, indexed the same as BrList.
                    ' GetAllData creates and fills each element.
                    Dim CheckEnt(BrList.Count - 1) As List(Of Entity)
                    Dim TextEnt(BrList.Count - 1) As List(Of Entity)
                    GetAllData(BrList, AllEntList, CheckEnt, TextEnt)
                    '前面获取到了图框里面的实体，实体分组了
                    Dim MyZY_CADList As New List(Of ZY_CAD)
                    For i = 0 To BrList.Count - 1
                        ' BSTH is read as the frame's number. A frame without it gets an empty
                        ' name, which later puts the drawing name in column 1 and a read-failure
                        ' note in column 13.
                        Dim TKAttDic As Dictionary(Of String, String) = ReadBlock(BrList(i))
                        Dim BSTH As String = ""
                        If TKAttDic.ContainsKey("BSTH") Then
                            BSTH = TKAttDic("BSTH")
                        End If
                        MyZY_CADList.Add(New ZY_CAD With {.CADName = BSTH, .CADEnt = BrList(i), .CADDic = TKAttDic, .CheckEnt = CheckEnt(i), .TextEnt = TextEnt(i)})
                    Next
                    ' Frames are sorted by name in descending order, since y is compared with x.
                    ' Empty names therefore come last.
                    MyZY_CADList.Sort(Function(x, y) y.CADName.CompareTo(x.CADName))
                    For Each cadFrame As ZY_CAD In MyZY_CADList
                        ' Each frame takes a fresh row, whichever branch fills it.
                        NowRow = NowRow + 1
                        ' When GeReMainID is true, the frame gets a short row: name, the weight
                        ' returned for 穿胶后, and a remark. The type, area and price columns stay
                        ' empty.
                        If GeReMainID(cadFrame) Then
                            If cadFrame.CADName = "" Then
                                xlApp.cells(NowRow, 1).value = DrawingName
                                xlApp.cells(NowRow, 5).value = ReadZY_CAD_ZL(cadFrame, "穿胶后")
                                xlApp.cells(NowRow, 13).value = "隔热料主型号,本司图号读取消失败"
                            Else
                                xlApp.cells(NowRow, 1).value = cadFrame.CADName
                                xlApp.cells(NowRow, 5).value = ReadZY_CAD_ZL(cadFrame, "穿胶后")
                                xlApp.cells(NowRow, 13).value = "隔热料主型号"
                            End If
                        Else
                            xlApp.cells(NowRow, 1).value = cadFrame.CADName
                            If cadFrame.CADDic.ContainsKey("KHTH") Then
                                xlApp.cells(NowRow, 2).value = cadFrame.CADDic("KHTH")
                            End If
                            ' MJ, WD and ZL are read without a key check, and WD and ZL are
                            ' converted to Double. A missing key or a non-numeric value throws,
                            ' and the outer Catch then adds a separate invalid-file row after this
                            ' partly written one.
                            xlApp.cells(NowRow, 3).value = cadFrame.CADDic("MJ")
                            Dim 模具外接圆 As Double = cadFrame.CADDic("WD")
                            xlApp.cells(NowRow, 4).value = 模具外接圆
                            Dim 模具重量 As Double = cadFrame.CADDic("ZL")
                            xlApp.cells(NowRow, 5).value = 模具重量
                            ' The mould type decides pricing: the value 错误 skips ExcelPrice below.
                            Dim 模具类别 As String = ListMouldType(cadFrame.CheckEnt)
                            xlApp.cells(NowRow, 6).value = 模具类别
                            xlApp.cells(NowRow, 7).value = Read_CAD_BMCL(cadFrame)
                            Dim PMJ As String = ""
                            Dim ZSMJ As String = ""
                            Read_CAD_ZSMJ(cadFrame, ZSMJ, PMJ)
                            xlApp.cells(NowRow, 8).value = PMJ
                            xlApp.cells(NowRow, 9).value = ZSMJ
                            Dim 模具费用 As String
                            Dim 报价按类别 As String
                            ' "错误" means the mould type could not be found. The price fields are
                            ' cleared so this row does not show values left from an earlier block.
                            If 模具类别 <> "错误" Then
                                ' ExcelPrice gets the circumscribed circle and weight from the
                                ' attributes, plus two sizes measured from the frame's shapes. Its
                                ' price workbook is the one named by the 报价类别 setting, inside the
                                ' 报价 folder under GetMyDllPath.
                                Dim 模具长宽 As Double = ListMinH(cadFrame.CheckEnt, 1)
                                Dim 模具齿长 As Double = ListLH(cadFrame.CheckEnt)
                                ExcelPrice(GetMyDllPath() & "报价\" & My.Settings.报价类别 & ".xls", 模具外接圆, 模具重量, 模具长宽, 模具齿长, 模具类别)
                            Else
                                MouldPrice = ""
                                MouldJT = ""
                                MouldGG = ""
                            End If
                            模具费用 = Read_CAD_MouldPrice(cadFrame)
                            报价按类别 = ""
                            ' The price written on the drawing wins. The computed price is used
                            ' only when no single value was found or the value held "*". Column 13
                            ' then notes which price list was used.
                            If 模具费用 = "获取失败" OrElse 模具费用 = "" Then
                                模具费用 = MouldPrice
                                报价按类别 = "报价按" & My.Settings.报价类别
                            End If
                            ' Columns 11 and 12 take MouldJT and MouldGG as this frame's
                            ' ExcelPrice call or the clearing above left them, even when the
                            ' drawing's own price is used.
                            xlApp.cells(NowRow, 10).value = 模具费用
                            xlApp.cells(NowRow, 11).value = MouldJT
                            xlApp.cells(NowRow, 12).value = MouldGG
                            If cadFrame.CADName = "" Then
                                xlApp.cells(NowRow, 1).value = DrawingName
                                If 报价按类别 = "" Then
                                    报价按类别 = "本司图号读取失败"
                                Else
                                    报价按类别 = 报价按类别 & ",本司图号读取失败"
                                End If
                            End If
                            xlApp.cells(NowRow, 13).value = 报价按类别
                        End If
                    Next
                Else
                    ' A drawing without any usable title block still gets one row, so the file
                    ' appears in the sheet.
                    NowRow = NowRow + 1
                    xlApp.cells(NowRow, 1).value = DrawingName
                    xlApp.cells(NowRow, 13).value = "未检测到有效图框"
                End If
            End Using
        Catch ex As Exception
            NowRow = NowRow + 1
            xlApp.cells(NowRow, 1).value = DrawingName
            xlApp.cells(NowRow, 13).value = "图形文件无效"
        End Try
    End Sub
    '获取所有的实体参与计算
    Private Sub GetAllData(BrList As List(Of BlockReference), AllEnt As List(Of Entity), ByRef CheckEnt() As List(Of Entity), ByRef TextEnt() As List(Of Entity))
        ' Each frame's box comes from GetBox. AlltextEx grows to enclose all frames, giving one
        ' outer window that serves as a quick filter before the per-frame tests.
        Dim BrEx(BrList.Count - 1) As Extents3d                                                       '先获取所有的图框框架
        Dim AlltextEx As New Extents3d                                                               '数据删除使用
        For i = 0 To BrList.Count - 1                                                                '初始化各个List数据
            Dim MinPoint As Point3d
            Dim MaxPoint As Point3d
            GetBox(BrList(i), MinPoint, MaxPoint)
            BrEx(i) = New Extents3d(MinPoint, MaxPoint)
            AlltextEx.AddPoint(MinPoint)
            AlltextEx.AddPoint(MaxPoint)
            CheckEnt(i) = New List(Of Entity)
            TextEnt(i) = New List(Of Entity)
        Next
        ' Texts and shapes are handled alike but go to different arrays. An entity goes to the
        ' first frame, in BrList order, whose box passes EntitySelecWindow. Exit For stops there,
        ' so an entity inside two overlapping frames is counted once. An entity that passes no
        ' frame's test goes to no list.
        For Each ent As Entity In AllEnt                                                                 '参与计算的实体图框进行分组
            If TypeOf ent Is DBText Or TypeOf ent Is MText Then
                If EntitySelectCrossingWindow(ent, AlltextEx.MinPoint, AlltextEx.MaxPoint) Then
                    For i = 0 To BrList.Count - 1
                        If EntitySelecWindow(ent, BrEx(i).MinPoint, BrEx(i).MaxPoint) Then
                            TextEnt(i).Add(ent)
                            Exit For
                        End If
                    Next
                End If
            ElseIf TypeOf ent Is Circle Or
                TypeOf ent Is Polyline Or
                TypeOf ent Is Region Or
                TypeOf ent Is Ellipse Then                                                              '未作分组的实体
                If EntitySelectCrossingWindow(ent, AlltextEx.MinPoint, AlltextEx.MaxPoint) Then
                    For i = 0 To BrList.Count - 1
                        If EntitySelecWindow(ent, BrEx(i).MinPoint, BrEx(i).MaxPoint) Then
                            CheckEnt(i).Add(ent)
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Looks for exactly one text reading 模具费 in the frame, then exactly one numeric or starred
    ''' text to its right. Returns the trimmed value, an empty string for a starred value, or 获取失败
    ''' when either search finds zero or several texts.
    ''' </summary>
    Private Function Read_CAD_MouldPrice(ByVal CAD As ZY_CAD) As String
        Dim 模具费用 As String = ""
        ' The lambda acts only as a filter: id stays Null unless the text matches, and the test on
        ' id decides inclusion. Only DBText is checked, so an MText label is not found.
        Dim jbfy_Entlist As List(Of Entity) = CAD.TextEnt.Where(Function(value)
                                                                    Dim id As ObjectId = ObjectId.Null
                                                                    If TypeOf value Is DBText Then
                                                                        Dim dbt As DBText = value
                                                                        If Trim(dbt.TextString) = "模具费" Then
                                                                            id = dbt.ObjectId
                                                                        End If
                                                                    End If
                                                                    Return id <> ObjectId.Null
                                                                End Function).ToList()
        If jbfy_Entlist.Count = 1 Then                                                    '找到了基本费用
            Dim ymfy_Entlist As List(Of Entity)
            Dim MinPoint As Point3d = ZALRIZA.MinPoint(jbfy_Entlist(0))
            Dim MaxPoint As Point3d = ZALRIZA.MaxPoint(jbfy_Entlist(0))
            ' The search box starts at the label's right edge. Frames whose block name contains A3
            ' get a box 40 wide with 1 unit above and below the label, and other frames get 25
            ' wide with 0.5. For example, a label spanning (100,50) to (112,53.5) in a non-A3
            ' frame gives a box from (112,49.5) to (137,54).
            If CAD.CADEnt.Name.Contains("A3") Then
                MinPoint = New Point3d(MaxPoint.X, MinPoint.Y - 1, 0)
                MaxPoint = New Point3d(MaxPoint.X + 40, MaxPoint.Y + 1, 0)
            Else
                MinPoint = New Point3d(MaxPoint.X, MinPoint.Y - 0.5, 0)
                MaxPoint = New Point3d(MaxPoint.X + 25, MaxPoint.Y + 0.5, 0)
            End If
            ymfy_Entlist = CAD.TextEnt.Where(Function(value)
                                                 Dim id As ObjectId = ObjectId.Null
                                                 If TypeOf value Is DBText AndAlso EntitySelecWindow(value, MinPoint, MaxPoint) Then                  '判断实体所在的位置
                                                     Dim dbt As DBText = value
                                                     ' A value is accepted when the whole text is numeric
                                                     ' or when it contains a star. A starred value makes
                                                     ' the caller use the computed price.
                                                     If IsNumeric(dbt.TextString) OrElse dbt.TextString.Contains("*") Then                      '判断文本字符里面是否有数字
                                                         id = dbt.ObjectId
                                                     End If
                                                 End If
                                                 Return id <> ObjectId.Null
                                             End Function).ToList()
            If ymfy_Entlist.Count = 1 Then                                                    '找到了模具费
                Dim ymfyText As DBText = ymfy_Entlist(0)
                If ymfyText.TextString.Contains("*") Then
                    模具费用 = ""
                Else
                    模具费用 = Trim(ymfyText.TextString)
                End If
            Else
                模具费用 = "获取失败"
            End If
        Else
            模具费用 = "获取失败"
        End If
        Return 模具费用
    End Function
End Class
