' Defines AutoCAD commands. PICK, PDF and JOINDRAWINGNEW only open dialogs. JOINFILE asks for J or
' E. With J, a dialog fills the shared InsertData collection and sets Esc. The drawings it lists
' are then exploded side by side into a new document built from acad.dwt, using InsertZYDraiwng.
' With E, the user selects block references whose name contains ZALRIZA. Each one gets a frame
' sized from its height and a name taken from its BSTH attribute or from ReadFileName. The objects
' that ReturnObjectID finds inside the frame are then written to their own DWG.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class 合并图纸

    <CommandMethod("PICK", CommandFlags.Session)>
    Public Sub PICK()
        Application.ShowModalDialog(Application.MainWindow.Handle, New 提取数据窗体, False)
    End Sub
    <CommandMethod("PDF")>
    Public Sub PDF()

        ' Only one PDF窗体 is kept in the shared PDFForm field. A new one is created only when none
        ' exists or the last one was closed; otherwise the open one is focused.
        If IsNothing(PDFForm) = True OrElse PDFForm.IsDisposed = True Then
            PDFForm = New PDF窗体
            PDFForm.FindFileName = GetCurrentDocumentName()
            ' The dialog is modeless, so the command returns at once and the form stays usable
            ' alongside the editor.
            Application.ShowModelessDialog(IntPtr.Zero, PDFForm, False)
        Else
            PDFForm.Focus()
        End If
    End Sub
    <CommandMethod("JOINDRAWINGNEW", CommandFlags.Session)>
    Public Sub JOINDRAWINGNEW()
        Application.ShowModalDialog(Application.MainWindow.Handle, New 合并图纸到图册窗体, False)
    End Sub
    <CommandMethod("JOINFILE", CommandFlags.Session)>
    Public Sub JOINFILE()
        Try
            Dim Keyword As String = ""
            Dim ZYDoc As Document
            ' Each branch below replaces the J or E keyword with 合并 or 分解, and an empty reply
            ' becomes 取消. Any of these ends the loop after one pass.
            While Keyword <> "取消" AndAlso Keyword <> "合并" AndAlso Keyword <> "分解"
                Keyword = GetKeyWords()
                If Keyword = "J" Then
                    Keyword = "合并"
                    ' This folder exists only while the merge dialog and insertions run. It is
                    ' deleted with all its contents at the end of this branch, whatever the
                    ' outcome.
                    If My.Computer.FileSystem.DirectoryExists(Environ("SystemDrive") & "\Temp\") = False Then My.Computer.FileSystem.CreateDirectory(Environ("SystemDrive") & "\Temp\")
                    ' InsertData is shared state, emptied before the dialog opens. The insertion
                    ' loop below reads whatever it holds once the dialog closes, unless Esc is
                    ' set.
                    If IsNothing(InsertData) = True Then
                        InsertData = New Collection
                    Else
                        If InsertData.Count > 0 Then InsertData.Clear()
                    End If
                    Application.ShowModalDialog(Application.MainWindow.Handle, New 合并图纸窗体, False)
                    If Esc = False Then
                        If InsertData.Count > 0 Then
                            ' The merged result always goes into a new drawing from acad.dwt, made
                            ' active so the later zoom applies to it.
                            ZYDoc = DocumentCollectionExtension.Add(Application.DocumentManager, "acad.dwt")
                            Application.DocumentManager.MdiActiveDocument = ZYDoc
                            Dim InsertBasePt As New Point3d
                            Dim InsertCount As Integer = 0
                            For Each FileData As JoinFileData In InsertData
                                InsertCount = InsertCount + 1
                                ' Count values of 11, 21, 31 and so on start a new row. This
                                ' applies only to the first entry of such a group, where its Count
                                ' differs from the previous entry.
                                If FileData.Count Mod 10 = 1 AndAlso FileData.Count > 10 Then
                                    If InsertData(InsertCount - 1).count <> InsertData(InsertCount).count Then
                                        Dim Count As Integer
                                        Dim Max As Double
                                        ' This scans forward from the current entry and counts
                                        ' each change of Count, stopping at 10 groups. Max takes
                                        ' the largest Y among the first entries of those groups.
                                        ' For example, if the groups start with Y values of 297
                                        ' and 420, then Max is 420.
                                        For i As Integer = InsertCount To InsertData.Count
                                            If i <> InsertCount Then
                                                If InsertData(i).Count <> InsertData(i - 1).Count Then
                                                    Count = Count + 1
                                                    If InsertData(i).Y > Max Then Max = InsertData(i).Y
                                                End If
                                            Else
                                                Count = 1
                                                Max = InsertData(i).Y
                                            End If
                                            If Count = 10 Then Exit For
                                        Next

                                        ' X resets to 0 and the row drops by the tallest group
                                        ' height plus 100. With Max 420 and a current Y of 0, the
                                        ' new base is (0, -520).
                                        InsertBasePt = New Point3d(0, InsertBasePt.Y - Max - 100, 0)
                                        InsertZYDraiwng(ZYDoc, FileData, InsertBasePt, 1)
                                        InsertBasePt = New Point3d(InsertBasePt.X + FileData.X, InsertBasePt.Y, 0)
                                    Else
                                        InsertZYDraiwng(ZYDoc, FileData, InsertBasePt, 1)
                                        InsertBasePt = New Point3d(InsertBasePt.X + FileData.X, InsertBasePt.Y, 0)
                                    End If
                                Else
                                    If InsertCount > 1 Then
                                        ' Inside a row, a change of Count from the previous entry
                                        ' adds a 50-unit gap before the next drawing.
                                        If FileData.Count <> InsertData(InsertCount - 1).count Then
                                            InsertBasePt = New Point3d(InsertBasePt.X + 50, InsertBasePt.Y, 0)
                                        End If
                                    End If
                                    InsertZYDraiwng(ZYDoc, FileData, InsertBasePt, 1)
                                    InsertBasePt = New Point3d(InsertBasePt.X + FileData.X, InsertBasePt.Y, 0)
                                End If
                                ' Zooming to the database extents after every insertion keeps the
                                ' growing result in view.
                                Zoom(ZYDoc.Database.Extmin, ZYDoc.Database.Extmax, New Point3d, 1, True)
                            Next
                            CAD_MSG("图纸合并已完成！" & vbCr)
                        Else
                            CAD_MSG("*取消*" & vbCr)
                        End If
                    Else
                        CAD_MSG("*取消*" & vbCr)
                    End If
                    ' Files saved to this folder by the E branch, when the drawing has no path,
                    ' are also removed the next time J runs.
                    If My.Computer.FileSystem.DirectoryExists(Environ("SystemDrive") & "\Temp\") = True Then My.Computer.FileSystem.DeleteDirectory(Environ("SystemDrive") & "\Temp\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                ElseIf Keyword = "E" Then
                    Keyword = "分解"
                    Dim BrCol As New Collection
                    Dim doc As Document = Application.DocumentManager.MdiActiveDocument
                    Dim Db As Database = doc.Database
                    Dim Ed As Editor = doc.Editor
                    Dim SecValue(3) As TypedValue
                    SecValue.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
                    SecValue.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 1)
                    ' Only block references whose name contains ZALRIZA can be selected.
                    SecValue.SetValue(New TypedValue(DxfCode.BlockName, "*ZALRIZA*"), 2)
                    SecValue.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 3)
                    Dim SecFilte As New Autodesk.AutoCAD.EditorInput.SelectionFilter(SecValue)
                    Dim SecRes As PromptSelectionResult = Ed.GetSelection(SecFilte)
                    ' This transaction stays open until the end of the E branch. That keeps the
                    ' entities collected in BrCol valid while their extents are read and the
                    ' frames are written out.
                    Using myt As Transaction = Db.TransactionManager.StartTransaction
                    If SecRes.Status = PromptStatus.OK Then
                        Dim SS As SelectionSet = SecRes.Value
                            For Each Id As SelectedObject In SS
                                Dim Ent As Entity = myt.GetObject(Id.ObjectId, OpenMode.ForRead)
                                BrCol.Add(Ent)
                            Next
                    End If
                    If BrCol.Count > 0 Then
                        Dim FilePath As String
                        FilePath = GetCurrentDocumentPath()
                        If FilePath = "" Then
                            If My.Computer.FileSystem.DirectoryExists(Environ("SystemDrive") & "\Temp\") = False Then My.Computer.FileSystem.CreateDirectory(Environ("SystemDrive") & "\Temp\")
                            FilePath = Environ("SystemDrive") & "\Temp\"
                        End If
                        Dim MSG As String = ""
                        Dim SucceedCount As Integer
                        Dim SavedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For Each Br As BlockReference In BrCol
                            ' An attribute tagged BSTH gives the output file name. Otherwise
                            ' ReadFileName is tried, but only for frames of the smaller height.
                            Dim CadInfo As Dictionary(Of String, String) = ReadBlock(Br)
                            Dim CADName As String = ""
                            If CadInfo.ContainsKey("BSTH") Then
                                CADName = CadInfo("BSTH")
                            End If
                            Dim MinPt As Point3d = Br.GeometricExtents.MinPoint
                            Dim MaxPt As Point3d = Br.GeometricExtents.MaxPoint
                            Dim CHeight As Double = MaxPt.Y - MinPt.Y
                            ' For a height between 195 and 205, the name is read from a 35 by 12
                            ' window at the top-right corner of the block. The frame is then
                            ' rebuilt as 297 wide by 280 tall. For example, block extents ending
                            ' at (500,300) give MaxPt (505,375) and MinPt (208,95).
                            If CHeight > 195 AndAlso CHeight < 205 Then
                                If CADName = "" Then
                                    CADName = ReadFileName(New Point3d(MaxPt.X - 35, MaxPt.Y - 12, 0), MaxPt)
                                End If
                                MaxPt = New Point3d(MaxPt.X + 5, MaxPt.Y + 75, 0)
                                MinPt = New Point3d(MaxPt.X - 297, MaxPt.Y - 280, 0)
                            ElseIf CHeight > 400 AndAlso CHeight < 410 Then
                                MaxPt = New Point3d(MaxPt.X + 8, MaxPt.Y + 110, 0)
                                MinPt = New Point3d(MaxPt.X - 594, MaxPt.Y - 522, 0)
                            End If
                            ' HashSet.Add is case-insensitive and returns False for a name already
                            ' used. So only the first block with a given name is written; names
                            ' with invalid file characters are skipped as well. Every skip leaves
                            ' SucceedCount below BrCol.Count.
                            If CADName <> "" AndAlso CADName.IndexOfAny(IO.Path.GetInvalidFileNameChars) < 0 AndAlso SavedNames.Add(CADName) Then
                                SucceedCount = SucceedCount + 1
                                Dim ObjCol As ObjectIdCollection = ReturnObjectID(MinPt, MaxPt)
                                Using NewDb As Database = New Database(True, True)
                                    ' MinPt is the base point, so the frame's lower-left corner
                                    ' becomes the origin of the new file.
                                    Db.Wblock(NewDb, ObjCol, MinPt, DuplicateRecordCloning.Ignore)
                                    NewDb.SaveAs(FilePath & CADName & ".dwg", DwgVersion.AC1032)
                                End Using
                            End If
                        Next
                        MSG = "CAD文件保存在" & FilePath & "下！"
                        ' Whenever any block was skipped, this message replaces the saved-location
                        ' message.
                        If SucceedCount <> BrCol.Count Then
                            MSG = "有个文件转化失败！"
                        End If
                        CAD_MSG(MSG)
                    End If
                    End Using
                ElseIf Keyword = "" Then
                    Keyword = "取消"
                End If
            End While
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message, vbOKOnly, "提示")
        End Try
    End Sub
    ''' <summary>
    ''' Any prompt status other than OK, such as Esc, yields an empty string, which JOINFILE treats
    ''' as cancel.
    ''' </summary>
    Private Function GetKeyWords() As String
        Dim str As String = ""
        Dim ZYDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim pKeyOpts As PromptKeywordOptions
        pKeyOpts = New PromptKeywordOptions(vbCr & "请选择操作方式")
        pKeyOpts.Keywords.Add("J", "J", "合并(J)")
        pKeyOpts.Keywords.Add("E", "E", "分解(E)")
        pKeyOpts.Keywords.Default = "J"
        pKeyOpts.AllowNone = True
        Dim pKeyRes As PromptResult = ZYDoc.Editor.GetKeywords(pKeyOpts)
        If pKeyRes.Status = PromptStatus.OK Then str = pKeyRes.StringResult
        Return str
    End Function
    ''' <summary>
    ''' The DWG is read into a side database and inserted as a block definition named after its
    ''' path. A temporary reference at InPt, with the given scale, is then exploded, and the pieces
    ''' are appended to model space. The reference itself is never added to the drawing.
    ''' </summary>
    Private Sub InsertZYDraiwng(ByVal Doc As Document, ByVal FileData As JoinFileData, ByVal InPt As Point3d, scale As Double)
        Dim FilePath As String = FileData.FilePath
        ' The window spans X by Y from InPt, widened by 0.1 on each side, so nested blocks lying
        ' exactly on the sheet border still pass EntitySelecWindow.
        Dim MinPt As New Point3d(InPt.X - 0.1, InPt.Y - 0.1, 0)
        Dim MaxPt As New Point3d(InPt.X + FileData.X + 0.1, InPt.Y + FileData.Y + 0.1, 0)
        Using xDB As New Database(False, True)
            xDB.ReadDwgFile(FilePath, IO.FileShare.Read, True, vbNullString)
            ' CloseInput(True) reads the whole file into memory so the source file is released
            ' before the temp folder is deleted.
            xDB.CloseInput(True)
            ' JOINFILE runs with CommandFlags.Session, so the document must be locked explicitly
            ' before its database is changed.
            Using Doc.LockDocument()
                Using myT As Transaction = Doc.TransactionManager.StartTransaction()
                    Dim blockId As ObjectId = Doc.Database.Insert(FilePath, xDB, False)
                    Dim Bt As BlockTable = CType(myT.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                    Using ModelSpc As BlockTableRecord = CType(myT.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
                        Using br As BlockReference = New BlockReference(InPt, blockId)
                            br.ScaleFactors = New Scale3d(scale, scale, scale)
                            Using DbObjCol As New DBObjectCollection
                                br.Explode(DbObjCol)
                                For Each ent As Entity In DbObjCol
                                    ' Nested block references are kept only if EntitySelecWindow
                                    ' accepts them for this window; all other exploded entities
                                    ' are always kept.
                                    If TypeOf (ent) Is BlockReference Then
                                        If EntitySelecWindow(ent, MinPt, MaxPt) Then
                                            ModelSpc.AppendEntity(ent)
                                            myT.AddNewlyCreatedDBObject(ent, True)
                                        End If
                                    Else
                                        ModelSpc.AppendEntity(ent)
                                        myT.AddNewlyCreatedDBObject(ent, True)
                                    End If
                                Next
                            End Using
                        End Using
                    End Using
                    myT.Commit()
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the text of the single TEXT or MTEXT object in the window, with spaces removed. It
    ''' returns an empty string when there is no such object or more than one.
    ''' </summary>
    Private Function ReadFileName(ByVal MinPt As Point3d, ByVal MaxPt As Point3d) As String
        Dim FileName As String = ""
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim Db As Database = doc.Database
        Dim Ed As Editor = doc.Editor
        Dim SecValue(0) As TypedValue
        SecValue.SetValue(New TypedValue(DxfCode.Start, "*TEXT"), 0)
        Dim SecFilte As New Autodesk.AutoCAD.EditorInput.SelectionFilter(SecValue)
        Dim SecRes As PromptSelectionResult = Ed.SelectWindow(MinPt, MaxPt, SecFilte)
        If SecRes.Status = PromptStatus.OK Then
            ' Objects fully inside the window are tried first. Only when none are found is the
            ' search widened to objects crossing it.
            If SecRes.Value.Count = 0 Then
                SecRes = Ed.SelectCrossingWindow(MinPt, MaxPt, SecFilte)
            End If
        End If
        If SecRes.Status = PromptStatus.OK Then
            Dim SS As SelectionSet = SecRes.Value
            If SS.Count = 1 Then
                Using acTrans As Transaction = Db.TransactionManager.StartTransaction
                    For Each obj As SelectedObject In SS
                        Dim Ent As Entity = acTrans.GetObject(obj.ObjectId, OpenMode.ForRead)
                        If Ent.ObjectId.ObjectClass.Name = "AcDbText" Then
                            Using acText As DBText = Ent
                                FileName = Replace(acText.TextString, " ", "")
                            End Using
                        ElseIf Ent.ObjectId.ObjectClass.Name = "AcDbMText" Then
                            Using acMText As MText = Ent
                                FileName = Replace(acMText.Text, " ", "")
                            End Using
                        End If
                    Next
                End Using
            End If
        End If
        Return FileName
    End Function
    ''' <summary>
    ''' Collects the IDs of every object fully inside the window, with no type filter, for Wblock.
    ''' An unsuccessful selection returns an empty collection.
    ''' </summary>
    Private Function ReturnObjectID(ByVal MinPt As Point3d, ByVal MaxPt As Point3d) As ObjectIdCollection
        Dim ObjIDCol As New ObjectIdCollection
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim Db As Database = doc.Database
        Dim Ed As Editor = doc.Editor
        Dim SecRes As PromptSelectionResult = Ed.SelectWindow(MinPt, MaxPt)
        If SecRes.Status = PromptStatus.OK Then
            Dim SS As SelectionSet = SecRes.Value
            Using acTrans As Transaction = Db.TransactionManager.StartTransaction
                For Each obj As SelectedObject In SS
                    ObjIDCol.Add(obj.ObjectId)
                Next
            End Using
        End If
        Return ObjIDCol
    End Function
End Class
