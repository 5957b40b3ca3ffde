' Runs the BJ quoting command, which loops on a keyword prompt until one of three pricing modes
' runs or the user cancels. Mode 1 reads attribute values from a picked frame block, passes them
' to ExcelPrice along with a workbook chosen by the 报价类别 setting, and then writes or updates a fee
' table near the frame's lower-right corner. Mode 2 prices groups of selected circles, polylines
' and ellipses and writes weight, 外接圆 and fee text at a picked point. Mode 3 totals the 开模费 texts
' that mode 2 writes. In mode 1 the helpers open their own transactions while the command's
' transaction is still open, so nothing they write is kept unless that outer transaction commits.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Acap = Autodesk.AutoCAD.ApplicationServices.Application
Imports Exception = Autodesk.AutoCAD.Runtime.Exception
Imports ZALRIZA.常用已封装函数
Imports ZALRIZA.常用未封装函数
''' <summary>
''' Keeps no fields of its own; the price that mode 2 reads after each ExcelPrice call comes from
''' 常用未封装函数.MouldPrice.
''' </summary>
Public Class 报价

#Region "报价命令"

    ''' <summary>
    ''' Entry point for BJ. Every branch of the loop either sets mode to a value that ends the loop
    ''' or resets it to "" to prompt again. Any System.Exception ends the command with a message
    ''' box.
    ''' </summary>
    <CommandMethod("BJ")>
    Public Sub BJ()
        Try
            Dim mode As String
            mode = ""
            ' "1", "2" and "3" run once and then leave the loop. "Set" resets mode to "" so the
            ' prompt comes back. Anything else, including the "" returned when the prompt is not
            ' OK, becomes "取消".
            Do Until mode = "取消" OrElse mode = "1" OrElse mode = "2" OrElse mode = "3"
                mode = CAD_GetKeyWordsBJ()
                If mode = "1" Then
                    Dim TKId As ObjectId
                    TKId = 常用已封装函数.SelectEnt("请选择星河图框")
                    If TKId <> ObjectId.Null Then
                        ' The DXF name check guarantees the object is a block reference before it
                        ' is cast to BlockReference below.
                        If TKId.ObjectClass.DxfName = "INSERT" Then
                            Using doclock As DocumentLock = Acap.DocumentManager.MdiActiveDocument.LockDocument()
                                Using trans As Transaction = TKId.Database.TransactionManager.StartTransaction()
                                    Dim Ent1 As BlockReference
                                    Ent1 = TKId.GetObject(OpenMode.ForRead)
                                    ' Only block references whose name contains "ZALRIZA" and that
                                    ' carry attributes are treated as frames.
                                    If Ent1.Name.Contains("ZALRIZA") AndAlso Ent1.AttributeCollection.Count > 0 Then
                                        ' The frame's extents are taken here so the fee-table
                                        ' position can be derived from its lower-right corner.
                                        Dim MinPt As Point3d = MinPoint(Ent1)
                                        Dim MaxPt As Point3d = MaxPoint(Ent1)
                                        ' Resets the shared price to the placeholder before
                                        ' ExcelPrice runs, so the fee text is written from
                                        ' whatever MouldPrice holds after that call.
                                        MouldPrice = "****"
                                        Dim TKAttDic As Dictionary(Of String, String) = ReadBlock(Ent1)
                                        ' Each attribute is converted from String to Double
                                        ' implicitly. A missing key or non-numeric text throws,
                                        ' and the catch reports it; the transaction is then
                                        ' disposed without Commit, so nothing is changed.
                                        Dim WD As Double = TKAttDic("WD")
                                        Dim ZL As Double = TKAttDic("ZL")
                                        Dim BL As Double = TKAttDic("BL")
                                        Dim BC As Double = TKAttDic("BC")
                                        ' Only WD and ZL must be non-zero. BL is passed to
                                        ' ListMinH and BC decides between the new-mould and
                                        ' change-mould wording.
                                        If WD <> 0 AndAlso ZL <> 0 Then
                                            Dim EntList As List(Of Entity) = GetCheckEnt(Ent1)
                                            If EntList.Count > 0 Then
                                                Dim MouldType As String = ListMouldType(EntList)
                                                Dim MinH As Double = ListMinH(EntList, BL)
                                                Dim LH As Double = ListLH(EntList)
                                                Dim ReportLeiBie As String = My.Settings.报价类别
                                                ' The workbook is looked up as GetMyDllPath() &
                                                ' "报价\" & category & ".xls", where the category is
                                                ' the 报价类别 setting, so each category needs its own
                                                ' .xls beside the DLL.
                                                Dim ExcelPath As String = 常用已封装函数.GetMyDllPath() & "报价\" & ReportLeiBie & ".xls"
                                                ExcelPrice(ExcelPath, WD, ZL, MinH, LH, MouldType)
                                                Dim InputPoint As Point3d
                                                Dim ScaleBlock As Double
                                                ' The table is anchored at a fixed offset from the
                                                ' frame's lower-right corner. The window checked for
                                                ' an existing table is the table's own footprint: 35
                                                ' × 8.5 at scale 1, or 56 × 13.6 for A3 frames,
                                                ' which is 35 × 8.5 times the 1.6 later passed as
                                                ' the scale.
                                                If Ent1.Name.Contains("A3") Then
                                                    InputPoint = New Point3d(MaxPt.X - 19.2, MinPt.Y + 44.8, 0)
                                                    ScaleBlock = 1.6
                                                    MinPt = New Point3d(InputPoint.X - 56, InputPoint.Y, 0)
                                                    MaxPt = New Point3d(InputPoint.X, InputPoint.Y + 13.6, 0)
                                                Else
                                                    InputPoint = New Point3d(MaxPt.X - 12, MinPt.Y + 28, 0)
                                                    ScaleBlock = 1
                                                    MinPt = New Point3d(InputPoint.X - 35, InputPoint.Y, 0)
                                                    MaxPt = New Point3d(InputPoint.X, InputPoint.Y + 8.5, 0)
                                                End If
                                                ' Collects model-space entities that
                                                ' EntityIntersectBox reports for the table's
                                                ' footprint, so an existing fee table is updated
                                                ' rather than duplicated.
                                                Using EntDBCollection As DBObjectCollection = GetEntityWindows(MinPt, MaxPt)
                                                    ' First pass: the window only counts as an existing
                                                    ' table if it holds a DBText whose trimmed text is
                                                    ' exactly 模具费 or 改模费.
                                                    Dim FoundMouldFee As Boolean = False
                                                    If EntDBCollection.Count > 0 Then
                                                        For Each WinEnt As Entity In EntDBCollection
                                                            If TypeOf WinEnt Is DBText Then
                                                                Dim MouldText1 As DBText = WinEnt
                                                                If Trim(MouldText1.TextString) = "模具费" OrElse Trim(MouldText1.TextString) = "改模费" Then
                                                                    FoundMouldFee = True
                                                                    Exit For
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                    ' Second pass rewrites the label and price texts in
                                                    ' place. ChangeMouldPrice is only called when the
                                                    ' text actually differs.
                                                    If FoundMouldFee Then
                                                        For Each WinEnt As Entity In EntDBCollection
                                                            If TypeOf WinEnt Is DBText Then
                                                                Dim MouldText1 As DBText = WinEnt
                                                                If Trim(MouldText1.TextString) = "模具费" OrElse Trim(MouldText1.TextString) = "改模费" Then
                                                                    ' BC = 0 forces the 模具费 label and BC > 0 forces 改模费.
                                                                    ' A negative BC matches neither branch, so the label
                                                                    ' is left as it is.
                                                                    If BC = 0 Then
                                                                        If Trim(MouldText1.TextString) <> "模具费" Then
                                                                            ChangeMouldPrice(MouldText1, "模具费")
                                                                        End If
                                                                    ElseIf BC > 0 Then
                                                                        If Trim(MouldText1.TextString) <> "改模费" Then
                                                                            ChangeMouldPrice(MouldText1, "改模费")
                                                                        End If
                                                                    End If
                                                                Else
                                                                    ' Any DBText in the window that is numeric or
                                                                    ' contains "*" is treated as the price cell. With BC
                                                                    ' > 0 the price is masked as "****"; with BC = 0 it
                                                                    ' is replaced by MouldPrice.
                                                                    If IsNumeric(MouldText1.TextString) OrElse MouldText1.TextString.Contains("*") Then
                                                                        If BC = 0 Then
                                                                            ' OrElse short-circuits, so CDbl only sees text
                                                                            ' without "*" and a numeric price; others are written.
                                                                            ' The comparison is numeric, so "1500.0" against a
                                                                            ' price of 1500 is left unchanged.
                                                                            If MouldText1.TextString.Contains("*") OrElse Not IsNumeric(MouldPrice) OrElse CDbl(MouldText1.TextString) <> CDbl(MouldPrice) Then
                                                                                ChangeMouldPrice(MouldText1, MouldPrice)
                                                                            End If
                                                                        ElseIf BC > 0 Then
                                                                            ' Text that already contains "*" is left alone, so
                                                                            ' an already masked price is not rewritten.
                                                                            If Not MouldText1.TextString.Contains("*") Then
                                                                                ChangeMouldPrice(MouldText1, "****")
                                                                            End If
                                                                        End If
                                                                    End If

                                                                End If
                                                            End If
                                                        Next
                                                    Else
                                                        ' No fee label but an empty window means the default
                                                        ' spot is free, so the table is placed there. If the
                                                        ' window is occupied by other entities, the user
                                                        ' picks the point instead. Cancelling that pick
                                                        ' inserts nothing.
                                                        If EntDBCollection.Count = 0 Then
                                                            InsertZYMouldData(InputPoint, ScaleBlock, MouldPrice, BC)
                                                            CAD_MSG("报价" & "(" & My.Settings.报价类别 & ")" & "成功!" & vbCr)
                                                        Else
                                                            Dim Ptro As New PromptPointOptions(vbLf & "请选择一个插入点")
                                                            Dim PtrRes As PromptPointResult = Acap.DocumentManager.MdiActiveDocument.Editor.GetPoint(Ptro)
                                                            If PtrRes.Status = PromptStatus.OK Then
                                                                InputPoint = PtrRes.Value
                                                                InsertZYMouldData(InputPoint, ScaleBlock, MouldPrice, BC)
                                                                CAD_MSG("报价" & "(" & My.Settings.报价类别 & ")" & "成功!" & vbCr)
                                                            End If
                                                        End If
                                                    End If
                                                End Using
                                            Else
                                                MsgBox("未检测到有效图形,报价失败!", MsgBoxStyle.OkOnly, "提示")
                                            End If
                                        Else
                                            MsgBox("未检测到重量或者对角线数据!", MsgBoxStyle.OkOnly, "提示")
                                        End If
                                    Else
                                        CAD_MSG("你选择的不是有效的星河图框!" & vbCr)
                                    End If
                                    ' Committing here also keeps the edits made by
                                    ' ChangeMouldPrice and InsertZYMouldData, whose transactions
                                    ' were opened while this one was active.
                                    trans.Commit()
                                End Using
                            End Using
                        Else
                            CAD_MSG("你选择的不是有效的块!" & vbCr)
                        End If
                    End If
                ElseIf mode = "2" Then
                    Dim ed As Editor = Acap.DocumentManager.MdiActiveDocument.Editor
                    ' The OR filter limits the selection to CIRCLE, LWPOLYLINE and ELLIPSE
                    ' entities.
                    Dim flst(4) As TypedValue
                    flst.SetValue(New TypedValue(DxfCode.Operator, "<OR"), 0)
                    flst.SetValue(New TypedValue(DxfCode.Start, "CIRCLE"), 1)
                    flst.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 2)
                    flst.SetValue(New TypedValue(DxfCode.Start, "ELLIPSE"), 3)
                    flst.SetValue(New TypedValue(DxfCode.Operator, "OR>"), 4)
                    Dim filter As New SelectionFilter(flst)
                    Dim rlt As PromptSelectionResult
                    Dim znpo As New PromptSelectionOptions
                    znpo.MessageForAdding = vbCr & "请选择图元"
                    rlt = ed.GetSelection(znpo, filter)
                    Dim EntList As List(Of Entity)
                    If rlt.Status = PromptStatus.OK Then
                        EntList = SSetToEntityList(rlt.Value)
                        ' The entity list is passed to ListRemoveRepeatEntity and then checked by
                        ' CAD_List_Type. If the check fails, the command stops after the warning,
                        ' with no pricing done.
                        ListRemoveRepeatEntity(EntList)
                        If CAD_List_Type(EntList, True) Then
                            Dim ReportLeiBie As String = My.Settings.报价类别
                            Dim ExcelPath As String = 常用已封装函数.GetMyDllPath() & "报价\" & ReportLeiBie & ".xls"
                            Dim GRCC As Collection
                            ' ListGREntity returns a 1-based Collection of entity lists. Each list
                            ' is priced as its own group, and the results are joined with "+"
                            ' below.
                            GRCC = ListGREntity(EntList)
                            Dim MinD As Double
                            Dim szstring As String
                            Dim TWL As Double
                            Dim WLstr As String
                            Dim AreaWL As Double
                            Dim TextHeight As Double
                            Dim MouldPriceStr As String
                            For t = 1 To GRCC.Count
                                Dim EntList2 As List(Of Entity) = GRCC(t)
                                Dim MaxEnt As Entity = MaxEntity(EntList2)
                                ' The group's area is rounded to a whole number and multiplied by
                                ' 0.00271, then rounded to three places. For example, an area of
                                ' 1000 gives 2.71.
                                AreaWL = 常用已封装函数.ZY_Round(ListArea(EntList2, 1), 0)
                                Dim MouldType As String = ListMouldType(EntList2)
                                Dim MinH As Double = ListMinH(EntList2, 1)
                                Dim LH As Double = ListLH(EntList2)
                                ' The first group starts the strings; later groups append to them.
                                ' For two groups with sizes 45.5 and 30, szstring becomes
                                ' "45.5MM+30", and the output adds the final "MM".
                                If t = 1 Then
                                    MinD = 常用已封装函数.ZY_Round(EntityMinD(MaxEnt, False), 2)
                                    szstring = MinD
                                    TWL = 常用已封装函数.ZY_Round((AreaWL * 0.00271), 3)
                                    WLstr = TWL
                                    ExcelPrice(ExcelPath, MinD, TWL, MinH, LH, MouldType)
                                    ' The price is read after each ExcelPrice call, so each
                                    ' group's fee is captured before the next call runs; the fees
                                    ' are joined with "RMB+".
                                    MouldPriceStr = 常用未封装函数.MouldPrice
                                Else
                                    MinD = 常用已封装函数.ZY_Round(EntityMinD(MaxEnt, False), 2)
                                    szstring = szstring & "MM" & "+" & MinD
                                    TWL = 常用已封装函数.ZY_Round((AreaWL * 0.00271), 3)
                                    ' Unlike the size and fee strings, the weight is summed. For
                                    ' example, 2.71 + 1.2 gives "3.91".
                                    WLstr = CDbl(WLstr) + TWL
                                    ExcelPrice(ExcelPath, MinD, TWL, MinH, LH, MouldType)
                                    MouldPriceStr = MouldPriceStr & "RMB" & "+" & 常用未封装函数.MouldPrice
                                End If
                            Next
                            Dim keystr As String
                            keystr = ""
                            ' Re-prompts until the input is usable. Enter alone uses the stored
                            ' 报价字体高度, a number replaces and saves it, non-numeric text asks again,
                            ' and cancelling ends without output.
                            Do Until keystr = "取消" OrElse keystr = "输出"
                                Dim ptop As New PromptStringOptions(vbCr & "请输入字体高度(" & My.Settings.报价字体高度 & "): ")
                                ptop.AllowSpaces = False
                                Dim ptr As PromptResult
                                ptr = Acap.DocumentManager.MdiActiveDocument.Editor.GetString(ptop)
                                If ptr.Status = PromptStatus.OK Then
                                    If ptr.StringResult = "" Then
                                        keystr = "输出"
                                        TextHeight = My.Settings.报价字体高度
                                    Else
                                        If IsNumeric(ptr.StringResult) Then
                                            keystr = "输出"
                                            TextHeight = ptr.StringResult
                                            My.Settings.报价字体高度 = TextHeight
                                        Else
                                            CAD_MSG(vbCr & "你输入的字体高度必须为数字！")
                                        End If
                                    End If
                                Else
                                    keystr = "取消"
                                End If
                            Loop
                            If keystr = "输出" Then
                                Dim Ptro As New PromptPointOptions(vbLf & "请选择一个插入点")
                                Dim PtrRes As PromptPointResult = Acap.DocumentManager.MdiActiveDocument.Editor.GetPoint(Ptro)
                                If PtrRes.Status = PromptStatus.OK Then
                                    Dim InputPoint As Point3d = PtrRes.Value
                                    ' The lines are stacked upward from the pick with a gap of
                                    ' 0.35 × height. With a height of 5 the gap is 1.75, so the
                                    ' four single-group lines sit at Y + 20.25, 13.5, 6.75 and 0.
                                    Dim TextSpace As Double = TextHeight * 0.35
                                    ' Only a single group gets the 机台 line, built from MouldJT and
                                    ' MouldGG. Multiple groups get three lines with a "(不含胶条重量)"
                                    ' note on the weight.
                                    If GRCC.Count = 1 Then
                                        AddTextToModelspace("重量:" & WLstr & "KG/M", New Point3d(InputPoint.X, InputPoint.Y + TextHeight * 3 + TextSpace * 3, 0), TextHeight, 0.6)
                                        AddTextToModelspace("外接圆:" & szstring & "MM", New Point3d(InputPoint.X, InputPoint.Y + TextHeight * 2 + TextSpace * 2, 0), TextHeight, 0.6)
                                        AddTextToModelspace("开模费:" & MouldPriceStr & "RMB", New Point3d(InputPoint.X, InputPoint.Y + TextHeight * 1 + TextSpace * 1, 0), TextHeight, 0.6)
                                        AddTextToModelspace("机台:" & MouldJT & "(" & MouldGG & ")", InputPoint, TextHeight, 0.6)
                                        CAD_MSG("报价" & "(" & My.Settings.报价类别 & ")" & "成功!" & vbCr)
                                    Else
                                        ' Without the 机台 line the lowest text starts one text
                                        ' height above the pick. With a height of 5 the lines sit
                                        ' at Y + 18.5, 11.75 and 5.
                                        AddTextToModelspace("重量:" & WLstr & "KG/M(不含胶条重量)", New Point3d(InputPoint.X, (InputPoint.Y + TextHeight * 3 + TextSpace * 2), 0), TextHeight, 0.6)
                                        AddTextToModelspace("外接圆:" & szstring & "MM", New Point3d(InputPoint.X, (InputPoint.Y + TextHeight * 2 + TextSpace), 0), TextHeight, 0.6)
                                        AddTextToModelspace("开模费:" & MouldPriceStr & "RMB", New Point3d(InputPoint.X, (InputPoint.Y + TextHeight), 0), TextHeight, 0.6)
                                        CAD_MSG("报价" & "(" & My.Settings.报价类别 & ")" & "成功!" & vbCr)
                                    End If
                                End If
                            End If
                        Else
                            MsgBox("存在不合规图元，请仔细检查高亮显示的图元!", MsgBoxStyle.OkOnly, "提示")
                            mode = "取消"
                        End If
                    Else
                        mode = "取消"
                    End If
                ElseIf mode = "3" Then
                    Dim ed As Editor = Acap.DocumentManager.MdiActiveDocument.Editor
                    Dim flst(1) As TypedValue
                    flst.SetValue(New TypedValue(DxfCode.Start, "TEXT"), 0)
                    ' Group code 1 is the text content, matched with a wildcard, so only TEXT
                    ' entities starting with "开模费:" are selected. These are the lines mode 2
                    ' writes.
                    flst.SetValue(New TypedValue(1, "开模费:*"), 1)
                    Dim filter As New SelectionFilter(flst)
                    Dim rlt As PromptSelectionResult
                    Dim znpo As New PromptSelectionOptions
                    znpo.MessageForAdding = vbCr & "请选择报价文字"
                    rlt = ed.GetSelection(znpo, filter)
                    If rlt.Status = PromptStatus.OK Then
                        Dim SSet As SelectionSet = rlt.Value
                        Dim ZJJMFTotal As Double = 0
                        Dim TaoShu As Integer = 0
                        ' This transaction is only used to read the texts.
                        Using tr As Transaction = Acap.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
                            For Each Item As SelectedObject In SSet
                                Dim FeeText As DBText = tr.GetObject(Item.ObjectId, OpenMode.ForRead)
                                ' The prefix is removed and the rest is split on "+". Each part
                                ' adds one set to TaoShu and adds GetNumber's value to the total,
                                ' so "开模费:3000RMB+1500RMB" counts as two sets.
                                Dim FeeStr As String = Replace(FeeText.TextString, "开模费:", "")
                                Dim szstringlist() As String = Split(FeeStr, "+")
                                For Each PartStr As String In szstringlist
                                    ZJJMFTotal = ZJJMFTotal + GetNumber(PartStr)
                                    TaoShu += 1
                                Next
                            Next
                        End Using
                        ' The total is always shown. It is drawn only if the user answers Yes and
                        ' then picks a point.
                        If MsgBox("开模" & TaoShu & "套,总价" & ZJJMFTotal & "RMB(不含税,实际开模费以开模图报价为准)!", MsgBoxStyle.YesNo, "是否输出到图纸?") = vbYes Then
                            Dim Ptro As New PromptPointOptions(vbLf & "请选择一个插入点")
                            Dim PtrRes As PromptPointResult = Acap.DocumentManager.MdiActiveDocument.Editor.GetPoint(Ptro)
                            If PtrRes.Status = PromptStatus.OK Then
                                Dim InputPoint As Point3d = PtrRes.Value
                                ' The summary text is twice the stored font height, with a gap of
                                ' 0.7 × that size. A stored height of 5 gives size 10, and the
                                ' summary line sits at Y + 17 above the title line at the pick.
                                Dim ScaleBlock As Double = 1 * 2 * My.Settings.报价字体高度
                                Dim TextSpace As Double = ScaleBlock * 2 * 0.35
                                AddTextToModelspace("开模" & TaoShu & "套,总价" & ZJJMFTotal & "RMB(不含税,实际开模费以开模图报价为准)!", New Point3d(InputPoint.X, InputPoint.Y + ScaleBlock + TextSpace, 0), ScaleBlock, 0.6)
                                AddTextToModelspace("星河铝业有限公司开模费报价汇总", InputPoint, ScaleBlock, 0.6)
                                CAD_MSG("总价输出成功!" & vbCr)
                            End If
                        End If
                    End If
                ElseIf mode = "Set" Then
                    ' Opens the 报价类别选择 dialog modally over the main window. Afterwards mode is
                    ' cleared so the keyword prompt is shown again.
                    Dim Mws As New 报价类别选择
                    Acap.ShowModalDialog(Acap.MainWindow.Handle, Mws, False)
                    mode = ""
                Else
                    mode = "取消"
                End If
            Loop
        Catch ex As System.Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the chosen keyword, or "" when the prompt does not return OK. BJ turns "" into "取消".
    ''' </summary>
    Private Function CAD_GetKeyWordsBJ() As String
        Dim mode As String
        mode = ""
        Dim doc As Document
        doc = Acap.DocumentManager.MdiActiveDocument
        Dim pko As New PromptKeywordOptions("请选择报价方式")
        pko.Keywords.Add("1", "1", "图框(1)")
        pko.Keywords.Add("2", "2", "图形(2)")
        pko.Keywords.Add("3", "3", "总价(3)")
        pko.Keywords.Add("Set", "Set", "设置(Set)")
        ' The default is set only when the stored 报价模式 is 1 or 2; any other stored value leaves
        ' the prompt without a default.
        If My.Settings.报价模式 = 1 Then
            pko.Keywords.Default = "1"
        ElseIf My.Settings.报价模式 = 2 Then
            pko.Keywords.Default = "2"
        End If
        ' AllowNone lets Enter alone be accepted without typing a keyword.
        pko.AllowNone = True
        Dim pkr As PromptResult = doc.Editor.GetKeywords(pko)
        If pkr.Status = PromptStatus.OK Then
            mode = pkr.StringResult
            ' Only modes 1 and 2 are saved as the next default. Choosing 3 or Set does not change
            ' the stored mode.
            If mode = "1" OrElse mode = "2" Then
                If CInt(mode) <> My.Settings.报价模式 Then
                    My.Settings.报价模式 = mode
                End If
            End If
        End If
        Return mode
    End Function
    Private Sub InsertZYMouldData(InPt As Point3d, scale As Double, ZYPrice As String, BC As Double)
        Using TR As Transaction = Acap.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction
            Dim bt As BlockTable
            bt = TR.GetObject(Acap.DocumentManager.MdiActiveDocument.Database.BlockTableId, OpenMode.ForRead)
            Using btr As BlockTableRecord = TR.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim Line1 As New Line
                Line1.StartPoint = New Point3d(InPt.X - 35, InPt.Y, 0)
                Line1.EndPoint = New Point3d(InPt.X - 35, InPt.Y + 8.5, 0)
                Dim Line2 As New Line
                Line2.StartPoint = New Point3d(InPt.X - 18, InPt.Y, 0)
                Line2.EndPoint = New Point3d(InPt.X - 18, InPt.Y + 8.5, 0)
                Dim Line3 As New Line
                Line3.StartPoint = New Point3d(InPt.X - 35, InPt.Y + 8.5, 0)
                Line3.EndPoint = New Point3d(InPt.X, InPt.Y + 8.5, 0)
                Dim ZY1 As New DBText
                ZY1.TextString = "模具费"
                ZY1.Height = 3.2
                ZY1.HorizontalMode = TextHorizontalMode.TextCenter
                ZY1.VerticalMode = TextVerticalMode.TextVerticalMid
                ' The label is centred at X − 26.5, midway between the lines at −35 and −18. Every
                ' text is vertically centred at half the 8.5 row height.
                ZY1.AlignmentPoint = New Point3d(InPt.X - 26.5, InPt.Y + 4.25, 0)
                ZY1.WidthFactor = 0.7
                Dim ZY2 As New DBText
                ZY2.TextString = "￥"
                ZY2.Height = 3.2
                ZY2.HorizontalMode = TextHorizontalMode.TextCenter
                ZY2.VerticalMode = TextVerticalMode.TextVerticalMid
                ZY2.AlignmentPoint = New Point3d(InPt.X - 15.5, InPt.Y + 4.25, 0)
                ZY2.WidthFactor = 0.7
                Dim ZY3 As New DBText
                ZY3.TextString = ZYPrice
                ZY3.Height = 3.2
                ZY3.HorizontalMode = TextHorizontalMode.TextLeft
                ZY3.VerticalMode = TextVerticalMode.TextVerticalMid
                ' The price is left-aligned at X − 14, just right of the "￥" centred at X − 15.5,
                ' so longer prices grow to the right.
                ZY3.AlignmentPoint = New Point3d(InPt.X - 14, InPt.Y + 4.25, 0)
                ZY3.WidthFactor = 0.7
                Dim textst As TextStyleTable
                textst = TR.GetObject(Acap.DocumentManager.MdiActiveDocument.Database.TextStyleTableId, OpenMode.ForRead)
                ' The NOTE text style is used only if the drawing defines it; otherwise the texts
                ' keep the database's current style.
                If textst.Has("NOTE") Then
                    ZY1.TextStyleId = textst("NOTE")
                    ZY2.TextStyleId = textst("NOTE")
                    ZY3.TextStyleId = textst("NOTE")
                End If
                ' Any non-zero BC, including a negative one, switches to the change-mould label
                ' and masks the price. This differs from BJ's update path, which acts only on BC >
                ' 0.
                If BC <> 0 Then
                    ZY1.TextString = "改模费"
                    ZY3.TextString = "****"
                End If
                SalceEntity(Line1, InPt, scale)
                SalceEntity(Line2, InPt, scale)
                SalceEntity(Line3, InPt, scale)
                SalceEntity(ZY1, InPt, scale)
                SalceEntity(ZY2, InPt, scale)
                SalceEntity(ZY3, InPt, scale)
                btr.AppendEntity(Line1)
                TR.AddNewlyCreatedDBObject(Line1, True)
                btr.AppendEntity(Line2)
                TR.AddNewlyCreatedDBObject(Line2, True)
                btr.AppendEntity(Line3)
                TR.AddNewlyCreatedDBObject(Line3, True)
                btr.AppendEntity(ZY1)
                TR.AddNewlyCreatedDBObject(ZY1, True)
                btr.AppendEntity(ZY2)
                TR.AddNewlyCreatedDBObject(ZY2, True)
                btr.AppendEntity(ZY3)
                TR.AddNewlyCreatedDBObject(ZY3, True)
            End Using
            TR.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Scans every model-space entity and keeps those that EntityIntersectBox reports for the box.
    ''' The cost grows with the size of model space.
    ''' </summary>
    Private Function GetEntityWindows(MinPt As Point3d, MaxPt As Point3d) As DBObjectCollection
        Dim EntDBCollection As New DBObjectCollection
        Using TR As Transaction = Acap.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
            Dim bt As BlockTable
            bt = TR.GetObject(Acap.DocumentManager.MdiActiveDocument.Database.BlockTableId, OpenMode.ForRead)
            Dim btr As BlockTableRecord
            btr = TR.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            For Each ObjId As ObjectId In btr
                Dim ent As Entity
                ent = TR.GetObject(ObjId, OpenMode.ForRead)
                If EntityIntersectBox(ent, MinPt, MaxPt) Then
                    EntDBCollection.Add(ent)
                End If
            Next
        End Using
        Return EntDBCollection
    End Function
    ''' <summary>
    ''' Reopens the entity by ObjectId for write in its own transaction, because the entity passed
    ''' in was only opened for read by GetEntityWindows.
    ''' </summary>
    Private Sub ChangeMouldPrice(Ent As Entity, ChangeStr As String)
        Using trans As Transaction = Ent.ObjectId.Database.TransactionManager.StartTransaction()
            Dim Obj1 As DBText = Ent.ObjectId.GetObject(OpenMode.ForWrite)
            Obj1.TextString = ChangeStr
            trans.Commit()
        End Using
    End Sub
#End Region

End Class
