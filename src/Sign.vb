' Adds two AutoCAD commands: N inserts a signature block chosen from DWG files in the Name folder
' beside the DLL and dates it, while AT adds only the date. N shows the dialog, which returns its
' choice through the shared InsertNamePath. Both commands then call GetPoint for a point and a
' paper size guessed from the entities at the pick. A3 or A4 then sets the text height, offsets
' and block scale.
Imports System.IO                           '路径
Imports Autodesk.AutoCAD.Internal

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class 签名
    <CommandMethod("N")>
    Public Sub N()
        Dim pt As Point3d
        If My.Computer.FileSystem.DirectoryExists(GetMyDllPath() & "Name\") Then
            ' Cleared first so that a dialog closed without a choice leaves it empty and the
            ' cancel branch runs.
            InsertNamePath = ""
            Application.ShowModalDialog(Application.MainWindow.Handle, New 签名窗体, False)
            ' Gives the drawing focus back after the modal dialog, before the point prompt.
            Utils.SetFocusToDwgView()
            If InsertNamePath <> "" Then
                ' GetPoint sets Paper only on a pick, so an empty Paper means the point prompt was cancelled.
                Dim Paper As String = ""
                GetPoint(pt, Paper)
                If Paper <> "" Then InsertSignName(InsertNamePath, pt, Paper)
            Else
                CAD_MSG("*取消*")
            End If
        Else
            MsgBox("路径：" & GetMyDllPath() & "下未检测到Name文件夹！", vbOKOnly, "提示")
        End If
    End Sub

    <CommandMethod("AT")>
    Public Sub AT()
        Dim Pt As Point3d
        Try
            Dim Paper As String = ""
            GetPoint(Pt, Paper)
            If Paper = "A3" Then
                ' A pick at (100, 200) puts the A3 text at (102.4, 202.4), because mode 2 offsets
                ' by 1.5 times the scale.
                ZYAddTime(New Point3d(Pt.X, Pt.Y, 0), 6.4, 1.6, 2)
            ElseIf Paper = "A4" Then
                ZYAddTime(New Point3d(Pt.X, Pt.Y, 0), 4, 1, 2)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly,"提示")
        End Try
    End Sub

    ''' <summary>
    ''' Sets Pt and Paper only on a successful pick; Paper starts at A4 and either test below can
    ''' raise it to A3.
    ''' </summary>
    Private Sub GetPoint(ByRef Pt As Point3d, ByRef Paper As String) '获取点的坐标
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim ppo As PromptPointOptions = New PromptPointOptions(vbLf & _
                "请选择一个插入点")
        Dim ppr As PromptPointResult = Application.DocumentManager.MdiActiveDocument.Editor.GetPoint(ppo)
        If ppr.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            Pt = ppr.Value
            Paper = "A4"
            ' A pick at (100, 200) searches the square from (99.5, 199.5) to (100.5, 200.5), so
            ' only entities crossing within half a unit count.
            Dim pt1 As Point3d = New Point3d(Pt.X - 0.5, Pt.Y - 0.5, 0)
            Dim pt2 As Point3d = New Point3d(Pt.X + 0.5, Pt.Y + 0.5, 0)

            Dim vType(3) As TypedValue
            ' The OR pair lets an entity match INSERT or LINE; two bare type codes would both have
            ' to match, which would select nothing.
            vType.SetValue(New TypedValue(DxfCode.Operator, "<OR"), 0)
            vType.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 1)
            vType.SetValue(New TypedValue(DxfCode.Start, "LINE"), 2)
            vType.SetValue(New TypedValue(DxfCode.Operator, "OR>"), 3)
            Dim ss_filter As SelectionFilter = New SelectionFilter(vType)

            Dim SelectRes As PromptSelectionResult = ed.SelectCrossingWindow(pt1, pt2, ss_filter)
            If SelectRes.Status = PromptStatus.OK Then
                Dim ss As SelectionSet = SelectRes.Value
                Using trans As Transaction = db.TransactionManager.StartTransaction
                    Dim DblCol As New DoubleCollection
                    For Each selObj As SelectedObject In ss
                        Dim ent As Entity = trans.GetObject(selObj.ObjectId, OpenMode.ForRead)
                        If selObj.ObjectId.ObjectClass.DxfName = "INSERT" Then
                            Dim br As BlockReference = ent
                            ' Only a block whose name contains both ZALRIZA and ZY_A3 switches to
                            ' A3. A3 found here is never turned back to A4 by the line check.
                            If br.Name.Contains("ZALRIZA") Then
                                If br.Name.Contains("ZY_A3") Then
                                    Paper = "A3"
                                End If
                            End If
                        ElseIf selObj.ObjectId.ObjectClass.DxfName = "LINE" Then
                            Dim line As Line = ent
                            DblCol.Add(line.Length)
                        End If
                    Next
                    If DblCol.Count > 0 Then
                        ' Lines of 55 and 80 give a minimum of 55, inside the open range 50 to 60,
                        ' so Paper becomes A3; a minimum of 40 or exactly 50 changes nothing.
                        Dim MIN As Double = DblCol.ToArray.Min
                        If MIN > 50 AndAlso MIN < 60 Then
                            Paper = "A3"
                        End If
                    End If
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' The offsets for modes 1 and 2 are multiplied by scale, and the text is passed to
    ''' AddEntityToModelspace under a document lock.
    ''' </summary>
    Private Sub ZYAddTime(ByVal InPt As Point3d, ByVal height As Double, ByVal scale As Double, ByVal mode As Integer) '插入时间
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using doc.LockDocument
            Using trans As Transaction = db.TransactionManager.StartTransaction
                Using td As New DBText()
                    If mode = 1 Then
                        td.Position = New Point3d(InPt.X + 19.5 * scale, InPt.Y + 1.5 * scale, 0)
                    ElseIf mode = 2 Then
                        td.Position = New Point3d(InPt.X + 1.5 * scale, InPt.Y + 1.5 * scale, 0)
                    End If
                    ' The year, then the month and day padded to two digits, joined by dots; month
                    ' 3 and day 7 end the string in .03.07.
                    td.TextString = Now.Year.ToString & "." & Format(Now.Month, "00") & "." & Format(Now.Day, "00")
                    td.Height = height
                    td.WidthFactor = 0.6

                    Dim Stable As TextStyleTable = trans.GetObject(db.TextStyleTableId, OpenMode.ForRead)
                    ' NOTE is applied only if the drawing defines it; otherwise no style is set
                    ' here.
                    If Stable.Has("NOTE") Then
                        td.TextStyleId = Stable("NOTE")
                    End If
                    AddEntityToModelspace(td)
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    Private Sub InsertSignName(ByVal FilePath As String, ByVal InPt As Point3d, ByVal Paper As String) '插入签名
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim FileName As String = Path.GetFileNameWithoutExtension(FilePath)
        Using doc.LockDocument
            Using trans As Transaction = doc.TransactionManager.StartTransaction
                Dim bt As BlockTable = trans.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
                Dim btr As BlockTableRecord = trans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim SignBr As BlockReference
                Dim td As DBText
                ' An existing definition with the file's base name is reused, so the DWG is read
                ' only once per drawing.
                If bt.Has(FileName) Then
                    SignBr = New BlockReference(InPt, bt(FileName))
                Else
                    ' A side database without defaults or a document; FileShare.ReadWrite lets the
                    ' file be read while it is open elsewhere, and CloseInput(True) loads it fully
                    ' before Insert.
                    Using BlkDb As Database = New Database(False, True)
                        BlkDb.ReadDwgFile(FilePath, FileShare.ReadWrite, True, Nothing)
                        BlkDb.CloseInput(True)
                        ' Insert makes a new block definition from the drawing; renaming it to the
                        ' base file name lets the bt.Has check above find it next time.
                        Dim objBTRId As ObjectId = doc.Database.Insert(FilePath, BlkDb, False)
                        Dim objBTR As BlockTableRecord = trans.GetObject(objBTRId, OpenMode.ForWrite)
                        objBTR.Name = FileName
                        SignBr = New BlockReference(InPt, objBTRId)
                    End Using
                End If
                td = New DBText
                ' For a point at (100, 200), A3 scales the block by 1.6 and puts the date at
                ' (131.2, 202.4) with height 6.4; A4 gives (119.5, 201.5) with height 4.
                If Paper = "A3" Then
                    SignBr.ScaleFactors = New Scale3d(1.6, 1.6, 1.6)

                    td.Position = New Point3d(InPt.X + 19.5 * 1.6, InPt.Y + 1.5 * 1.6, 0)
                    td.Height = 6.4
                ElseIf Paper = "A4" Then
                    td.Position = New Point3d(InPt.X + 19.5, InPt.Y + 1.5, 0)
                    td.Height = 4
                End If
                td.TextString = Now.Year.ToString & "." & Format(Now.Month, "00") & "." & Format(Now.Day, "00")
                td.WidthFactor = 0.6
                Dim Stable As TextStyleTable = trans.GetObject(doc.Database.TextStyleTableId, OpenMode.ForRead)
                If Stable.Has("NOTE") Then
                    td.TextStyleId = Stable("NOTE")
                End If
                btr.AppendEntity(SignBr)
                btr.AppendEntity(td)
                trans.AddNewlyCreatedDBObject(td, True)
                trans.AddNewlyCreatedDBObject(SignBr, True)
                SignBr.Dispose()
                td.Dispose()
                trans.Commit()
            End Using
        End Using
    End Sub
End Class
