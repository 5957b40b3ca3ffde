' A form that queues drawing names and cuts each drawing's title-block frames out into separate
' drawing files. The left list is filled from the current document's folder or from a file dialog,
' and names are moved into the right-hand queue without duplicates. Button6 then processes the
' queue head-first: it builds each path from the folder in TextBox1, passes it to WblockZY, and
' removes the head item. WblockZY writes one DWG per frame under SystemDrive\Temp and appends the
' resulting JoinFileData entries to the shared InsertData collection. The shared Esc flag, polled
' after each file, lets the run stop early.
Imports System.IO
Imports System.Threading
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class 合并图纸窗体
    ''' <summary>
    ''' Set once when the form is constructed. An empty value skips filling the file list and
    ''' setting the dialog's start folder.
    ''' </summary>
    Public Path As String = GetCurrentDocumentPath()

    Private Sub 合并图纸_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Path <> "" Then
            Dim collFile As Collection = GetCADFileName(Path)
            For Each item As String In collFile
                ListBox1.Items.Add(item)
            Next
            OpenFileDialog1.InitialDirectory = Path
        End If
        ListBox2.Sorted = True
        ListBox2.Sorted = True
        Label1.Text = "全部文件(" & ListBox1.Items.Count & "个文件)"
        Label2.Text = ""
        TextBox1.Text = Path
        ' Preselects the active drawing's name in the left list if that name was listed.
        ListBox1.SelectedItem = GetCurrentDocumentName()
    End Sub

    ''' <summary>
    ''' Copies every name in the left list into the queue, skipping names already queued. Button2
    ''' does the same for the selected names only.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        For Each itm As String In ListBox1.Items
            If ListBox2.Items.Count = 0 Then
                ListBox2.Items.Add(itm)
            Else
                If ListBox2.Items.Contains(itm) = False Then
                    ListBox2.Items.Add(itm)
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

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        For Each itm As String In ListBox1.SelectedItems
            If ListBox2.Items.Count = 0 Then
                ListBox2.Items.Add(itm)
            Else
                If ListBox2.Items.Contains(itm) = False Then
                    ListBox2.Items.Add(itm)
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
        ' The selection is copied to an array first, because removing items while enumerating
        ' SelectedItems would change the collection being walked.
        For Each itm In ListBox2.SelectedItems.Cast(Of Object)().ToArray()
            ListBox2.Items.Remove(itm)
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
            Dim collFileName As String() = OpenFileDialog1.SafeFileNames
            ' The trailing backslash is needed because Button6 builds each path by appending the
            ' name and ".dwg" directly to this text.
            TextBox1.Text = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName) & "\"
            ListBox1.Items.Clear()
            ListBox2.Items.Clear()
            For Each item As String In collFileName
                ' CompareMethod.Text makes the removal case-insensitive, so "Plan.DWG" is listed
                ' as "Plan". Every occurrence of ".dwg" in the name is removed.
                ListBox1.Items.Add(Replace(item, ".dwg", "", , , CompareMethod.Text))
            Next
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Each pass takes the head of the queue and always removes it afterwards, whether or not
    ''' frames were extracted. So the queue shrinks by one per file until it is empty or Esc is set.
    ''' </summary>
    Private Sub Button6_Click_1(sender As Object, e As EventArgs) Handles Button6.Click
        If (ListBox2.Items.Count > 0) Then
            Button6.Enabled = False
            Dim xh As Integer
            ' Esc is cleared before the watcher thread starts. It is tested only after a file
            ' finishes, so a file in progress is always completed.
            Esc = False
            Dim escThread As Thread = New Thread(AddressOf CheckESC)
            escThread.Start()
            ' The active document stays locked for the whole batch, not per file.
            Using lock = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument()
                While ListBox2.Items.Count > 0                '总循环，判断待处理图纸是否为0，筛选图纸
                    xh = xh + 1
                    ' Selecting and refreshing the head item shows which file is currently being
                    ' processed.
                    ListBox2.SelectedItem = ListBox2.Items(0)
                    ListBox2.Focus()
                    ListBox2.Refresh()
                    Dim DrawingName As String = ListBox2.Items(0)
                    Dim myPath As String = TextBox1.Text & DrawingName & ".dwg"
                    Dim cPath As String = myPath
                    ' A folder text containing a double backslash is treated as a network
                    ' location. The file is first copied to SystemDrive\CAD, and that folder is
                    ' deleted after the loop.
                    If TextBox1.Text.Contains("\\") Then
                        cPath = Environ("SystemDrive") & "\CAD\" & DrawingName & ".dwg"
                        My.Computer.FileSystem.CopyFile(myPath, cPath)
                    End If
                    ' xh counts only files that yielded output. For example, if the second file
                    ' fails, the third file is still passed 2.
                    If Not WblockZY(cPath, xh, InsertData) Then
                        xh = xh - 1
                    End If
                    ListBox2.Items.Remove(ListBox2.Items(0))
                    Label2.Text = "有" & ListBox2.Items.Count & "个文件待处理"
                    Label2.Refresh()
                    If Esc Then Exit While
                End While
            End Using
            If My.Computer.FileSystem.DirectoryExists(Environ("SystemDrive") & "\CAD\") Then My.Computer.FileSystem.DeleteDirectory(Environ("SystemDrive") & "\CAD\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            escThread.Abort()
            Close()
        Else
            MsgBox("请选择要处理的文件！")
        End If
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Close()
    End Sub

    ''' <summary>
    ''' Reads FilePath into a side database, keeps frames that no long line crosses, and, when 1 to
    ''' 5 remain, saves each frame's window as its own DWG. It returns True only in that case. Any
    ''' exception makes it return False.
    ''' </summary>
    Private Function WblockZY(FilePath As String, FileNum As Integer, ByRef InsertName As Collection) As Boolean
        WblockZY = False

        Try
            ' A database with no default content and no document; CloseInput(True) loads the whole
            ' file into memory.
            Using jcDb As New Database(False, True)
                jcDb.ReadDwgFile(FilePath, System.IO.FileShare.ReadWrite, False, vbNullString)
                jcDb.CloseInput(True)

                Dim DBEntity As New List(Of Entity)
                Dim DBLine As New List(Of Entity)
                Dim FrameList As New List(Of ZY_CAD)
                Using jcTrans As Transaction = jcDb.TransactionManager.StartTransaction
                    Dim jcBt As BlockTable = jcTrans.GetObject(jcDb.BlockTableId, OpenMode.ForRead)
                    Dim jcBtr As BlockTableRecord = jcTrans.GetObject(jcBt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                    For Each brId As ObjectId In jcBtr
                        Dim dbo As Entity = jcTrans.GetObject(brId, OpenMode.ForRead)
                        ' Every model-space entity is kept as a candidate for the later window
                        ' selection, including the frames themselves.
                        DBEntity.Add(dbo)         '添加图层所有实体
                        ' Frames are block references with attributes whose name contains
                        ' "ZALRIZA".
                        If TypeOf dbo Is BlockReference Then        '添加所有图纸，存在属性，名称含zy的图框
                            Dim br As BlockReference = dbo
                            If br.AttributeCollection.Count > 0 Then
                                If br.Name.Contains("ZALRIZA") Then FrameList.Add(New ZY_CAD With {.CADEnt = dbo})
                            End If
                        ElseIf TypeOf dbo Is Line Then          '添加长度大于220的直线，判断是否需要拆分
                            Dim lin As Line = dbo
                            If lin.Length >= 220 Then DBLine.Add(dbo)
                        End If
                    Next

                If DBLine.Count > 0 Then
                    ' The list is walked backwards so that RemoveAt does not skip the next frame.
                    ' A frame is dropped as soon as one line of length 220 or more crosses its
                    ' extents.
                    For ii = FrameList.Count - 1 To 0 Step -1
                        Dim minP = FrameList(ii).CADEnt.GeometricExtents.MinPoint
                        Dim maxP = FrameList(ii).CADEnt.GeometricExtents.MaxPoint
                        For Each lin As Line In DBLine
                            If EntitySelectCrossingWindow(lin, minP, maxP) Then
                                FrameList.RemoveAt(ii)
                                Exit For
                            End If
                        Next
                    Next
                End If
                ' Zero frames, or more than five, leave the result False and write nothing.
                If FrameList.Count <= 5 AndAlso FrameList.Count >= 1 Then
                    WblockZY = True

                    Dim JoinList As New List(Of JoinFileData), iC As Integer
                    For Each cadFrames In FrameList
                        iC = iC + 1
                        Dim TKAttDic = ReadBlock(cadFrames.CADEnt)
                        Dim NewDwgTxt As String = ""
                        ' A BSTH attribute on the frame supplies the output file name. Without it,
                        ' a single text found in the title box is used instead.
                        If TKAttDic.ContainsKey("BSTH") Then NewDwgTxt = TKAttDic.Item("BSTH")
                        Dim minP = cadFrames.CADEnt.GeometricExtents.MinPoint
                        Dim maxP = cadFrames.CADEnt.GeometricExtents.MaxPoint

                        ' dy is the frame's height. Near 200 gives a 297×280 window: frame max
                        ' (500,300) becomes maxP (505,375) and minP (208,95). minP2/maxP2 must be
                        ' taken from the original maxP before it moves; they mark a 35×12
                        ' title-text box at the frame's top-right corner. Heights outside both
                        ' ranges keep the frame extents, and lx and ly are not assigned here.
                        Dim dy As Double = maxP.Y - minP.Y, minP2 As Point3d, maxP2 As Point3d, lx As Double, ly As Double
                        If dy > 195 AndAlso dy < 205 Then
                            maxP2 = maxP
                            minP2 = New Point3d(maxP.X - 35, maxP.Y - 12, 0)
                            maxP = New Point3d(maxP.X + 5, maxP.Y + 75, 0)
                            minP = New Point3d(maxP.X - 297, maxP.Y - 280, 0)
                            lx = 297
                            ly = 280
                        ElseIf dy > 400 AndAlso dy < 410 Then
                            maxP = New Point3d(maxP.X + 8, maxP.Y + 110, 0)
                            minP = New Point3d(maxP.X - 594, maxP.Y - 522, 0)
                            lx = 594
                            ly = 522
                        End If

                        ' Pads the window by 0.1 on each side. For a height of about 405 with
                        ' frame max (1000,600), the window becomes (413.9,187.9) to
                        ' (1008.1,710.1).
                        minP = New Point3d(minP.X - 0.1, minP.Y - 0.1, 0)
                        maxP = New Point3d(maxP.X + 0.1, maxP.Y + 0.1, 0)
                        Using eIds As New ObjectIdCollection
                            Dim InsertDBText As New Collection
                            ' Entities taken by one frame are removed from DBEntity so that later
                            ' frames do not collect them again. This does not happen for the last
                            ' frame, for a single frame, or for entities kept as title-text
                            ' candidates.
                            For ii = DBEntity.Count - 1 To 0 Step -1
                                Dim ent As Entity = DBEntity(ii)
                                If EntitySelecWindow(ent, minP, maxP) Then       '找到在窗口内的所有实体
                                    eIds.Add(ent.ObjectId)
                                    If NewDwgTxt = "" AndAlso EntitySelecWindow(ent, minP2, maxP2) Then
                                        InsertDBText.Add(ent)
                                    Else
                                        If FrameList.Count > 1 AndAlso Not iC = FrameList.Count Then
                                            DBEntity.Remove(ent)
                                        End If
                                    End If
                                End If
                            Next
                            ' The title is used only when exactly one entity lies in the title
                            ' box. The object class name decides whether it is read as DBText or
                            ' MText, and spaces are stripped from it.
                            If NewDwgTxt = "" AndAlso InsertDBText.Count = 1 Then
                                For Each iDB In InsertDBText
                                    If iDB.ObjectId.ObjectClass.Name = "AcDbText" Then
                                        Dim dbt As DBText = iDB
                                        NewDwgTxt = Replace(dbt.TextString, " ", "")
                                    ElseIf iDB.ObjectId.ObjectClass.Name = "AcDbMText" Then
                                        Dim m As MText = iDB
                                        NewDwgTxt = Replace(m.Text, " ", "")
                                    End If
                                Next
                            End If
                            Using tarDB As New Database(True, False)
                                Dim myPath As String = ""
                                ' minP is passed as the base point, so the window's lower-left
                                ' corner becomes the new drawing's origin.
                                jcDb.Wblock(tarDB, eIds, minP, DuplicateRecordCloning.Ignore)
                                If NewDwgTxt = "" Then
                                    ' Falls back to the source name plus the frame's position. For
                                    ' example, the second frame of Plan.dwg is saved as Plan2.dwg.
                                    myPath = Environ("SystemDrive") & "\Temp\" & System.IO.Path.GetFileNameWithoutExtension(FilePath) & iC & ".dwg"
                                Else
                                    myPath = Environ("SystemDrive") & "\Temp\" & NewDwgTxt & ".dwg"
                                    Dim tempDir As String = System.IO.Path.GetFullPath(Environ("SystemDrive") & "\Temp\")
                                    ' If the title text resolves to a path outside
                                    ' SystemDrive\Temp, the numbered fallback name is used
                                    ' instead.
                                    If Not System.IO.Path.GetFullPath(myPath).StartsWith(tempDir, StringComparison.OrdinalIgnoreCase) Then
                                        myPath = Environ("SystemDrive") & "\Temp\" & System.IO.Path.GetFileNameWithoutExtension(FilePath) & iC & ".dwg"
                                    End If
                                End If
                                tarDB.SaveAs(myPath, DwgVersion.Current)
                                ' lx and ly record the 297×280 or 594×522 window size. Count
                                ' carries the file's sequence number from Button6.
                                JoinList.Add(New JoinFileData With {.FilePath = myPath, .X = lx, .Y = ly, .Count = FileNum})
                            End Using
                        End Using
                    Next
                    ' Entries are sorted by output path before they are appended, so InsertName
                    ' gets each file's frames in path order. Nothing is appended if an exception
                    ' occurs earlier.
                    JoinList.Sort(Function(a, b) a.FilePath.CompareTo(b.FilePath))
                    For Each item In JoinList
                        InsertName.Add(item)
                    Next
                End If
                End Using
            End Using
        Catch ex As Exception
            WblockZY = False
            Exit Function
        End Try
    End Function


End Class
