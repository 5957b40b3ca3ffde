' Implements three AutoCAD commands. AS runs CalculateWeight, which collects profile outlines and
' rounds their area, outer perimeter and the EntityMinD value. Outlines are picked either one at a
' time, with keywords that add or subtract further areas, or as one filtered multi-selection. On
' output it asks for a density to derive weight per metre, asks for a category through a dialog,
' and writes the figures into a block reference through UpdateBlock and AddBlockReferenceData. One
' string, KeyResult, carries the prompt state, and its sentinel values steer every nested loop. TS
' checks one polyline for closure, area agreement, joins and self-intersection, and HH opens or
' refocuses a single 壁厚窗体 form.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Public Class 计算重量

    <CommandMethod("AS")>
    Public Sub AS1()
        ' Any exception thrown inside the weight workflow ends up in this handler and is shown in
        ' a message box, including a CDbl failure in AddBlockReferenceData.
        Try
            Call CalculateWeight()
        Catch ex As System.Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub
#Region "面积计算1-12"
    ''' <summary>
    ''' KeyResult sentinels drive the flow. "取消" ends with at most a console summary, and "输出" goes
    ''' on to density, category and block output. "模式1" and "模式2" leave one mode's loops so the
    ''' outer loop restarts in the other mode. "图元合格" and "图元不合格" record whether the last pick
    ''' passed CAD_Entity_Type.
    ''' </summary>
    Sub CalculateWeight()
        ' Every entity highlighted in any pass or mode is added here and the list is never
        ' emptied, so the closing Unhighlight can clear all of them.
        Dim EntList As New List(Of Entity)
        Dim Ent As Entity
        Dim MJ As Double
        Dim ZC As Double
        Dim ZHJ As Double
        Dim MD As String = ""  '密度
        Dim LB As String = ""  '类别
        Dim ENTID As ObjectId
        Dim ZL_Show As String    '重量
        Dim MJ_Show As String
        Dim ZC_Show As String
        Dim WD_Show As String
        Dim KeyResult As String = ""
        Dim GRMessage As String = ""
        Do Until KeyResult = "取消" Or KeyResult = "输出"
            ' Each pass of the outer loop, including one started by a mode switch, begins from
            ' zero totals and a cleared XClB, and unhighlights what earlier passes highlighted.
            MJ = 0.0
            ZC = 0.0
            ZHJ = 0.0
            MD = ""
            XClB = ""
            LB = ""
            GRMessage = ""
            Unhighlight(EntList)
            ' Mode "1" takes one outline and then lets keywords add or subtract areas; mode 2
            ' takes a filtered multi-selection.
            If My.Settings.重量选择模式 = "1" Then
                Dim EntityTypeResult As Boolean = False
                Dim EntityType As String = ""
                Do Until KeyResult = "取消" Or KeyResult = "输出" Or KeyResult = "模式1"
                    ' After a rejected pick, EntityType, which was passed to CAD_Entity_Type on
                    ' the failed check, is put in front of the retry prompt.
                    If KeyResult = "图元不合格" Then
                        ENTID = SelectEnt(vbCr & EntityType & "请重新选择图元(单选模式)")
                    Else
                        ENTID = SelectEnt(vbCr & "请选择图元(单选模式)")
                    End If
                    ' A null id means the pick was cancelled, which ends the selection and leaves
                    ' only the summary step.
                    If Not ENTID = ObjectId.Null Then
                        If CAD_Entity_Type(ENTID, EntityType) Then
                            CAD_MSG(vbCr)
                            Ent = GetEntity(ENTID)
                            ' Perimeter, ZHJ, layer and the EntityGRSign check come only from this
                            ' first outline; A and S change only MJ. For example, an outline of
                            ' area 1200 followed by S on an inner outline of area 300 gives MJ
                            ' 900, while ZC still describes the first outline.
                            MJ = EntityArea(Ent)
                            ZC = EntityLength(Ent)
                            ZHJ = EntityMinD(Ent)
                            Ent.Highlight()
                            LB = Ent.Layer
                            If EntityGRSign(Ent) = True Then
                                GRMessage = "图形含有穿胶特征！"
                            End If
                            EntList.Add(Ent)
                            Do Until KeyResult = "取消" Or KeyResult = "输出" Or KeyResult = "模式1"
                                ' With argument 1 the prompt offers A, S, M, Set and O, and it
                                ' returns "" when the prompt status is not OK.
                                KeyResult = CAD_GetKeyWordsWeight(1)
                                If KeyResult = "A" Then
                                    ' The pick repeats until an entity passes the type check; a
                                    ' cancelled pick sets "取消", which also ends every enclosing
                                    ' loop and skips density and block output.
                                    Do Until KeyResult = "取消" Or KeyResult = "图元合格"
                                        If KeyResult = "图元不合格" Then
                                            ENTID = SelectEnt(vbCr & EntityType & "请重新选择一个图元")
                                        Else
                                            ENTID = SelectEnt(vbCr & "请选择一个图元")
                                        End If
                                        If Not ENTID = ObjectId.Null Then
                                            If CAD_Entity_Type(ENTID, EntityType) Then
                                                CAD_MSG(vbCr)
                                                Ent = GetEntity(ENTID)
                                                KeyResult = "图元合格"
                                                Ent.Highlight()
                                                MJ = MJ + EntityArea(Ent)
                                                EntList.Add(Ent)
                                            Else
                                                KeyResult = "图元不合格"
                                            End If
                                        Else
                                            KeyResult = "取消"
                                        End If
                                    Loop
                                ElseIf KeyResult = "S" Then
                                    Do Until KeyResult = "取消" Or KeyResult = "图元合格"
                                        If KeyResult = "图元不合格" Then
                                            ENTID = SelectEnt(vbCr & EntityType & "请重新选择一个图元")
                                        Else
                                            ENTID = SelectEnt(vbCr & "请选择一个图元")
                                        End If
                                        If Not ENTID = ObjectId.Null Then
                                            If CAD_Entity_Type(ENTID, EntityType) Then
                                                CAD_MSG(vbCr)
                                                Ent = GetEntity(ENTID)
                                                KeyResult = "图元合格"
                                                Ent.Highlight()
                                                ' Subtraction can take MJ to zero or below, in which
                                                ' case the final summary is not printed.
                                                MJ = MJ - EntityArea(Ent)
                                                EntList.Add(Ent)
                                            Else
                                                KeyResult = "图元不合格"
                                            End If
                                        Else
                                            KeyResult = "取消"
                                        End If
                                    Loop
                                ElseIf KeyResult = "O" Then
                                    KeyResult = "输出"
                                ElseIf KeyResult = "M" Then
                                    ' Writing 2 and returning "模式1" leaves the mode 1 loops but
                                    ' not the outer loop, which then restarts in mode 2 with
                                    ' zeroed totals.
                                    My.Settings.重量选择模式 = 2
                                    KeyResult = "模式1"
                                ElseIf KeyResult = "Set" Then
                                    Application.ShowModalDialog(Application.MainWindow.Handle, New 计算重量设置窗体(), False) '设置
                                    ' Clearing KeyResult after the settings dialog keeps this
                                    ' keyword loop running, so the user is prompted again.
                                    KeyResult = ""
                                ElseIf KeyResult = "" Then
                                    ' An empty result means the keyword prompt was not OK, and it
                                    ' is treated as a cancel.
                                    KeyResult = "取消"
                                End If
                            Loop
                        Else
                            ' A rejected first pick repeats the single-pick prompt with the
                            ' EntityType prefix.
                            KeyResult = "图元不合格"
                        End If
                    Else
                        KeyResult = "取消"
                    End If
                Loop

            ElseIf My.Settings.重量选择模式 = 2 Then
                Dim Editor1 As Editor = Application.DocumentManager.MdiActiveDocument.Editor
                Dim PS1 As PromptSelectionResult
                ' The thirteen values form (type is CIRCLE, LWPOLYLINE, ELLIPSE or REGION) AND
                ' (layer is 1, 4 or 8). DXF code 0 is the entity type, 8 the layer name and -4 the
                ' grouping operators, so entities on other layers are left out of the selection.
                Dim FilterType(12) As TypedValue
                FilterType.SetValue(New TypedValue(-4, "<AND"), 0)
                FilterType.SetValue(New TypedValue(-4, "<OR"), 1)
                FilterType.SetValue(New TypedValue(0, "CIRCLE"), 2)
                FilterType.SetValue(New TypedValue(0, "LWPOLYLINE"), 3)
                FilterType.SetValue(New TypedValue(0, "ELLIPSE"), 4)
                FilterType.SetValue(New TypedValue(0, "REGION"), 5)
                FilterType.SetValue(New TypedValue(-4, "OR>"), 6)
                FilterType.SetValue(New TypedValue(-4, "<OR"), 7)
                FilterType.SetValue(New TypedValue(8, "1"), 8)
                FilterType.SetValue(New TypedValue(8, "4"), 9)
                FilterType.SetValue(New TypedValue(8, "8"), 10)
                FilterType.SetValue(New TypedValue(-4, "OR>"), 11)
                FilterType.SetValue(New TypedValue(-4, "AND>"), 12)
                Dim Ssf1 As New SelectionFilter(FilterType)
                Dim Op1 As New PromptSelectionOptions With {
                    .MessageForAdding = vbCr & "请选择图元(多选模式只对1、4、8图层有效)"
                }
                PS1 = Editor1.GetSelection(Op1, Ssf1)
                If PS1.Status = PromptStatus.OK Then
                    Dim templist As List(Of Entity) = SSetToEntityList(PS1.Value)
                    ' Union drops entities already in EntList, so selecting an outline again does
                    ' not add it twice for the closing Unhighlight.
                    EntList = Enumerable.ToList(Enumerable.Union(EntList, templist))
                    ' When CAD_List_Type rejects the set, Exit Sub ends the command here, before
                    ' rounding, output and the closing Unhighlight.
                    If CAD_List_Type(templist) Then
                        Highlight(templist)
                        Do Until KeyResult = "取消" Or KeyResult = "输出" Or KeyResult = "模式2"
                            KeyResult = CAD_GetKeyWordsWeight(2)
                            ' Both O and a cancelled prompt compute the figures, so a cancel still
                            ' prints a summary. Only on O does EntityMinD get its default call; on
                            ' cancel it is called with False.
                            If KeyResult = "O" Or KeyResult = "" Then
                                If KeyResult = "O" Then
                                    KeyResult = "输出"
                                End If
                                If KeyResult = "" Then
                                    KeyResult = "取消"
                                End If
                                ' ZY_Sset is applied to the list before MaxEntity and ListArea
                                ' read it. Area is summed by ListArea over the whole set, while
                                ' ZHJ, perimeter, layer and the EntityGRSign check come from the
                                ' entity MaxEntity returns.
                                ZY_Sset(templist)
                                Dim EntBig As Entity = MaxEntity(templist)
                                If KeyResult = "输出" Then
                                    ZHJ = EntityMinD(EntBig)
                                Else
                                    ZHJ = EntityMinD(EntBig, False)
                                End If
                                ZC = EntityLength(EntBig)
                                If EntityGRSign(EntBig) = True Then
                                    GRMessage = "图形含有穿胶特征！"
                                End If
                                LB = EntBig.Layer
                                MJ = ListArea(templist, 1)
                            ElseIf KeyResult = "M" Then
                                ' This mirrors the mode 1 switch: "模式2" leaves only the mode 2
                                ' loop, and the outer loop restarts in mode 1.
                                My.Settings.重量选择模式 = 1
                                KeyResult = "模式2"
                            ElseIf KeyResult = "Set" Then
                                Application.ShowModalDialog(Application.MainWindow.Handle, New 计算重量设置窗体(), False) '设置
                                KeyResult = ""
                            End If
                        Loop
                    Else
                        CAD_MSG("*取消*" & vbCr & "存在不合规图元，请仔细检查高亮显示的图元！")
                        Exit Sub
                    End If
                Else
                    KeyResult = "取消"
                End If
            End If
        Loop
        ZL_Show = ""
        MJ_Show = ""
        ZC_Show = ""
        WD_Show = ""
        ' Each value is rounded with ZY_Round and formatted with DoubleDisplay at its own
        ' precision setting; the formatted strings are what reach the console and the block.
        MJ = ZY_Round(MJ, My.Settings.面积精度)
        MJ_Show = DoubleDisplay(MJ, My.Settings.面积精度)
        ZC = ZY_Round(ZC, My.Settings.周长精度)
        ZC_Show = DoubleDisplay(ZC, My.Settings.周长精度)
        ZHJ = ZY_Round(ZHJ, My.Settings.直径精度)
        WD_Show = DoubleDisplay(ZHJ, My.Settings.直径精度)
        If KeyResult = "输出" Then
            KeyResult = ""
            Do Until KeyResult = "取消" Or KeyResult = "输出"
                ' Empty input keeps the stored density, and numeric input replaces it in settings.
                ' Any other input re-prompts, and a cancelled prompt prints the summary without
                ' weight and ends the command.
                Dim Options1 As PromptStringOptions = New PromptStringOptions(vbCr & "请输入密度(" & My.Settings.密度 & "): ")
                Options1.AllowSpaces = False
                Dim ReResult As PromptResult = Application.DocumentManager.MdiActiveDocument.Editor.GetString(Options1)
                If ReResult.Status = PromptStatus.OK Then
                    If ReResult.StringResult = "" Then
                        MD = My.Settings.密度
                        KeyResult = "输出"
                    Else
                        If IsNumeric(ReResult.StringResult) Then
                            KeyResult = "输出"
                            MD = ReResult.StringResult
                            My.Settings.密度 = MD
                        Else
                            CAD_MSG(vbCr & "你输入的密度有误！")
                        End If
                    End If
                    If KeyResult = "输出" Then
                        Dim ZL1 As Double
                        ' MD is a string and is converted implicitly for the product. With area in
                        ' mm² and density in g/cm³, area × density / 1000 is kg per metre; for
                        ' example, 1350 × 2.7 / 1000 = 3.645 before rounding to the weight
                        ' precision.
                        ZL1 = ZY_Round(MJ * MD / 1000, My.Settings.重量精度)
                        ZL_Show = DoubleDisplay(ZL1, My.Settings.重量精度)
                        If GRMessage = "" Then
                            ' The bracketed value is the rounded perimeter times 0.6 without
                            ' DoubleDisplay formatting; a perimeter of 200 prints (120mm).
                            CAD_MSG(vbCr & vbLf & "面积:" & MJ_Show & "；外周长:" & ZC_Show & "mm" & "(" & ZC * 0.6 & "mm)；" & "最小外接圆:" & WD_Show & "mm" & "；重量:" & ZL_Show & "kg/m" & vbCr & vbLf)
                        Else
                            CAD_MSG(vbCr & vbLf & "面积:" & MJ_Show & "；外周长:" & ZC_Show & "mm" & "(" & ZC * 0.6 & "mm)；" & "最小外接圆:" & WD_Show & "mm" & "；重量:" & ZL_Show & "kg/m;" & GRMessage & vbCr & vbLf)
                        End If
                    End If
                Else
                    ' Nothing is printed when the area is zero or negative.
                    If MJ > 0 Then
                        If GRMessage = "" Then
                            CAD_MSG(vbCr & vbLf & "面积:" & MJ_Show & "；外周长:" & ZC_Show & "mm" & "(" & ZC * 0.6 & "mm)；" & "最小外接圆:" & WD_Show & "mm" & vbCr & vbLf)
                        Else
                            CAD_MSG(vbCr & vbLf & "面积:" & MJ_Show & "；外周长:" & ZC_Show & "mm" & "(" & ZC * 0.6 & "mm)；" & "最小外接圆:" & WD_Show & "mm" & ";" & GRMessage & vbCr & vbLf)
                        End If
                    End If
                    KeyResult = "取消"
                End If
            Loop
        Else
            ' Without output, only the summary without weight is printed, and again only for a
            ' positive area.
            If MJ > 0 Then
                If GRMessage = "" Then
                    CAD_MSG(vbCr & vbLf & "面积:" & MJ_Show & "；外周长:" & ZC_Show & "mm" & "(" & ZC * 0.6 & "mm)；" & "最小外接圆:" & WD_Show & "mm" & vbCr & vbLf)
                Else
                    CAD_MSG(vbCr & vbLf & "面积:" & MJ_Show & "；外周长:" & ZC_Show & "mm" & "(" & ZC * 0.6 & "mm)；" & "最小外接圆:" & WD_Show & "mm" & ";" & GRMessage & vbCr & vbLf)
                End If
            End If
        End If

        If KeyResult = "输出" Then
            KeyResult = ""
            Do Until KeyResult = "取消" Or KeyResult = "输出"
                ' The category is read from XClB, which was cleared at the start of the last pass,
                ' so an empty value after the dialog closes counts as a cancel; either branch ends
                ' this loop after one pass.
                Application.ShowModalDialog(Application.MainWindow.Handle, New 计算重量型材类别选择(), False) '重量选择类别
                If XClB <> "" Then
                    KeyResult = "输出"
                Else
                    KeyResult = "取消"
                    CAD_MSG(vbCr & "*取消*")
                End If
            Loop

        End If
        If KeyResult = "输出" Then

            KeyResult = ""
            Do Until KeyResult = "取消" Or KeyResult = "输出"
                ' Picking repeats until OutPutIDIsZY accepts the entity; a cancelled pick ends
                ' output without writing anything.
                ENTID = SelectEnt(vbCr & "请选择华远图框")
                If Not ENTID = ObjectId.Null Then
                    If OutPutIDIsZY(ENTID) Then
                        KeyResult = "输出"
                        ' WD gets the %%C prefix, AutoCAD's text control code for the diameter
                        ' symbol. The "LB" entry here is the category XClB, whereas the layer name
                        ' in LB is passed separately to AddBlockReferenceData.
                        Dim BData As Dictionary(Of String, String) = New Dictionary(Of String, String) From {{"MJ", MJ_Show}, {"WD", "%%C" & WD_Show}, {"ZC", ZC_Show}, {"ZL", ZL_Show}, {"LB", XClB}}
                        UpdateBlock(ENTID, BData) '更新图纸单据表
                        AddBlockReferenceData(ENTID, MD, LB, My.Settings.面积精度, My.Settings.重量精度) '更新图框
                        CAD_MSG("数据输入成功！")
                    Else
                        CAD_MSG(vbCr & "你选择的图元有问题，请重新选择！")
                    End If
                Else
                    KeyResult = "取消"
                End If
            Loop
        End If


        ' Clears the highlight from every entity collected in any pass.
        Unhighlight(EntList)
    End Sub
    ''' <summary>
    ''' Keeps the density and the two precisions as the block reference's only hyperlink. Name holds
    ''' the density, prefixed with "-" when the layer is "8", so 2.7 becomes "-2.7". SubLocation
    ''' holds the weight precision and Description the area precision, both converted to text. A
    ''' density already stored in the first hyperlink is compared first and a warning is printed
    ''' when it differs.
    ''' </summary>
    Private Sub AddBlockReferenceData(OutPutId As ObjectId, MD As String, LayerName As String, MJJD As Integer, ZLJD As Integer)
        Dim acCurDb As Database
        Dim OldMD As String
        acCurDb = HostApplicationServices.WorkingDatabase

        ' GetObject below runs inside this transaction. The commit writes the hyperlink change,
        ' and it is also reached for a null id, in which case nothing changes.
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            If Not (OutPutId = ObjectId.Null) Then
                Dim acBlkRef As BlockReference = OutPutId.GetObject(OpenMode.ForWrite)
                If acBlkRef.Hyperlinks.Count >= 1 Then
                    If Not acBlkRef.Hyperlinks(0).Name = "" Then
                        OldMD = acBlkRef.Hyperlinks(0).Name
                        ' The densities are compared as numbers, so 2.7 and 2.70 do not raise the
                        ' warning, and the leading minus of a layer-8 density is ignored.
                        If Not Math.Abs(CDbl(OldMD)) = CDbl(MD) Then
                            CAD_MSG(vbCr & vbLf & "密度和上次不一样！")
                        End If
                    End If
                    ' Removing from the last index down keeps the remaining indices valid while
                    ' the collection shrinks.
                    For j As Integer = acBlkRef.Hyperlinks.Count - 1 To 0 Step -1
                        acBlkRef.Hyperlinks.RemoveAt(j)
                    Next
                End If
                ' Create a new hyperlink object
                Dim oLink As HyperLink = New HyperLink()

                If Not LayerName = "8" Then
                    oLink.Name = MD
                Else
                    oLink.Name = "-" & MD
                End If

                oLink.SubLocation = ZLJD
                oLink.Description = MJJD

                acBlkRef.Hyperlinks.Insert(0, oLink)
            End If
            acTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Key 1 offers A, S, M, Set and O, and Key 2 offers M, Set and O; any other value gives only M
    ''' and O. O is the default, and AllowNone lets Enter end the prompt. Any status other than OK
    ''' returns "", which the callers treat as a cancel.
    ''' </summary>
    Private Function CAD_GetKeyWordsWeight(ByVal Key As Integer) As String
        CAD_GetKeyWordsWeight = ""
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acOpt As PromptKeywordOptions = New PromptKeywordOptions("请选择操作方式")
        If Key = 1 Then
            acOpt.Keywords.Add("A", "A", "加(A)")
            acOpt.Keywords.Add("S", "S", "减(S)")
        End If
        acOpt.Keywords.Add("M", "M", "模式(M)")
        If Key = 1 Then
            acOpt.Keywords.Add("Set", "Set", "设置(Set)")
        ElseIf Key = 2 Then
            acOpt.Keywords.Add("Set", "Set", "设置(Set)")
        End If
        acOpt.Keywords.Add("O", "O", "输出(O)")
        acOpt.Keywords.Default = "O"
        acOpt.AllowNone = True
        Dim accRes As PromptResult = acDoc.Editor.GetKeywords(acOpt)
        If accRes.Status = PromptStatus.OK Then
            CAD_GetKeyWordsWeight = accRes.StringResult
        End If
    End Function
