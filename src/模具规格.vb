' Runs the MJNEW command, which validates a picked title-frame block, collects the drawing
' entities lying inside that frame, checks them and then either opens a pre-filled 模具规格窗体 or
' reports a model check against the document's other drawings. MJNEW calls GetBrZYDrawing to build
' a ZY_CAD record from the frame's bounding box, then passes that record to 图纸检测. The shared
' values MouldJT, MouldGG and MouldLB are cleared first, then set through ListMouldType, the
' category dialog and ExcelPrice, and finally read to preset the form, so that order of calls must
' be kept.
Imports System.Runtime.InteropServices

Imports ZALRIZA.常用未封装函数

Imports Acap = Autodesk.AutoCAD.ApplicationServices.Application
Imports AcBlocks = Autodesk.AutoCAD.DatabaseServices.BlockTable
Imports AcBlockTableRecord = Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
Imports AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports BlockReference = Autodesk.AutoCAD.DatabaseServices.BlockReference
Imports Circle = Autodesk.AutoCAD.DatabaseServices.Circle
Imports DBObject = Autodesk.AutoCAD.DatabaseServices.DBObject
Imports DBText = Autodesk.AutoCAD.DatabaseServices.DBText
Imports Editor = Autodesk.AutoCAD.EditorInput.Editor
Imports Entity = Autodesk.AutoCAD.DatabaseServices.Entity
Imports ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId
Imports ObjectIdCollection = Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
Public Class 模具规格
    ''' <summary>
    ''' Entry point for MJNEW. With 智能开模 switched off it skips all checks and opens an empty 模具规格窗体
    ''' without defaults.
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("MJNEW")>
    Public Sub MJNEW()

        If My.Settings.智能开模 = True Then
            Dim RES As ObjectId = SelectEnt("请选择图框")
            ' A null id from SelectEnt means nothing was picked, and the command then ends
            ' silently.
            If RES <> ObjectId.Null Then
                Dim BrEnt As BlockReference = Nothing
                ' The transaction only reads the picked object, so committing it changes nothing
                ' in the database.
                Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = RES.Database.TransactionManager.StartTransaction
                    Dim Ent As Entity = RES.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If TypeOf Ent Is BlockReference Then
                        Dim _BrEnt As BlockReference = Ent
                        ' Only a block whose name contains "ZALRIZA" and that carries attributes
                        ' counts as a frame. Any other pick falls through to the wrong-frame
                        ' message.
                        If _BrEnt.Name.Contains("ZALRIZA") Then
                            If _BrEnt.AttributeCollection.Count > 0 Then
                                BrEnt = _BrEnt
                            End If
                        End If
                    End If
                    Trans.Commit()
                End Using
                ' BrEnt is still Nothing when the pick was not a block or failed the name or
                ' attribute test, which leads to the command-line message at the end.
                If BrEnt <> Nothing Then
                    Dim Dic As Dictionary(Of String, String) = ReadBlock(BrEnt)
                    ' The BSTH attribute has to exist and be non-empty. A missing key and an empty
                    ' value each lead to their own message box.
                    If Dic.ContainsKey("BSTH") = True Then
                        If Dic("BSTH") <> "" Then

                            ' Collects everything inside the frame's bounding box. Its CheckEnt
                            ' list holds only layer "1" shapes that pass CAD_Entity_Type, so an
                            ' empty list means no usable geometry and gives the message below.
                            Dim ENTS = GetBrZYDrawing(BrEnt)

                            If ENTS.CheckEnt.Count > 0 Then

                                ' A False result from GeReMainID leads to pricing this frame on
                                ' its own. A True result leads to the else branch, which checks
                                ' this frame together with every drawing found in the active
                                ' document.
                                If 图纸检测.GeReMainID(ENTS) = False Then

                                    Dim zy_list As New List(Of ZY_CAD) From {ENTS}
                                    ' The list holds one item, so index 0 points to this frame.
                                    ' Any text returned is only shown as a notice, and the pricing
                                    ' continues after it.
                                    Dim _str = 图纸检测.CheckCAD(zy_list, True, 0)
                                    If _str <> "" Then
                                        MsgBox(_str, , "提示")
                                    End If

                                    ' Clears the shared values so nothing left from an earlier run
                                    ' can preset the form.
                                    MouldJT = ""
                                    MouldGG = ""
                                    MouldLB = ""

                                    MouldLB = ListMouldType(ENTS.CheckEnt)

                                    ' Finding any Region among the checked shapes forces the
                                    ' category dialog to open once, even if ListMouldType returned
                                    ' a category.
                                    Dim HasRegion As Boolean = False
                                    For Each ent As Entity In ENTS.CheckEnt
                                        If TypeOf ent Is Autodesk.AutoCAD.DatabaseServices.Region Then
                                            HasRegion = True
                                            Exit For
                                        End If
                                    Next

                                    If HasRegion = True Then
                                        Acap.ShowModalDialog(AcCoreApp.MainWindow.Handle, New 模具类别选择窗体, False)
                                    End If

                                    ' The dialog is shown again for as long as MouldLB still holds
                                    ' "错误", so the code after this loop only runs once that value
                                    ' has been replaced.
                                    While MouldLB = "错误"
                                        Acap.ShowModalDialog(AcCoreApp.MainWindow.Handle, New 模具类别选择窗体, False)
                                    End While

                                    ' Indexing CADDic throws if the frame has no ZL or WD
                                    ' attribute. The implicit conversion to Double also throws
                                    ' when the attribute text is not numeric.
                                    Dim ZL As Double = ENTS.CADDic("ZL")
                                    Dim WD As Double = ENTS.CADDic("WD")
                                    ' The price workbook is looked up in the 报价 folder next to the
                                    ' add-in DLL.
                                    Dim BJpath As String = GetMyDllPath() & "报价\常规.xls"
                                    Dim H As Double = ListMinH(ENTS.CheckEnt, 1)
                                    Dim LH As Double = ListLH(ENTS.CheckEnt)

                                    ' Runs after the category is settled, because MouldLB is one
                                    ' of its inputs.
                                    ExcelPrice(BJpath, WD, ZL, H, LH, MouldLB)

                                    Dim WIN As New 模具规格窗体
                                    ' Only these seven exact strings select a tonnage button. Any
                                    ' other value of MouldJT, including an empty one, leaves all
                                    ' seven unchecked.
                                    If MouldJT = "600T" Then
                                        WIN.RadioButton1.Checked = True
                                    ElseIf MouldJT = "800T" Then
                                        WIN.RadioButton2.Checked = True
                                    ElseIf MouldJT = "1320T" Then
                                        WIN.RadioButton3.Checked = True
                                    ElseIf MouldJT = "1800T" Then
                                        WIN.RadioButton4.Checked = True
                                    ElseIf MouldJT = "2750T" Then
                                        WIN.RadioButton5.Checked = True
                                    ElseIf MouldJT = "4000T" Then
                                        WIN.RadioButton6.Checked = True
                                    ElseIf MouldJT = "5000T" Then
                                        WIN.RadioButton7.Checked = True
                                    End If

                                    ' Assigned without a check, so an empty MouldGG leaves
                                    ' ComboBox1 blank.
                                    WIN.ComboBox1.Text = MouldGG

                                    ' The grade threshold grows with WD. For 平模 with WD = 200 the
                                    ' limit is 200/100 + 0.4 = 2.4, so H = 2.4 gives "B" and H =
                                    ' 2.3 gives "C". Any other category leaves RadioButton8,
                                    ' RadioButton9 and ComboBox2 untouched.
                                    If MouldLB = "平模" Then
                                        WIN.RadioButton8.Checked = True
                                        If H >= (WD / 100) + 0.4 Then
                                            WIN.ComboBox2.Text = "B"
                                        Else
                                            WIN.ComboBox2.Text = "C"
                                        End If
                                    ElseIf MouldLB = "分流模" Then
                                        WIN.RadioButton9.Checked = True
                                        ' This test is strict. With WD = 170 the limit is 2, so H
                                        ' = 2 gives "C" and only a larger H gives "B".
                                        If H > WD / 85 Then
                                            WIN.ComboBox2.Text = "B"
                                        Else
                                            WIN.ComboBox2.Text = "C"
                                        End If
                                    End If

                                    ' Hands the validated frame to the form so it can work with
                                    ' that block later.
                                    WIN.BrEnt = BrEnt

                                    ' Shown modeless, so MJNEW returns at once while the form
                                    ' stays open.
                                    Acap.ShowModelessDialog(AcCoreApp.MainWindow.Handle, WIN, False)
                                Else


                                    ' Builds ZY_CAD records for the frames in the active document,
                                    ' so this frame is checked in the context of the others.
                                    Dim List_Cad As List(Of ZY_CAD) = GetDocZYDrawing(AcCoreApp.DocumentManager.MdiActiveDocument)

                                    ' Walks backwards so RemoveAt does not shift entries that are
                                    ' still to be visited. Every older record for this same frame
                                    ' is dropped before the freshly built ENTS is appended.
                                    For index As Integer = List_Cad.Count - 1 To 0 Step -1
                                        If List_Cad(index).CADEnt = ENTS.CADEnt Then
                                            List_Cad.RemoveAt(index)
                                        End If
                                    Next
                                    List_Cad.Add(ENTS)

                                    ' ENTS was appended last, so index Count - 1 points CheckCAD
                                    ' at this frame. An empty result is reported as a pass.
                                    Dim _str = 图纸检测.CheckCAD(List_Cad, True, List_Cad.Count - 1)
                                    If _str = "" Then
                                        MsgBox("隔热料主型号无问题!", , "提示")
                                    Else
                                        MsgBox(_str, , "提示")
                                    End If
                                End If

                            Else
                                MsgBox("未检测到有效图形!", , "提示")
                            End If

                        Else
                            MsgBox("未检测到本司图号!", , "提示")
                        End If
                    Else
                        MsgBox("图框未包含本司图号!", , "提示")
                    End If
                Else
                    ' Unlike the other errors, this one goes to the command line. The vbCr ends
                    ' that line.
                    CAD_MSG("你选择的图框不对!" & vbCr)
                End If
            End If
        Else
            Acap.ShowModelessDialog(AcCoreApp.MainWindow.Handle, New 模具规格窗体, False)
        End If

    End Sub
    ''' <summary>
    ''' Builds the ZY_CAD record for one frame. Each of five SelectAll passes scans the whole
    ''' drawing with a DXF filter, and an entity is kept only if EntitySelecWindow places it inside
    ''' the frame's bounding box.
    ''' </summary>
    Private Function GetBrZYDrawing(BrEnt As BlockReference) As ZY_CAD
        Dim Min As Autodesk.AutoCAD.Geometry.Point3d
        Dim Max As Autodesk.AutoCAD.Geometry.Point3d
        ' Min and Max are filled here and reused as the window for every pass below.
        GetBox(BrEnt, Min, Max)
        Dim CheckAllEnt As New List(Of Entity)
        Dim CheckEnt As New List(Of Entity)
        Dim db As Autodesk.AutoCAD.DatabaseServices.Database = AcCoreApp.DocumentManager.MdiActiveDocument.Database
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = AcCoreApp.DocumentManager.MdiActiveDocument.Editor
        'region
        Dim myFilterList(8) As Autodesk.AutoCAD.DatabaseServices.TypedValue
        ' Group code -4 opens and closes the logical grouping, 0 filters by entity type and 8 by
        ' layer name. The result is (CIRCLE or LWPOLYLINE or ELLIPSE or REGION) on layer "1".
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "<AND"), 0)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "<OR"), 1)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "CIRCLE"), 2)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "LWPOLYLINE"), 3)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "ELLIPSE"), 4)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "REGION"), 5)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "OR>"), 6)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(8, "1"), 7)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "AND>"), 8)
        Dim SelectionFilter As New Autodesk.AutoCAD.EditorInput.SelectionFilter(myFilterList)
        Dim mySelection As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = ed.SelectAll(SelectionFilter)
        If mySelection.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            Dim SSet As Autodesk.AutoCAD.EditorInput.SelectionSet = mySelection.Value
            Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each selObj As Autodesk.AutoCAD.EditorInput.SelectedObject In SSet
                    Dim Ent As Entity = Trans.GetObject(selObj.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    ' CheckAllEnt keeps every layer "1" shape inside the frame. CheckEnt keeps
                    ' only those that CAD_Entity_Type also accepts.
                    If EntitySelecWindow(Ent, Min, Max) Then
                        CheckAllEnt.Add(Ent)
                        If CAD_Entity_Type(Ent, "") Then
                            CheckEnt.Add(Ent)
                        End If
                    End If
                Next
            End Using
        End If

        ' The "*TEXT" wildcard matches both TEXT and MTEXT on any layer. Later only DBText entries
        ' are examined for the decorated-surface label.
        Dim TextEnt As New List(Of Entity)
        'Text
        ReDim myFilterList(0)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "*TEXT"), 0)
        SelectionFilter = New Autodesk.AutoCAD.EditorInput.SelectionFilter(myFilterList)
        mySelection = ed.SelectAll(SelectionFilter)
        If mySelection.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            Dim SSet As Autodesk.AutoCAD.EditorInput.SelectionSet = mySelection.Value
            Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each selObj As Autodesk.AutoCAD.EditorInput.SelectedObject In SSet
                    Dim Ent As Entity = Trans.GetObject(selObj.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If EntitySelecWindow(Ent, Min, Max) Then
                        TextEnt.Add(Ent)
                    End If
                Next
            End Using
        End If

        ' Dimensions are collected from every layer, with only the frame window applied.
        Dim DimEnt As New List(Of Entity)
        'Dimension
        ReDim myFilterList(0)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "DIMENSION"), 0)
        SelectionFilter = New Autodesk.AutoCAD.EditorInput.SelectionFilter(myFilterList)
        mySelection = ed.SelectAll(SelectionFilter)
        If mySelection.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            Dim SSet As Autodesk.AutoCAD.EditorInput.SelectionSet = mySelection.Value
            Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each selObj As Autodesk.AutoCAD.EditorInput.SelectedObject In SSet
                    Dim Ent As Entity = Trans.GetObject(selObj.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If EntitySelecWindow(Ent, Min, Max) Then
                        DimEnt.Add(Ent)
                    End If
                Next
            End Using
        End If

        Dim CheckFourEnt As New List(Of Entity)

        ' Same type set as the first pass, but on layer "4". Only entities accepted by
        ' CAD_Entity_Type are kept, and there is no unfiltered list for this layer.
        ReDim myFilterList(8)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "<AND"), 0)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "<OR"), 1)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "CIRCLE"), 2)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "LWPOLYLINE"), 3)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "ELLIPSE"), 4)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "REGION"), 5)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "OR>"), 6)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(8, "4"), 7)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "AND>"), 8)
        SelectionFilter = New Autodesk.AutoCAD.EditorInput.SelectionFilter(myFilterList)
        mySelection = ed.SelectAll(SelectionFilter)
        If mySelection.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            Dim SSet As Autodesk.AutoCAD.EditorInput.SelectionSet = mySelection.Value
            Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each selObj As Autodesk.AutoCAD.EditorInput.SelectedObject In SSet
                    Dim Ent As Entity = Trans.GetObject(selObj.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If EntitySelecWindow(Ent, Min, Max) Then
                        If CAD_Entity_Type(Ent, "") Then
                            CheckFourEnt.Add(Ent)
                        End If
                    End If
                Next
            End Using
        End If

        Dim CheckSevenEnt As New List(Of Entity)

        ' Ten filter slots, indexes 0 to 9, because this pass lists five types. SPLINE, LINE and
        ' ARC replace ELLIPSE and REGION, the layer is "7", and no CAD_Entity_Type test is
        ' applied.
        ReDim myFilterList(9)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "<AND"), 0)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "<OR"), 1)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "CIRCLE"), 2)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "LWPOLYLINE"), 3)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "SPLINE"), 4)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "LINE"), 5)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "ARC"), 6)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "OR>"), 7)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(8, "7"), 8)
        myFilterList.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(-4, "AND>"), 9)
        SelectionFilter = New Autodesk.AutoCAD.EditorInput.SelectionFilter(myFilterList)
        mySelection = ed.SelectAll(SelectionFilter)
        If mySelection.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            Dim SSet As Autodesk.AutoCAD.EditorInput.SelectionSet = mySelection.Value
            Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each selObj As Autodesk.AutoCAD.EditorInput.SelectedObject In SSet
                    Dim Ent As Entity = Trans.GetObject(selObj.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If EntitySelecWindow(Ent, Min, Max) Then
                        CheckSevenEnt.Add(Ent)
                    End If
                Next
            End Using
        End If

        ' A missing BSTH attribute leaves the drawing name as an empty string rather than failing.
        Dim Dicbr = ReadBlock(BrEnt)
        Dim BR_Text As String = ""
        If Dicbr.ContainsKey("BSTH") Then
            BR_Text = Dicbr("BSTH")
        End If

        ' Picks DBText labels whose text, with spaces removed, contains either marker and whose
        ' original text gives 1 from GetNumber. MText entries never match. Detectedobj only serves
        ' as a found flag.
        Dim DecorateSurfList = TextEnt.Where(Function(value As Entity)
                                                 Dim Detectedobj As ObjectId = ObjectId.Null
                                                 If TypeOf value Is DBText Then
                                                     Dim _Txt = CType(value, DBText)
                                                     Dim t As String = Replace(_Txt.TextString, " ", "")
                                                     If (t.Contains("装饰面为") OrElse t.Contains("DECORATEDSURFACE")) Then

                                                         If GetNumber(_Txt.TextString) = 1 Then
                                                             Detectedobj = _Txt.ObjectId
                                                         End If
                                                     End If
                                                 End If
                                                 Return Detectedobj <> ObjectId.Null
                                             End Function).ToList

        ' Runs only when exactly one such label exists. Its box is widened 10 units to the right,
        ' and the first layer "7" entity crossing that box is dropped. Exit For is required
        ' because removing from CheckSevenEnt inside For Each would make the next iteration throw.
        If DecorateSurfList.Count = 1 Then
            Dim Min1 = MinPoint(DecorateSurfList(0))
            Dim Max1 = MaxPoint(DecorateSurfList(0))
            Max1 = New Autodesk.AutoCAD.Geometry.Point3d(Max1.X + 10, Max1.Y, 0)
            For Each ent As Entity In CheckSevenEnt
                If EntitySelectCrossingWindow(ent, Min1, Max1) Then
                    CheckSevenEnt.Remove(ent)
                    Exit For
                End If
            Next
        End If

        ' Bundles the frame, its attribute dictionary and all collected lists. CADName is the BSTH
        ' text or an empty string.
        Return New ZY_CAD With {.CADName = BR_Text, .CADEnt = BrEnt, .CADDic = Dicbr, .CheckAllEnt = CheckAllEnt, .CheckEnt = CheckEnt, .CheckFourEnt = CheckFourEnt, .CheckSevenEnt = CheckSevenEnt, .DimEnt = DimEnt, .TextEnt = TextEnt}

    End Function
End Class
