' Builds a queue of drawing names and then processes each queued DWG in turn. ListBox1 holds
' candidate names, taken from the active drawing's folder or from a file dialog. ListBox2 holds
' the queue without duplicates, and TextBox1 holds the folder each queued name is joined to. The
' run button opens a new document from acad.dwt, locks it, and passes each queued file with a
' running number to WblockZY, while a separate thread watches for Esc. WblockZY reads the file
' into a side database and picks out title blocks; SacelEntityList picks a drawing scale from an
' entity's size and can rotate and scale a list of entities.
Imports acg = Autodesk.AutoCAD.Geometry
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Threading
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Public Class 合并图纸到图册窗体
    ''' <summary>
    ''' Folder of the active drawing; when it is empty, Load lists no files and TextBox1 stays
    ''' empty.
    ''' </summary>
    Public Path As String = 常用已封装函数.GetCurrentDocumentPath()
    Private Sub 整理图册窗体_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Path <> "" Then
            Dim FileNameList As Collection = 常用已封装函数.GetCADFileName(Path) '从路径中获取图号文件列表
            For Each FileName As String In FileNameList
                ListBox1.Items.Add(FileName) '将图号装载入列表
            Next
            OpenFileDialog1.InitialDirectory = Path
        End If
        ' Only the first mode can be chosen; Button6 has empty branches for the other two.
        RadioButton1.Checked = True
        RadioButton2.Enabled = False
        RadioButton3.Enabled = False
        ListBox2.Sorted = True '列表自动排序
        ListBox2.Sorted = True '列表自动排序
        Label1.Text = "全部文件(" & ListBox1.Items.Count & "个文件)"
        Label2.Text = ""
        TextBox1.Text = Path
        ' Preselects the active drawing's name in ListBox1 so that Button2 can queue it at once.
        ListBox1.SelectedItem = 常用已封装函数.GetCurrentDocumentName()
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        For Each FileName As String In ListBox1.Items '将listbox1中的所有项逐项遍历
            If ListBox2.Items.Count = 0 Then
                ListBox2.Items.Add(FileName)
            Else
                ' Contains keeps the queue free of duplicates; because ListBox2 is sorted, new
                ' names are placed in order rather than appended.
                If Not ListBox2.Items.Contains(FileName) Then
                    ListBox2.Items.Add(FileName)
                End If
            End If
        Next
        ListBox1.ClearSelected() '清除所有选中
        If ListBox2.Items.Count <> 0 Then
            Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
        Else
            Label2.Text = "未选中文件"
        End If
        ' Moving focus to the run button lets Enter start processing next.
        Button6.Focus()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Same as Button1, but only for the names selected in ListBox1.
        For Each FileName As String In ListBox1.SelectedItems '将listbox1中的选中项逐项遍历
            If ListBox2.Items.Count = 0 Then
                ListBox2.Items.Add(FileName)
            Else
                If Not ListBox2.Items.Contains(FileName) Then
                    ListBox2.Items.Add(FileName)
                End If
            End If
        Next
        ListBox1.ClearSelected() '清除所有选中
        If ListBox2.Items.Count <> 0 Then
            Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
        Else
            Label2.Text = "未选中文件"
        End If
        Button6.Focus()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ListBox2.Items.Remove(ListBox2.SelectedItem)
        ListBox2.ClearSelected()
        ListBox2.Sorted = True '列表自动排序
        If ListBox2.Items.Count <> 0 Then
            Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
        Else
            Label2.Text = "未选中文件"
        End If
        ' Focus goes to the run button only while more than one name remains queued.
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
            ' SafeFileNames gives bare file names, so the folder is taken separately from
            ' FileName.
            Dim FilesName() As String = OpenFileDialog1.SafeFileNames()
            ' OpenFileDialog屏幕选择打开单个或者多个文件,OpenFileDialog.FileName返回值是string，所有选择的文件拼接成一个string，每个文件被""包括。多个文件用空格隔开
            ' OpenFileDialog.SafeFileNames返回值是stringsrray，所有选择文件的【文件名】，组成一个string数组
            TextBox1.Text = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName) & "\"
            ' Both lists are cleared so the queue cannot keep names from the previous folder.
            ListBox1.Items.Clear()
            ListBox2.Items.Clear()
            For Each fname As String In FilesName
                ' The case-insensitive Replace turns "A01.DWG" into "A01", and it removes ".dwg"
                ' wherever it occurs in the name.
                ListBox1.Items.Add(Replace(fname, ".dwg", "", , , CompareMethod.Text))
            Next
        Else
            Exit Sub
        End If
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If ListBox2.Items.Count > 0 Then
            ' Disabling the button prevents a second run from starting; the Esc flag is reset
            ' before the watcher starts so that an earlier run's Esc does not end this one.
            Button6.Enabled = False
            常用未封装函数.Esc = False
            Dim checkEscThread As New Thread(AddressOf 常用已封装函数.CheckESC)  ' new一个新线程用来监控Esc Key Event
            checkEscThread.Start()
            Try
            Dim FileNum As Integer
            If RadioButton1.Checked Then
                ' The new document from acad.dwt becomes the active one, and the lock below is
                ' taken on it.
                Dim Templatedwg As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Add("acad.dwt")
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = Templatedwg
                ' The lock is held for the whole loop, not per file.
                Using Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument()
                    ' Each pass takes the head of the queue and removes it, so the loop ends when
                    ' the queue is empty or Esc is seen.
                    Do While ListBox2.Items.Count > 0
                        FileNum += 1
                        ' Selecting, focusing and refreshing show the file being worked on,
                        ' because the loop runs on the UI thread.
                        ListBox2.SelectedItem = ListBox2.Items(0)
                        ListBox2.Focus()
                        ListBox2.Refresh()
                        Dim FileName As String = ListBox2.Items(0)
                        ' Example: TextBox1 "D:\dwg\" and name "A01" give "D:\dwg\A01.dwg";
                        ' FileNum is 1 for the first file.
                        Dim WblockPath As String = TextBox1.Text & FileName & ".dwg"
                        WblockZY(WblockPath, FileNum)
                        ListBox2.Items.Remove(ListBox2.Items(0))
                        ' Esc is checked only after a file finishes; unprocessed names stay
                        ' queued, but the form still closes below.
                        If 常用未封装函数.Esc Then
                            Exit Do
                        End If
                        ListBox2.Refresh()
                    Loop
                End Using
            ElseIf RadioButton2.Checked Then
            ElseIf RadioButton3.Checked Then
            End If
            Finally
            ' Finally stops the watcher thread even if processing a file throws.
            checkEscThread.Abort()
            End Try
            Me.Close()
        Else
            MsgBox("请选择要处理的文件！", , "提示")
        End If
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Reads one DWG without opening it as a document and collects its model-space entities, the
    ''' title-block candidates and the long lines.
    ''' </summary>
    Private Function WblockZY(FilePath As String, FileNum As Integer) As Boolean
        Dim FileName As String = System.IO.Path.GetFileNameWithoutExtension(FilePath)
        ' The database is created empty and without a document; ReadDwgFile with
        ' FileShare.ReadWrite can read a file that is open elsewhere, and CloseInput(True) loads
        ' it fully and releases the file.
        Using CurrentDataBase As New Database(False, True)
            CurrentDataBase.ReadDwgFile(FilePath, System.IO.FileShare.ReadWrite, True, Nothing)
            CurrentDataBase.CloseInput(True)
            Dim entityList As List(Of Entity) = New List(Of Entity)
            Dim LineList As List(Of Entity) = New List(Of Entity)
            Dim BlockRefList As List(Of BlockReference) = New List(Of BlockReference)
            Using trans As Transaction = CurrentDataBase.TransactionManager.StartTransaction
                Dim bt As BlockTable = trans.GetObject(CurrentDataBase.BlockTableId, OpenMode.ForRead)
                Dim btr As BlockTableRecord = trans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                ' Every model-space entity goes into entityList; only block references and lines
                ' are also sorted into the other lists.
                For Each EntId As ObjectId In btr
                    Dim Ent As Entity = trans.GetObject(EntId, OpenMode.ForRead)
                    entityList.Add(Ent)
                    If TypeOf Ent Is BlockReference Then
                        Dim BlockRef As BlockReference = Ent
                        ' A block counts as a title block only if its name contains "ZALRIZA" and
                        ' it has at least one attribute.
                        If BlockRef.Name.Contains("ZALRIZA") Then
                            If BlockRef.AttributeCollection.Count > 0 Then
                                BlockRefList.Add(BlockRef)
                            End If
                        End If
                    ElseIf TypeOf Ent Is Line Then
                        Dim ZYLine As Line = Ent
                        ' Only lines at least 220 drawing units long are kept as possible frame
                        ' lines.
                        If ZYLine.Length >= 220 Then
                            LineList.Add(Ent)
                        End If
                    End If
                Next
            If BlockRefList.Count > 0 Then
                If LineList.Count > 0 Then
                    ' Iterating backwards lets RemoveAt drop a candidate without shifting the
                    ' indices still to be visited.
                    For i As Integer = BlockRefList.Count - 1 To 0 Step -1
                        Dim minP3ds As Point3d = 常用已封装函数.MinPoint(BlockRefList(i))
                        Dim maxP3ds As Point3d = 常用已封装函数.MaxPoint(BlockRefList(i))
                        For Each zyline As Line In LineList
                            If 常用已封装函数.EntitySelectCrossingWindow(zyline, minP3ds, maxP3ds) = True Then
                                BlockRefList.RemoveAt(i)
                                ' Exit For stops checking lines once a block is removed, so the
                                ' same index is never removed twice.
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If
            If BlockRefList.Count >= 1 And BlockRefList.Count <= 5 Then
            End If
            End Using
        End Using
        Return False
    End Function
    ''' <summary>
    ''' In mode 1, finds the largest entity's extents and may rotate all entities 90 degrees about
    ''' its centre. It then picks a scale string from its size multiplied by BL and scales the
    ''' entities by the matching factor.
    ''' </summary>
    Private Function SacelEntityList(ByRef EntityList As List(Of Entity), BL As Double, Mode As Integer) As Dictionary(Of String, Object)
        Dim val As New Dictionary(Of String, Object)
        Dim newBL As Double
        Dim BLStr As String
        Dim MidPt As New Point3d
        If Mode = 1 Then '按大小定比例
            Dim maxEnt As Entity = 常用已封装函数.MaxEntity(EntityList)
            Dim minP As Point3d = 常用已封装函数.MinPoint(maxEnt)
            Dim maxP As Point3d = 常用已封装函数.MaxPoint(maxEnt)
            MidPt = 常用已封装函数.GetCenter(minP, maxP)
            ' gc is the extent along X and kd the extent along Y, both before BL is applied.
            Dim gc As Double = Math.Abs(maxP.X - minP.X)
            Dim kd As Double = Math.Abs(maxP.Y - minP.Y)
            ' Example: BL 1, gc 40, kd 100: 100 exceeds 50, and 60 is less than 100, so every
            ' entity is rotated.
            If gc * BL > 50 Or kd * BL > 50 Then
                If 1.5 * gc * BL < kd * BL Then '宽高比
                    For Each ToUseEnt As Entity In EntityList
                        常用已封装函数.RotaEntity(ToUseEnt, MidPt, 90)
                    Next
                End If
            End If
            ' The X band is chosen first, then the Y band within it; example: BL 1, gc 100, kd 150
            ' falls in 35–125 and 90–180, giving newBL 0.5 and "1:2".
            If gc * BL <= 35 Then
                If kd * BL <= 35 Then
                    newBL = BL * 2
                    BLStr = "2:1"
                ElseIf kd * BL > 35 And kd * BL <= 90 Then
                    newBL = BL
                    BLStr = "1:1"
                ElseIf kd * BL > 90 And kd * BL <= 180 Then
                    newBL = BL / 2
                    BLStr = "1:2"
                ElseIf kd * BL > 180 And kd * BL <= 360 Then
                    newBL = BL / 4
                    BLStr = "1:4"
                ElseIf kd * BL > 360 Then
                    newBL = BL / 8
                    BLStr = "1:8"
                End If
            ElseIf gc * BL > 35 And gc * BL <= 125 Then
                If kd * BL <= 90 Then
                    newBL = BL
                    BLStr = "1:1"
                ElseIf kd * BL > 90 And kd * BL <= 180 Then
                    newBL = BL / 2
                    BLStr = "1:2"
                ElseIf kd * BL > 180 And kd * BL <= 360 Then
                    newBL = BL / 4
                    BLStr = "1:4"
                ElseIf kd * BL > 360 Then
                    newBL = BL / 8
                    BLStr = "1:8"
                End If
            ElseIf gc * BL > 125 And gc * BL <= 250 Then
                If kd * BL <= 180 Then
                    newBL = BL / 2
                    BLStr = "1:2"
                ElseIf kd * BL > 180 And kd * BL <= 360 Then
                    newBL = BL / 4
                    BLStr = "1:4"
                ElseIf kd * BL > 360 Then
                    newBL = BL / 8
                    BLStr = "1:8"
                End If
            ElseIf gc * BL > 250 And gc * BL <= 500 Then
                If kd * BL <= 360 Then
                    newBL = BL / 4
                    BLStr = "1:4"
                ElseIf kd * BL > 360 Then
                    newBL = BL / 8
                    BLStr = "1:8"
                End If
            ElseIf gc * BL > 500 Then
                newBL = BL / 8
                BLStr = "1:8"
            End If
            ' The test is against 1, not BL, so with BL 2 and "1:1" the entities are still scaled
            ' by 2.
            If newBL <> 1 Then
                For Each ToUseEnt As Entity In EntityList
                    常用已封装函数.SalceEntity(ToUseEnt, MidPt, newBL)
                Next
            End If
        End If
        ' When Mode is not 1, BLStr is Nothing and MidPt is the origin.
        val.Add("BLStr", BLStr)
        val.Add("MidPt", MidPt)
        Return val
    End Function


End Class