#End Region

#Region "进行多线段的测试"
    ''' <summary>
    ''' Checks one polyline and prints all findings in one accumulated message, drawing marker
    ''' circles for open ends.
    ''' </summary>
    <CommandMethod("TS")>
    Public Sub TS()
        Dim aid As ObjectId = SelectEnt("请选择一个多线段图元")
        If Not aid = ObjectId.Null Then
            Using doclock As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
                Using tr As Transaction = aid.Database.TransactionManager.StartTransaction
                    Dim ent As Entity = aid.GetObject(OpenMode.ForRead)
                    If TypeOf ent Is Polyline Then
                        Dim pl As Polyline = ent
                        Dim MSGS As String = ""
                        ' Area2 is the absolute value of Polyline_Area, compared with
                        ' Polyline.Area at six decimals. A mismatch produces the message advising
                        ' QW and then PE.
                        Dim Area2 As Double = Math.Abs(Polyline_Area(pl))
                        If pl.Closed Then
                            If Not Math.Round(pl.Area, 6) = Math.Round(Area2, 6) Then
                                MSGS = "多线段闭合，面积不对请先用QW删除重复线，再用PE连接!"
                            Else
                                MSGS = "多线段闭合!"
                            End If
                        Else
                            Dim Ps As List(Of Point3d) = PolyLineToPoints(pl)
                            ' A gap above 0.3 drawing units between the first and last point
                            ' counts as open. A gap of 0.2 is treated as closed, and only the area
                            ' comparison decides the message.
                            If GetDistance(Ps(0), Ps(Ps.Count - 1)) > 0.3 Then
                                MSGS = "多线段不闭合(红色小圆圈)!"
                                ' Circles of radius 1 in colour index 1 mark both open ends and
                                ' are added to model space through AddEntityToModelspace.
                                Using acCirA As New Circle With {
                                    .Center = Ps(Ps.Count - 1),
                                    .Radius = 1
                                }
                                    Using acCirB As New Circle With {
                                        .Center = Ps(0),
                                        .Radius = 1
                                    }
                                        acCirA.Color = Color.FromColorIndex(ColorMethod.ByColor, 1)
                                        acCirB.Color = Color.FromColorIndex(ColorMethod.ByColor, 1)
                                        AddEntityToModelspace(acCirA)
                                        AddEntityToModelspace(acCirB)
                                    End Using
                                End Using
                            Else
                                If Math.Round(pl.Area, 6) = Math.Round(Area2, 6) Then
                                    MSGS = "多线段不闭合,不影响计算!"
                                Else
                                    MSGS = "多线段不闭合，面积不对请先用QW删除重复线，再用PE连接!"
                                End If
                            End If
                        End If
                        ' A False result from PolyLineIsDefect appends the join message; each
                        ' check adds to MSGS instead of replacing it.
                        If PolyLineIsDefect(ent, True) = False Then '如果存在不符合要求的两条线连接
                            MSGS = MSGS & "多线段存在非光滑连接，请确认对外观质量无影响(黄色小圆圈)!"
                        End If
                        If PolyLineIsIntersect(pl, True) = True Then
                            MSGS = MSGS & "多线段存在自相交(绿色小圆圈)!"
                        End If
                        CAD_MSG(MSGS & vbCr)
                    Else
                        CAD_MSG("你选择的图元不是多线段!" & vbCr)
                    End If
                    ' The transaction is committed even though the polyline was opened only for
                    ' reading.
                    tr.Commit()
                End Using
            End Using
        End If
    End Sub
#End Region
#Region "壁厚计算"
    <CommandMethod("HH")>
    Public Sub HH()
        ' HHForm holds one form. A new form is created only when none exists or the previous one
        ' was disposed; otherwise the open form just gets focus, and its text boxes are not
        ' refilled.
        If HHForm Is Nothing OrElse HHForm.IsDisposed Then
            HHForm = New 壁厚窗体
            Dim aid As ObjectId = GetCurrentViewBlockReference()
            If Not aid = ObjectId.Null Then
                Dim acBlkRef As BlockReference = GetEntity(aid)
                ' ZHD and KHD from the block in the current view fill the two text boxes only when
                ' the key exists and its value is non-empty. With no block found, this code fills
                ' nothing.
                Dim BData As Dictionary(Of String, String) = ReadBlock(acBlkRef)
                If BData.ContainsKey("ZHD") Then
                    If Not BData("ZHD") = "" Then
                        HHForm.TextBox1.Text = BData("ZHD")
                    End If
                End If
                If BData.ContainsKey("KHD") Then
                    If Not BData("KHD") = "" Then
                        HHForm.TextBox2.Text = BData("KHD")
                    End If
                End If
            End If
            ' Shown modeless, so the drawing stays usable while the form is open.
            Application.ShowModelessDialog(Application.MainWindow.Handle, HHForm, False)
        Else
            HHForm.Focus()
        End If
    End Sub
#End Region

End Class
