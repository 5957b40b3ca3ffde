Imports System.Math
Imports System.Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Threading

''' <summary>
''' Gathers helper routines for an AutoCAD plug-in: it looks up mould prices in Excel sheets cached
''' in a shared DataSet, picks the nearest matching block in the current view, checks and repairs
''' polylines, computes polyline areas, copies plug-in updates from a network folder, and chains
''' neighbouring linear dimensions. ExcelPrice fills the shared MouldPrice, MouldJT and MouldGG
''' fields, and it calls ReadExcelToDataset only when the table it needs is missing. CheckUpDatePath
''' has to set UpDatePath before AutoUpDate can copy anything, and both log through WriteText.
''' MoveDim drives the dimension helpers: FindMinDim picks a neighbour, MoveDimLinePoint aligns the
''' dimension line, and SetDimBlk with GetArrowObjectId changes the arrowheads. The polyline and
''' dimension edits each start and commit their own transaction.
''' </summary>
Module 常用未封装函数
    Public XClB As String
    Public InsertNamePath As String
    Public Esc As Boolean
    ''' <summary>
    ''' Holds the price found by ExcelPrice as text; each call first resets it to empty, and it ends
    ''' as "****" when no row matched or the lookup failed.
    ''' </summary>
    Public MouldPrice As String 
    ''' <summary>
    ''' Filled by ExcelPrice from column index 5 of the first matching row of the first pass; stays
    ''' empty when no row matched.
    ''' </summary>
    Public MouldJT As String 
    ''' <summary>
    ''' Filled by ExcelPrice from column index 6 of the same matching row; stays empty when no row
    ''' matched.
    ''' </summary>
    Public MouldGG As String 
    Public MouldLB As String 
    Public PDFForm As PDF窗体
    Public HHForm As 壁厚窗体
    Public InsertData As Collection
    ''' <summary>
    ''' Path of the update DLL as found by CheckUpDatePath; AutoUpDate treats an empty value as
    ''' having no update source and takes its failure branch.
    ''' </summary>
    Public UpDatePath As String = ""
    ''' <summary>
    ''' Cache of worksheet tables keyed by table name and shared by every call in the process;
    ''' ReadExcelToDataset adds tables, and ExcelPrice reads a workbook only when its table is not
    ''' already present.
    ''' </summary>
    Public ExcelDataset As New DataSet

    ''' <summary>
    ''' Win32 declaration that reports the asynchronous state of the key whose virtual-key code is
    ''' passed.
    ''' </summary>
    Declare Function GetAsyncKeyState Lib "User32" (ByVal vKey As Integer) As Short

    ''' <summary>
    ''' Loads one worksheet into a new table of ExcelDataset through late-bound Excel automation, so
    ''' Excel has to be installed; cell values keep the types that Excel returns for them.
    ''' </summary>
    Sub ReadExcelToDataset(ByVal FilePath As String, ByVal MJLB As String)
        Dim MouldType As String = System.IO.Path.GetFileNameWithoutExtension(FilePath)
        Dim xlApp As Object = CreateObject("Excel.application")
        Dim xlbooks As Object = xlApp.Workbooks.open(FilePath)
        Dim xlRows As Object
        Dim XSheet As Object
        ' The new table is named after MJLB whichever sheet is read, and adding a name that
        ' already exists throws, so callers check Tables.Contains first.
        ExcelDataset.Tables.Add(MJLB)
        ' For a file whose name contains 常规 the sheet is chosen by MJLB; any other workbook is
        ' read from Sheet1.
        If MouldType.Contains("常规") Then
            XSheet = xlbooks.Worksheets(MJLB)
        Else
            XSheet = xlbooks.Worksheets("Sheet1")
        End If
        xlRows = XSheet.UsedRange.Rows.Count
        Dim xlColumns = XSheet.UsedRange.Columns.Count
        ' One Range.Value call returns the whole block as a 1-based two-dimensional array, so no
        ' COM call per cell is needed.
        Dim xlData = xlApp.Range(XSheet.cells(1, 1), XSheet.cells(xlRows, xlColumns)).value
        ' Columns are added without names, so they get the default names Column1, Column2 and so
        ' on, and callers address them by index.
        For i = 1 To xlColumns
            ExcelDataset.Tables(MJLB).Columns.Add()
        Next
        ' Row 1 is treated as the header and skipped, and sheet row i lands in table row i - 2;
        ' with 5 used rows the table gets 4 rows.
        For i = 2 To xlRows
            ExcelDataset.Tables(MJLB).Rows.Add()
            For j = 1 To xlColumns
                ' Empty cells come back as Nothing and stay DBNull in the table; ExcelPrice
                ' replaces that with its own defaults for some columns.
                If xlData(i, j) IsNot Nothing Then
                    ExcelDataset.Tables(MJLB).Rows.Item(i - 2).Item(j - 1) = xlData(i, j)
                End If
            Next
        Next
        ' The workbook is closed without saving changes and the Excel instance started above is
        ' quit.
        xlbooks.Close(False)
        xlApp.Quit()
    End Sub

    ''' <summary>
    ''' Looks up a mould's part data and price in cached workbook tables. The first pass scans the
    ''' MJLB table for the first row whose ranges contain MinD and ZL and whose limits allow MinH
    ''' and LH. For a workbook whose name lacks 常规, a second pass replaces the price with one chosen
    ''' by MinD and the mould kind. Results go to the module fields, not to a return value.
    ''' </summary>
    Sub ExcelPrice(ByVal FilePath As String, ByVal MinD As Double, ByVal ZL As Double, ByVal MinH As Double, ByVal LH As Double, ByVal MJLB As String)
        MouldPrice = ""
        MouldJT = ""
        MouldGG = ""
        Dim MouldType As String = System.IO.Path.GetFileNameWithoutExtension(FilePath)
        Dim RowCount As Integer
        Dim ColumnsJR As Double
        Dim RowSX, RowXX, RowZL1, RowZL2, RowTED1, RowLH As Double
        Try
            ' For 常规 files the table is keyed by MJLB; for other files it is keyed by the file
            ' name, which the second pass below reads.
            If MouldType.Contains("常规") Then
                If Not ExcelDataset.Tables.Contains(MJLB) Then
                    ReadExcelToDataset(FilePath, MJLB)
                End If
            Else
                If Not ExcelDataset.Tables.Contains(MouldType) Then
                    ReadExcelToDataset(FilePath, MouldType)
                End If
            End If
            ' First-pass columns: 1 and 2 give the MinD range, 3 and 4 the ZL range, 5 to 7 the
            ' values copied out, 8 the upper limit for MinH and 9 the upper limit for LH.
            RowCount = ExcelDataset.Tables(MJLB).Rows.Count
            For j As Integer = 0 To RowCount - 1
                ' Columns 1 and 2 are converted without a DBNull check, so an empty bound cell
                ' raises a conversion error that ends in the Catch message box.
                RowSX = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(1) 
                RowXX = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(2) 
                ' Empty cells fall back to wide defaults: lower ZL bound 0, upper ZL bound 100,
                ' MinH limit 100 and LH limit 1, so a row that gives only MinD bounds accepts any
                ' ZL from 0 to 100.
                If Not IsDBNull(ExcelDataset.Tables(MJLB).Rows.Item(j).Item(3)) Then
                    RowZL1 = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(3)
                Else
                    RowZL1 = 0
                End If
                If Not IsDBNull(ExcelDataset.Tables(MJLB).Rows.Item(j).Item(4)) Then
                    RowZL2 = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(4)
                Else
                    RowZL2 = 100 
                End If
                If Not IsDBNull(ExcelDataset.Tables(MJLB).Rows.Item(j).Item(8)) Then
                    RowTED1 = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(8)
                Else
                    RowTED1 = 100
                End If
                If Not IsDBNull(ExcelDataset.Tables(MJLB).Rows.Item(j).Item(9)) Then
                    RowLH = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(9)
                Else
                    RowLH = 1
                End If
                ' Example: a row with MinD 0–50, ZL cells 0 and empty, and columns 8 and 9 empty.
                ' MinD 30, ZL 12, MinH 5 and LH 0.8 match (12 ≤ 100, 5 ≤ 100, 0.8 ≤ 1), while LH
                ' 1.2 fails.
                If MinD >= RowSX Then 
                    If MinD <= RowXX Then 
                        If ZL >= RowZL1 Then 
                            If ZL <= RowZL2 Then 
                                If MinH <= RowTED1 AndAlso LH <= RowLH Then
                                    MouldJT = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(5)  
                                    MouldGG = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(6) 
                                    MouldPrice = ExcelDataset.Tables(MJLB).Rows.Item(j).Item(7)
                                    ' Only the first matching row is used, and later rows that
                                    ' also match are ignored.
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Second pass for other workbooks: columns 0 and 1 give the MinD range, column 2 the
            ' price for 平模 and column 3 the price for 分流模; the part data from the first pass is
            ' kept.
            If Not MouldType.Contains("常规") Then
                MouldPrice = ""
                If Not ExcelDataset.Tables.Contains(MouldType) Then
                    ReadExcelToDataset(FilePath, MouldType)
                End If
                RowCount = ExcelDataset.Tables(MouldType).Rows.Count
                ' This loop has no Exit For, so when several rows cover MinD the last one wins.
                For j As Integer = 0 To RowCount - 1
                    ColumnsJR = ExcelDataset.Tables(MouldType).Rows.Item(j).Item(0) '起始
                    Dim ColumnsJCCZ As Double = ExcelDataset.Tables(MouldType).Rows.Item(j).Item(1)
                    If MinD >= ColumnsJR Then
                        If MinD <= ColumnsJCCZ Then
                            ' Only 平模 and 分流模 select a price column; any other MJLB leaves the
                            ' price empty, and it becomes "****" below.
                            If MJLB = "平模" Then
                                ' CDbl yields a number, and assigning it to the String field
                                ' stores its text form.
                                MouldPrice = CDbl(ExcelDataset.Tables(MouldType).Rows.Item(j).Item(2))
                            ElseIf MJLB = "分流模" Then
                                MouldPrice = CDbl(ExcelDataset.Tables(MouldType).Rows.Item(j).Item(3))
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any error, such as a missing table or a cell that cannot be converted, is only shown
            ' to the user; the fields keep whatever was set before the error.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
            '报错
        End Try
        ' An empty price after either pass, or after an error, is turned into the "****" marker.
        If MouldPrice = "" Then
            MouldPrice = "****"
        End If
    End Sub
#Region "模具估算-符合视窗的图块"
    ''' <summary>
    ''' Returns the ID of the block insert that touches the current view and whose bounding-box
    ''' centre lies closest to the view centre; returns ObjectId.Null when no such insert exists.
    ''' </summary>
    Public Function GetCurrentViewBlockReference() As ObjectId
        Dim resultid As ObjectId = ObjectId.Null
        Dim selectResultEntList As New List(Of Autodesk.AutoCAD.DatabaseServices.BlockReference)
        Dim minPt, maxPt As Point3d
        常用已封装函数.GetCurrentViewBox(Application.DocumentManager.MdiActiveDocument, minPt, maxPt)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim editor As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        ' The filter brackets the type test and the wildcard name test in one AND group, so only
        ' inserts whose block name contains the text between the asterisks are returned.
        Dim values(3) As TypedValue
        values.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
        values.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 1)
        values.SetValue(New TypedValue(DxfCode.BlockName, "*ZALRIZA*"), 2)
        values.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 3)
        Dim filter As New SelectionFilter(values)
        ' SelectAll scans the whole drawing, not only the view, so each result is tested against
        ' the view box afterwards.
        Dim selectResult = editor.SelectAll(filter) 
        If selectResult.Status = PromptStatus.OK Then
            Dim slectedSet As SelectionSet = selectResult.Value
            Using tran As Transaction = db.TransactionManager.StartTransaction
                For Each objId As SelectedObject In slectedSet
                    Dim ent As Entity = CType(tran.GetObject(objId.ObjectId, OpenMode.ForRead), Entity)
                    ' EntitySelectCrossingWindow decides whether the insert touches the view box
                    ' produced by GetCurrentViewBox.
                    If 常用已封装函数.EntitySelectCrossingWindow(ent, minPt, maxPt) = True Then
                        selectResultEntList.Add(ent)
                    End If
                Next
            End Using
        End If
        ' 遍历selectResultEntList，寻找中心离视窗中心最近的图框
        If selectResultEntList.Count = 1 Then
            ' A single candidate is returned directly; with no candidate the result stays
            ' ObjectId.Null.
            resultid = selectResultEntList(0).ObjectId
        ElseIf selectResultEntList.Count > 1 Then
            ' With several candidates, the one whose bounding-box centre is closest to the view
            ' centre wins; -1 marks that no distance has been taken yet, because real distances
            ' are never negative.
            Dim viewCenter As Point3d = GetCenter(minPt, maxPt)
            Dim mindistance As Double = -1
            For Each ent As Autodesk.AutoCAD.DatabaseServices.BlockReference In selectResultEntList
                Dim centerPt As Point3d = GetCenter(MinPoint(ent), MaxPoint(ent))
                If mindistance = -1 Then
                    mindistance = GetDistance(viewCenter, centerPt)
                    resultid = ent.ObjectId
                Else
                    Dim tempdistance As Double = GetDistance(viewCenter, centerPt)
                    ' Strict less-than keeps the earlier insert on a tie. Example: view centre
                    ' (50,50) and centres (52,50) and (50,47) give distances 2 and 3, so the first
                    ' insert is kept.
                    If tempdistance < mindistance Then
                        mindistance = tempdistance
                        resultid = ent.ObjectId
                    End If
                End If
            Next
        End If
        Return resultid
    End Function
#End Region
#Region "优化断裂(闭合)线"
    ''' <summary>
    ''' Joins the loose ends of an open polyline. Its first and last segments are rebuilt as Line or
    ''' Arc entities, and their extended intersection decides whether to close the polyline or to
    ''' move an end vertex onto the other end.
    ''' </summary>
    Public Sub OptimizePolyline(ByVal polyline As Polyline)
        ' Closed polylines are left alone.
        If Not polyline.Closed Then
            Dim PLPoints As List(Of Point3d) = 通用材分类.PolyLineToPoints(polyline)
            Using ent1 As Autodesk.AutoCAD.DatabaseServices.Entity = PolyLineToFirstEntity(polyline)
                Using ent2 As Autodesk.AutoCAD.DatabaseServices.Entity = PolyLineToLastEntity(polyline)
                    Using Pts As New Point3dCollection
                        ' ExtendBoth intersects the unbounded continuations of both segments, so a
                        ' crossing is found even when the open ends are apart.
                        ent1.IntersectWith(ent2, Intersect.ExtendBoth, Pts, Application.MainWindow.Handle, System.IntPtr.Zero)
                        ' Two or more crossings, which can occur when an arc is involved, leave
                        ' the polyline unchanged.
                        Select Case Pts.Count
                            ' When the extensions never cross, as with two parallel lines, the
                            ' polyline is closed by setting Closed, which adds a straight segment
                            ' from the last vertex to the first.
                            Case 0
                                Using trans As Transaction = polyline.ObjectId.Database.TransactionManager.StartTransaction
                                    Dim oldpolyline As Polyline = CType(polyline.ObjectId.GetObject(OpenMode.ForWrite), Polyline)
                                    oldpolyline.Closed = True
                                    trans.Commit()
                                End Using
                            ' One crossing point: an end is moved when the other segment's
                            ' extension reaches it exactly. Example: first segment (0,0)-(10,0)
                            ' and last segment (0,5)-(0,1); the lines meet at (0,0), the start
                            ' point, so the last vertex becomes (0,0).
                            Case 1
                                Dim StartPoint As Point3d = PLPoints(0)
                                Dim EndPoint As Point3d = PLPoints(PLPoints.Count - 1)
                                Dim JDPoint As Point3d = Pts(0)
                                Dim Dist As Double = 常用已封装函数.GetDistance(JDPoint, StartPoint)
                                ' A crossing at the start vertex means the last segment, extended,
                                ' passes through that vertex; the last vertex is moved only when
                                ' that segment is a Line, and an arc end is left as it is.
                                If Dist <= 0.000001 Then
                                    If TypeOf (ent2) Is Line Then
                                        Using acTrans As Transaction = polyline.ObjectId.Database.TransactionManager.StartTransaction
                                            Dim oldpolyline As Polyline = CType(polyline.ObjectId.GetObject(OpenMode.ForWrite), Polyline)
                                            ' The vertex is moved but Closed stays False, so the
                                            ' two ends meet without the polyline being marked
                                            ' closed.
                                            oldpolyline.SetPointAt(PLPoints.Count - 1, New Point2d(JDPoint.X, JDPoint.Y))
                                            acTrans.Commit()
                                        End Using
                                    End If
                                    ' Exit Select keeps the end-point test below from running once
                                    ' the start case has applied.
                                    Exit Select
                                End If
                                Dist = 常用已封装函数.GetDistance(JDPoint, EndPoint)
                                ' The mirror case: the crossing lies on the end vertex, so the
                                ' first vertex is moved when the first segment is a Line.
                                If Dist <= 0.000001 Then
                                    If TypeOf (ent1) Is Line Then
                                        Using acTrans As Transaction = polyline.ObjectId.Database.TransactionManager.StartTransaction
                                            Dim oldpolyline As Polyline = CType(polyline.ObjectId.GetObject(OpenMode.ForWrite), Polyline)
                                            oldpolyline.SetPointAt(0, New Point2d(JDPoint.X, JDPoint.Y))
                                            acTrans.Commit()
                                        End Using
                                    End If
                                End If
                        End Select
                    End Using
                End Using
            End Using
        End If
    End Sub
#End Region
#Region "多段线自相交判断"
    ''' <summary>
    ''' Reports whether any two non-adjacent segments of the polyline cross, and stops at the first
    ''' crossing found.
    ''' </summary>
    Public Function PolyLineIsIntersect(ByVal polyline As Polyline, Optional ByVal MsgSet As Boolean = False) As Boolean
'输入 polyline，多段线ID.分解ID中所有边，组成polyline。MsgSet判断是否标记原多段线与错误点
        Dim resultValue As Boolean = False '若返回Ture则包含线段相交，发生错误
        ' Only vertices are used, so arc segments are tested as straight chords.
        Dim ListPoint As List(Of Point3d) = 通用材分类.PolyLineToPoints(polyline)
        ' Two points or fewer form at most one segment, so nothing can cross.
        If ListPoint.Count <= 2 Then
            Return False
        End If
        ' Each segment i is compared only with segments i+2 through i+20. The neighbour i+1 shares
        ' a vertex, and pairs further apart are not compared.
        For i As Integer = 0 To ListPoint.Count - 3
            For j As Integer = i + 2 To i + 20
                ' Past the last point there is no segment j, so the inner loop ends.
                If j <= ListPoint.Count - 1 Then
                    Dim p1 As Point3d = ListPoint(i)
                    Dim p2 As Point3d = ListPoint(i + 1)
                    Dim p3 As Point3d
                    Dim p4 As Point3d
                    ' Index Count-1 starts the closing segment back to point 0, which exists only
                    ' on a closed polyline; an open polyline stops here.
                    If j = ListPoint.Count - 1 Then
                        ' The closing segment meets segment 0 at the first vertex, so it is not tested against it.
                        If polyline.Closed AndAlso i > 0 Then
                            p3 = ListPoint(j)
                            p4 = ListPoint(0)
                        Else
                            Exit For
                        End If
                    Else
                        p3 = ListPoint(j)
                        p4 = ListPoint(j + 1)
                    End If
                    ' When both segments have zero length there is nothing to test.
                    If Abs(p2.Y - p1.Y) + Abs(p2.X - p1.X) + Abs(p4.Y - p3.Y) + Abs(p4.X - p3.X) = 0 Then

                    Else
                        ' A zero-length first segment defines no line, so the pair is skipped.
                        If Abs(p2.Y - p1.Y) + Abs(p2.X - p1.X) = 0 Then
                            GoTo notone
                        End If

                        ' A zero denominator means the two lines are parallel or collinear, and
                        ' such pairs are skipped.
                        If (p2.Y - p1.Y) * (p3.X - p4.X) - (p2.X - p1.X) * (p3.Y - p4.Y) = 0 Then
                            GoTo notone
                        End If
                        ' Intersection of the two infinite lines by Cramer's rule. Example:
                        ' (0,0)-(10,0) against (10,10)-(5,-5) gives X = -1000 / -150 ≈ 6.67 and Y
                        ' = 0 / 150 = 0.
                        Dim point As New Point3d(((p2.X - p1.X) * (p3.X - p4.X) * (p3.Y - p1.Y) - p3.X * (p2.X - p1.X) * (p3.Y - p4.Y) + p1.X * (p2.Y - p1.Y) * (p3.X - p4.X)) / ((p2.Y - p1.Y) * (p3.X - p4.X) - (p2.X - p1.X) * (p3.Y - p4.Y)), ((p2.Y - p1.Y) * (p3.Y - p4.Y) * (p3.X - p1.X) - p3.Y * (p2.Y - p1.Y) * (p3.X - p4.X) + p1.Y * (p2.X - p1.X) * (p3.Y - p4.Y)) / ((p2.X - p1.X) * (p3.Y - p4.Y) - (p2.Y - p1.Y) * (p3.X - p4.X)), 0)
                        ' The point lies on both segments when each coordinate falls between each
                        ' segment's end coordinates; a product of differences ≤ 0 means between,
                        ' ends included. For (6.67,0) the X products are 6.67 × -3.33 and -3.33 ×
                        ' 1.67, both negative.
                        If (point.X - p1.X) * (point.X - p2.X) <= 0 AndAlso (point.X - p3.X) * (point.X - p4.X) <= 0 Then
                            If (point.Y - p1.Y) * (point.Y - p2.Y) <= 0 AndAlso (point.Y - p3.Y) * (point.Y - p4.Y) <= 0 Then
                                ' With MsgSet, a radius-1 circle in colour index 3 (green) is
                                ' added at the crossing before returning, so only the first
                                ' crossing found is marked.
                                If MsgSet = True Then
                                    Using circle As New Circle
                                        circle.Center = point
                                        circle.Radius = 1
                                        circle.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 3)
                                        常用已封装函数.AddEntityToModelspace(circle)
                                    End Using
                                End If
                                Return True
                            End If
                        End If
                    End If
notone:
                Else
                    Exit For
                End If
            Next
        Next
        ' Reached only when no compared pair crosses, so the result is False.
        Return resultValue
    End Function
#End Region
#Region "多段线缺陷检测"
    ''' <summary>
    ''' Checks every vertex joint that involves an arc and reports False when an arc meets its
    ''' neighbour neither tangentially nor along a radius; with MsgSet, each such joint is marked.
    ''' </summary>
    Public Function PolyLineIsDefect(ByVal polyline As Polyline, Optional ByVal MsgSet As Boolean = False) As Boolean
'polyline待检测多段线 MsgSet判断是否标记原多段线与错误点
        Dim ResF As Boolean = True '若返回false则包含圆弧角度为0的错误线段
        ' The PolyLineToAngle values serve as segment bulges: zero marks a straight segment, and
        ' any other value goes to PolyLineToEntity. The closed-case indexing assumes one entry per
        ' point.
        Dim AngList As List(Of Double) = 通用材分类.PolyLineToAngle(polyline)
        Dim PointList As List(Of Point3d) = 通用材分类.PolyLineToPoints(polyline)
        For i As Integer = 0 To AngList.Count - 1
            ' On an open polyline the last entry has no following segment, so the loop stops
            ' before it.
            If i = AngList.Count - 1 AndAlso Not polyline.Closed Then
                Exit For
            End If
            Dim Bulge1, Bulge2, AngR As Double
            ' Two straight segments leave AngR at 0, so a corner between two lines is never
            ' flagged.
            AngR = 0
            Dim CurrentPoint As Point3d = PointList(i)
            Dim NextPoint1, NextPoint2 As Point3d
            ' On a closed polyline the last two joints wrap around: the joint at the last point
            ' uses point 0 as its far end, and the joint at point 0 pairs the last segment with
            ' the first.
            If polyline.Closed AndAlso i = AngList.Count - 2 Then
                Bulge1 = AngList(i)
                Bulge2 = AngList(AngList.Count - 1)
                NextPoint1 = PointList(PointList.Count - 1)
                NextPoint2 = PointList(0)
            ElseIf polyline.Closed AndAlso i = AngList.Count - 1 Then
                Bulge1 = AngList(i)
                Bulge2 = AngList(0)
                NextPoint1 = PointList(0)
                NextPoint2 = PointList(1)
            Else
                Bulge1 = AngList(i)
                Bulge2 = AngList(i + 1)
                NextPoint1 = PointList(i + 1)
                NextPoint2 = PointList(i + 2)
            End If
            ' Line followed by arc: the angle between the arc's radius at the joint (centre to
            ' NextPoint1) and the reversed incoming line (NextPoint1 to CurrentPoint).
            If Bulge1 = 0 AndAlso Bulge2 <> 0 Then
                Using arc As Autodesk.AutoCAD.DatabaseServices.Arc = CType(PolyLineToEntity(NextPoint1, NextPoint2, Bulge2), Autodesk.AutoCAD.DatabaseServices.Arc)
                    Dim Cpoint As Point3d = arc.Center
                    Dim Ang1 As Double = 常用已封装函数.GetRealAngle(Cpoint, NextPoint1)
                    Dim Ang2 As Double = 常用已封装函数.GetRealAngle(NextPoint1, CurrentPoint)
                    AngR = Abs(Ang1 - Ang2)
                End Using
            ElseIf Bulge1 <> 0 AndAlso Bulge2 = 0 Then
                Using arc As Autodesk.AutoCAD.DatabaseServices.Arc = CType(PolyLineToEntity(CurrentPoint, NextPoint1, Bulge1), Autodesk.AutoCAD.DatabaseServices.Arc)
                    Dim Cpoint As Point3d = arc.Center
                    Dim Ang1 As Double = 常用已封装函数.GetRealAngle(Cpoint, NextPoint1)
                    Dim Ang2 As Double = 常用已封装函数.GetRealAngle(NextPoint1, NextPoint2)
                    AngR = Abs(Ang1 - Ang2)
                End Using
            ElseIf Bulge1 <> 0 AndAlso Bulge2 <> 0 Then
                Using arc1 As Autodesk.AutoCAD.DatabaseServices.Arc = CType(PolyLineToEntity(CurrentPoint, NextPoint1, Bulge1), Autodesk.AutoCAD.DatabaseServices.Arc)
                    Using arc2 As Autodesk.AutoCAD.DatabaseServices.Arc = CType(PolyLineToEntity(NextPoint1, NextPoint2, Bulge2), Autodesk.AutoCAD.DatabaseServices.Arc)
                        Dim CpointI As Point3d = arc1.Center
                        Dim CpointII As Point3d = arc2.Center
                        Dim Ang1 As Double = 常用已封装函数.GetRealAngle(CpointI, NextPoint1)
                        Dim Ang2 As Double = 常用已封装函数.GetRealAngle(CpointII, NextPoint1)
                        AngR = Abs(Ang1 - Ang2)
                    End Using
                End Using
            End If
            ' GetRealAngle results are in degrees here, as the PI / 180 conversion in
            ' PolyLineToEntity shows. Folding by 180 and then by 90 brings the difference into 0
            ' to 90: 190 becomes 10, and 270 becomes 90.
            If AngR > 180 Then AngR -= 180
            If AngR > 90 Then AngR -= 90
            ' A joint is flagged unless its angle is within 0.1 of 0 or 90. Near 90, a line meets
            ' the arc tangentially; near 0, it runs along the radius or two arcs are tangent.
            ' Example: 45 is flagged and 89.95 is not.
            If AngR >= 0.1 AndAlso AngR < 89.9 Then
                ' The loop keeps checking after the first flag, so every bad joint gets a marker.
                If ResF = True Then
                    ResF = False
                End If
                ' Markers are radius-1 circles in colour index 2 (yellow) at the joint point.
                If MsgSet = True Then
                    Using Cir As New Circle
                        Cir.Center = NextPoint1
                        Cir.Radius = 1
                        Cir.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 2)
                        常用已封装函数.AddEntityToModelspace(Cir)
                    End Using
                End If
            End If
        Next
        ' True means no joint was flagged.
        Return ResF
    End Function
#End Region
#Region "多段线至实体"
    ''' <summary>
    ''' Builds a free-standing Line or Arc for the last segment, not added to any database. A closed
    ''' polyline gives the closing segment from the last point to point 0; an open one gives its
    ''' last two points. Both use the last bulge value.
    ''' </summary>
    Public Function PolyLineToLastEntity(ByVal polyline As Polyline) As Entity
        Dim AngList As List(Of Double) = 通用材分类.PolyLineToAngle(polyline)
        Dim PointList As List(Of Point3d) = 通用材分类.PolyLineToPoints(polyline)
        Dim FromP, ToP As Point3d
        Dim Index As Integer = PointList.Count - 1
        Dim AngIndex As Integer = AngList.Count - 1
        If polyline.Closed Then
            FromP = PointList(Index)
            ToP = PointList(0)
        Else
            FromP = PointList(Index - 1)
            ToP = PointList(Index)
        End If
        Return PolyLineToEntity(FromP, ToP, AngList(AngIndex))
    End Function
    ''' <summary>
    ''' Builds the first segment from points 0 and 1 with the first bulge, so the polyline needs at
    ''' least two points.
    ''' </summary>
    Public Function PolyLineToFirstEntity(ByVal polyline As Polyline) As Entity
        Dim AngList As List(Of Double) = 通用材分类.PolyLineToAngle(polyline)
        Dim PointList As List(Of Point3d) = 通用材分类.PolyLineToPoints(polyline)
        Return PolyLineToEntity(PointList(0), PointList(1), AngList(0))
    End Function
    ''' <summary>
    ''' Turns one polyline segment into a Line when the bulge is 0, or into an Arc otherwise, where
    ''' bulge = tan(included angle / 4) and its sign gives the turning direction.
    ''' </summary>
    Public Function PolyLineToEntity(ByVal Ps As Point3d, ByVal Pe As Point3d, ByVal ArcBulge As Double) As Entity
        If ArcBulge <> 0 Then
            Dim arc As New Autodesk.AutoCAD.DatabaseServices.Arc
            ' For a chord of 1e-9 or less, the Arc is returned without its centre, radius or
            ' angles being assigned.
            Dim Dist As Double = 常用已封装函数.GetDistance(Ps, Pe)
            If Dist > 0.000000001 Then
                ' R = chord × (1 + b²) / (4b), and the centre lies Pc1 = chord × (1 − b²) / (4b)
                ' from the chord midpoint. Example: (0,0)-(10,0) with b = 0.5 gives R = 6.25, Pc1
                ' = 3.75 and centre (5,3.75).
                Dim R As Double = 0.25 * Dist * (1 + ArcBulge ^ 2) / ArcBulge '半径
                Dim Pc1 As Double = 0.25 * Dist * (1 - ArcBulge ^ 2) / ArcBulge '到圆心距离
                ' (Ps.Y − Pe.Y, Pe.X − Ps.X) is the chord turned 90° counter-clockwise; dividing
                ' by Dist makes it unit length, so a positive Pc1 puts the centre on the chord's
                ' left.
                Dim Cpoint As New Point3d((Ps.X + Pe.X) / 2 + Pc1 / Dist * (Ps.Y - Pe.Y), (Ps.Y + Pe.Y) / 2 + Pc1 / Dist * (Pe.X - Ps.X), 0) '圆心
                Dim Ang1 As Double = 常用已封装函数.GetRealAngle(Cpoint, Ps)
                Dim Ang2 As Double = 常用已封装函数.GetRealAngle(Cpoint, Pe)
                arc.Center = Cpoint
                ' A negative bulge makes R and Pc1 negative, which moves the centre to the other
                ' side; Abs keeps the radius positive.
                arc.Radius = Math.Abs(R)
                ' AutoCAD arcs always run counter-clockwise from StartAngle to EndAngle, so a
                ' negative, clockwise bulge swaps the two ends. In the example, the directions to
                ' Ps and Pe are about 216.87° and 323.13°, so the arc passes below the chord.
                If ArcBulge > 0 Then
                    arc.StartAngle = Ang1 * PI / 180
                    arc.EndAngle = Ang2 * PI / 180
                Else
                    arc.StartAngle = Ang2 * PI / 180
                    arc.EndAngle = Ang1 * PI / 180
                End If
            End If
            Return arc
        Else
            Dim line As New Autodesk.AutoCAD.DatabaseServices.Line
            line.StartPoint = Ps
            line.EndPoint = Pe
            Return line
        End If
    End Function
#End Region
#Region "多段线Polyline_Area"
    ''' <summary>
    ''' Computes the signed area enclosed by a polyline with arc segments. The straight-edge polygon
    ''' comes first, then each arc's segment area is added or subtracted according to its bulge
    ''' sign.
    ''' </summary>
    Public Function Polyline_Area(ByVal Ent As Entity) As Double 'Polyline面积，异形区域异形线求面积
        ' Ent must be a Polyline; any other entity makes the cast throw.
        Dim Polyline As Polyline = CType(Ent, Polyline)
        Dim PtCalcs(Polyline.NumberOfVertices - 1) As Point3d
        Dim BulgeCalcs As Double()
        If Polyline.Closed Then
            ReDim BulgeCalcs(Polyline.NumberOfVertices - 1)
        Else
            ' An open polyline has one bulge fewer than it has vertices; a closed one also has a
            ' bulge on its closing segment.
            ReDim BulgeCalcs(Polyline.NumberOfVertices - 2)
        End If

        Dim PolyStartPt As Point3d
        Dim PolyNextPt As Point3d
        Dim PolygonArea As Double = 0
        Dim Area As Double
        Dim BulgeRadius As Double
        Dim BulgeChord As Double
        Dim BulgeCentre1 As Double
        Dim BulgeCentre As Point3d
        Dim IncludedAngle As Double
        Dim SegmentArea As Double
        Dim count As Integer

        '第一步，将所有多段线的顶点存到数组中，同时将所有的bulge存入一个数组
        For count = 0 To PtCalcs.Length - 1
            PtCalcs(count) = Polyline.GetPoint3dAt(count)
        Next count

        For count = 0 To BulgeCalcs.Length - 1
            BulgeCalcs(count) = Polyline.GetBulgeAt(count)
        Next count
        '第二步，求出多段线加上所围圆弧的面积
        For count = 0 To UBound(PtCalcs)
            PolyStartPt = PtCalcs(count)
            ' The last vertex pairs with vertex 0, so an open polyline is measured as if a
            ' straight segment closed it.
            If count < UBound(PtCalcs) Then
                PolyNextPt = PtCalcs(count + 1)
            Else
                PolyNextPt = PtCalcs(0)
            End If
            ' Trapezoid form of the shoelace formula; it is negative for a counter-clockwise
            ' outline. Example: the unit square (0,0),(1,0),(1,1),(0,1) gives 0 + 0 − 1 + 0 = −1.
            PolygonArea += (PolyNextPt.X - PolyStartPt.X) * (PolyNextPt.Y + PolyStartPt.Y) / 2
        Next count
        Area = PolygonArea
        '第三步，求出各个圆弧与相关弦之间有关的面积，加减各面积到第二步的面积中
        For count = 0 To UBound(BulgeCalcs)
            If BulgeCalcs(count) <> 0 Then
                Dim Pt1, Pt2 As Point3d
                ' Only the closing arc of a closed polyline wraps to vertex 0; an open polyline's
                ' last bulge belongs to the segment ending at the last vertex.
                If count = BulgeCalcs.Length - 1 Then
                    If Polyline.Closed Then
                        Pt1 = PtCalcs(count)
                        Pt2 = PtCalcs(0)
                    Else
                        Pt1 = PtCalcs(count)
                        Pt2 = PtCalcs(count + 1)
                    End If
                Else
                    Pt1 = PtCalcs(count)
                    Pt2 = PtCalcs(count + 1)
                End If
                Dim MBulge As Double = BulgeCalcs(count)
                BulgeChord = 常用已封装函数.GetDistance(Pt1, Pt2)
                ' A zero-length chord ends the loop, so bulges after it are not applied.
                If BulgeChord < 0.000000001 Then Exit For
                ' Radius and centre offset follow the same bulge formulas as PolyLineToEntity.
                BulgeRadius = 0.25 * BulgeChord * (1 + MBulge ^ 2) / MBulge '半径
                BulgeCentre1 = 0.25 * BulgeChord * (1 - MBulge ^ 2) / MBulge '到圆心距离
                BulgeCentre = New Point3d((Pt1.X + Pt2.X) / 2 + BulgeCentre1 / BulgeChord * (Pt1.Y - Pt2.Y), (Pt1.Y + Pt2.Y) / 2 + BulgeCentre1 / BulgeChord * (Pt2.X - Pt1.X), 0) '圆心
                ' Included angle in degrees is |4 × atan(bulge)|, so a bulge of 1 gives 180.
                IncludedAngle = Abs(4 * Atan(MBulge)) * 180 / PI
                ' For arcs up to 180°, the segment area is the sector minus the centre triangle;
                ' for larger arcs it is the sector plus that triangle, where the triangle is chord
                ' × |offset| / 2.
                If IncludedAngle <= 180 Then
                    SegmentArea = IncludedAngle / 360 * PI * BulgeRadius ^ 2 - (BulgeChord * Abs(BulgeCentre1)) / 2
                Else
                    SegmentArea = IncludedAngle / 360 * PI * BulgeRadius ^ 2 + (BulgeChord * Abs(BulgeCentre1)) / 2
                End If
                ' Both branches subtract for a positive bulge and add for a negative one. Example:
                ' a closed two-vertex polyline (0,0)-(10,0) with both bulges 1 has polygon part 0,
                ' each half gives 39.27, and the result is −78.54, the circle area with the
                ' counter-clockwise sign.
                If Area > 0 Then
                    If MBulge > 0 Then
                        Area -= SegmentArea
                    Else
                        Area += SegmentArea
                    End If
                Else
                    If MBulge > 0 Then
                        Area -= SegmentArea
                    Else
                        Area += SegmentArea
                    End If
                End If
            End If
        Next count
        ' The signed value is returned, not its absolute value.
        Return Area
    End Function
#End Region
#Region "保留小数点位数"
    ''' <summary>
    ''' Formats a number with exactly JD decimals. It rounds with ZY_Round, then applies the pattern
    ''' "#0." followed by JD zeros, so trailing zeros and a leading zero are kept: JD 2 gives
    ''' "#0.00", and 0.5 prints as 0.50. With JD 0, the ZY_Round result is converted to text without
    ''' a pattern.
    ''' </summary>
    Public Function DoubleDisplay(ByVal Ps As Double, ByVal JD As Integer) As String
        Dim FormatStr As String
        If JD <> 0 Then
            Ps = 常用已封装函数.ZY_Round(Ps, JD)
            FormatStr = "#0."
            For i As Integer = 1 To JD
                FormatStr = FormatStr & "0"
            Next
            Return Format(Ps, FormatStr)
        Else
            Return 常用已封装函数.ZY_Round(Ps, 0)
        End If
    End Function
#End Region
#Region "判断图元是否带属性的图块"
    ''' <summary>
    ''' Returns True only for a block reference whose block name contains the text tested below and
    ''' that carries at least one attribute. The DXF class name is checked first, so other objects
    ''' are rejected without being opened. The ID must belong to the working database, because the
    ''' object is opened from there.
    ''' </summary>
    Public Function OutPutIDIsZY(ByVal ID As ObjectId) As Boolean
        Dim Zy As Boolean = False
        If ID.ObjectClass.DxfName = "INSERT" Then
            ' The read-only transaction is disposed without Commit, and nothing is changed.
            Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim Ent As BlockReference = CType(acTrans.GetObject(ID, OpenMode.ForRead), BlockReference)
                If Ent.Name.Contains("ZALRIZA") AndAlso Ent.AttributeCollection.Count > 0 Then
                    Zy = True
                End If
            End Using
        End If
        Return Zy
    End Function
#End Region 
#Region "框选部分方法"
    ''' <summary>
    ''' Decides whether the box Pt1–Pt2 lies inside or overlaps the box MinPt–MaxPt. Pt1 is treated
    ''' as the lower-left corner and Pt2 as the upper-right one; every coordinate is rounded to 3
    ''' decimals and Z is dropped.
    ''' </summary>
    Public Function BoxSelect(ByVal MinPt As Point3d, ByVal MaxPt As Point3d, ByVal Pt1 As Point3d, ByVal Pt2 As Point3d) As Boolean
        Dim Res As Boolean = False
        ' Rounding removes differences beyond the third decimal, so 1.0004 and 1.0001 compare as
        ' equal.
        MinPt = New Point3d(Math.Round(MinPt.X, 3), Math.Round(MinPt.Y, 3), 0)
        MaxPt = New Point3d(Math.Round(MaxPt.X, 3), Math.Round(MaxPt.Y, 3), 0)
        Pt1 = New Point3d(Math.Round(Pt1.X, 3), Math.Round(Pt1.Y, 3), 0)
        Pt2 = New Point3d(Math.Round(Pt2.X, 3), Math.Round(Pt2.Y, 3), 0)
        ' Full containment, edges included.
        If Pt1.X >= MinPt.X AndAlso Pt1.Y >= MinPt.Y AndAlso MaxPt.X >= Pt2.X AndAlso MaxPt.Y >= Pt2.Y Then
            Res = True
        Else
            Dim Dx As Boolean = False
            Dim Dy As Boolean = False
            ' Per axis, overlap means Pt1 lies before the minimum while Pt2 passes it, or Pt1 lies
            ' strictly inside the range. Example: for the range 0–10, an item from −2 to 3
            ' overlaps in X and one from 12 to 15 does not.
            If MinPt.X > Pt1.X AndAlso Pt2.X > MinPt.X Then
                Dx = True
            ElseIf MinPt.X < Pt1.X AndAlso Pt1.X < MaxPt.X Then
                Dx = True
            End If
            If MinPt.Y > Pt1.Y AndAlso Pt2.Y > MinPt.Y Then
                Dy = True
            ElseIf MinPt.Y < Pt1.Y AndAlso Pt1.Y < MaxPt.Y Then
                Dy = True
            End If
            ' The boxes count as overlapping only when both axes overlap.
            If Dx AndAlso Dy Then
                Res = True
            End If
        End If
        Return Res
    End Function
#End Region
#Region "自动更新所有文件"
    ''' <summary>
    ''' Sets UpDatePath to the first location where the update DLL exists: a fixed share path, then
    ''' the same folder on the server named in My.Settings.更新服务器. When neither file exists,
    ''' UpDatePath keeps its previous value.
    ''' </summary>
    Public Sub CheckUpDatePath()
        If System.IO.File.Exists("\\fileserver.example\软件\软件设置\CAD扩展工具\ZALRIZA.dll") Then
            UpDatePath = "\\fileserver.example\软件\软件设置\CAD扩展工具\ZALRIZA.dll"
        ElseIf System.IO.File.Exists("\\" & My.Settings.更新服务器 & "\软件\软件设置\CAD扩展工具\ZALRIZA.dll") Then
            UpDatePath = "\\" & My.Settings.更新服务器 & "\软件\软件设置\CAD扩展工具\ZALRIZA.dll"
        End If
    End Sub
    ''' <summary>
    ''' Copies the folder that holds UpDatePath into the plug-in folder, including one level of
    ''' subfolders, then places plot settings from the plug-in's DY folder. Mode 0 copies a file
    ''' only when the target is missing or older; Mode 1 copies everything; any other Mode copies
    ''' nothing but still logs success. CheckUpDatePath has to run first.
    ''' </summary>
    Public Sub AutoUpDate(Optional Mode As Integer = 0)
        Dim SourceDllPath, SourceDir, AfPath, TargetPath, FDPath As String
        Dim NeedUpdate As Boolean
        SourceDllPath = ""
        SourceDir = ""
        Dim AppPrinterConfigPath As String = ""
        Dim AppPrinterDescPath As String = ""
        Dim NeedDelete As Boolean = False
        AppPrinterConfigPath = Autodesk.AutoCAD.ApplicationServices.Application.Preferences.Files.PrinterConfigPath  'C:\ProgramData\Autodesk\AutoCAD 2018\R22.2\chs\Plotters\
        AppPrinterDescPath = Autodesk.AutoCAD.ApplicationServices.Application.Preferences.Files.PrinterDescPath 'C:\ProgramData\Autodesk\AutoCAD 2018\R22.2\chs\PrinterStyleSheets
        SourceDllPath = UpDatePath
        Try
            ' All three paths have to be known before anything is copied.
            If SourceDllPath <> "" AndAlso AppPrinterConfigPath <> "" AndAlso AppPrinterDescPath <> "" Then
                SourceDir = System.IO.Path.GetDirectoryName(SourceDllPath) & "\"
                ' The returned folder is joined directly with file names, so it is expected to end
                ' with a separator.
                AfPath = 常用已封装函数.GetMyDllPath() '软件内部路径
                For Each FDocument As String In My.Computer.FileSystem.GetFiles(SourceDir)
                    Dim DocName As String = System.IO.Path.GetFileName(FDocument)
                    TargetPath = AfPath & DocName
                    NeedUpdate = False
                    If Mode = 0 Then
                        ' DateDiff with "n" counts the whole minutes by which the source is newer
                        ' than the target, so a file is copied only when it is at least a full
                        ' minute newer. Example: 45 seconds counts 0, and 70 seconds counts 1.
                        If Not System.IO.File.Exists(TargetPath) OrElse DateDiff("n", System.IO.File.GetLastWriteTime(TargetPath), System.IO.File.GetLastWriteTime(FDocument)) > 0 Then
                            NeedUpdate = True
                        End If
                    ElseIf Mode = 1 Then
                        NeedUpdate = True
                    End If
                    If NeedUpdate = True Then
                        ' The plug-in's own DLL and .dvb are written under a name with ZYtemp in
                        ' place of the plug-in name instead of over the existing files, and
                        ' NeedDelete records that a restart prompt is due.
                        If DocName = "ZALRIZA.dll" OrElse DocName = "ZALRIZA.dvb" Then
                            DocName = Replace(DocName, "ZALRIZA", "ZYtemp")
                            TargetPath = AfPath & DocName
                            NeedDelete = True
                        End If
                        System.IO.File.Copy(FDocument, TargetPath, True)
                    End If
                Next
                ' Only one level of subfolders is mirrored: each is created under the plug-in
                ' folder if missing, and deeper folders are not visited.
                For Each FolderPath As String In My.Computer.FileSystem.GetDirectories(SourceDir)
                    Dim FolderName As String = System.IO.Path.GetFileNameWithoutExtension(FolderPath)
                    FDPath = AfPath & FolderName & "\"
                    If Not System.IO.Directory.Exists(FDPath) Then
                        System.IO.Directory.CreateDirectory(FDPath)
                    End If
                    For Each FDocument As String In My.Computer.FileSystem.GetFiles(FolderPath & "\")
                        Dim DocName As String = System.IO.Path.GetFileName(FDocument)
                        TargetPath = FDPath & DocName
                        NeedUpdate = False
                        If Mode = 0 Then
                            If Not System.IO.File.Exists(TargetPath) OrElse DateDiff("n", System.IO.File.GetLastWriteTime(TargetPath), System.IO.File.GetLastWriteTime(FDocument)) > 0 Then
                                NeedUpdate = True
                            End If
                        ElseIf Mode = 1 Then
                            NeedUpdate = True
                        End If
                        If NeedUpdate = True Then
                            System.IO.File.Copy(FDocument, TargetPath, True)
                        End If
                    Next
                Next
                ' Files in the plug-in's DY folder, which the loop above may just have refreshed,
                ' are placed by extension. .pc3 files go to AutoCAD's printer configuration path,
                ' .pmp files to its printer description path, and .joboptions files to a PDF
                ' settings folder in the user's roaming profile; other files are ignored.
                If System.IO.Directory.Exists(AfPath & "DY") Then
                    For Each FolderPath As String In My.Computer.FileSystem.GetFiles(AfPath & "DY")
                        Dim FolderName As String = System.IO.Path.GetFileName(FolderPath)
                        Dim FolderNewPath As String = ""
                        ' The extension test uses Contains, so the extension text anywhere in the
                        ' file name matches.
                        If FolderName.Contains(".pc3") Then
                            FolderNewPath = AppPrinterConfigPath & "\" & FolderName
                        ElseIf FolderName.Contains(".pmp") Then
                            FolderNewPath = AppPrinterDescPath & "\" & FolderName
                        ElseIf FolderName.Contains(".joboptions") Then
                            FolderNewPath = Environ("SystemDrive") & "\Users\" & Environ("USERNAME") & "\AppData\Roaming\Adobe\Adobe PDF\Settings\" & FolderName
                        End If
                        If FolderNewPath <> "" Then
                            Dim NeedCopy As Boolean = False
                            If Mode = 0 Then
                                If Not System.IO.File.Exists(FolderNewPath) OrElse DateDiff("n", System.IO.File.GetLastWriteTime(FolderNewPath), System.IO.File.GetLastWriteTime(FolderPath)) > 0 Then
                                    NeedCopy = True
                                End If
                            ElseIf Mode = 1 Then
                                NeedCopy = True
                            End If
                            If NeedCopy = True Then
                                System.IO.File.Copy(FolderPath, FolderNewPath, True)
                            End If
                        End If
                    Next

                End If
                ' The user is asked to close AutoCAD only when the plug-in's own DLL or .dvb was
                ' staged; answering Yes opens 说明.txt from the plug-in folder with its default
                ' program.
                If NeedDelete = True Then
                    If MsgBox("CAD辅助绘图插件主程序已更新,请关闭CAD以完成更新!", MsgBoxStyle.YesNo, "更新提示(是否查看更新说明?)") = MsgBoxResult.Yes Then
                        System.Diagnostics.Process.Start(常用已封装函数.GetMyDllPath() & "说明.txt")
                    End If
                End If
                ' Success is logged even when no file needed copying.
                WriteText("更新成功")
            Else
                ' Only a forced update in Mode 1 shows a message; in Mode 0 the failure appears
                ' only in the log.
                If Mode = 1 Then
                    MsgBox("更新失败", , "更新失败")
                End If
                WriteText("更新失败，更新模式:" & Mode & ",更新路径:" & UpDatePath & "AppPrinterConfigPath:" & AppPrinterConfigPath & "AppPrinterDescPath:" & AppPrinterDescPath)
            End If
        Catch ex As Exception
            ' Files copied before the error stay in place; the error is logged in two lines and
            ' then shown to the user.
            WriteText("更新出错，更新模式:" & Mode & ",更新路径：" & UpDatePath & "AppPrinterConfigPath:" & AppPrinterConfigPath & "AppPrinterDescPath:" & AppPrinterDescPath)
            WriteText("更新出错提示:" & ex.Message)
            MsgBox(ex.Message, , "更新失败")
            '报错
        End Try
    End Sub
    ''' <summary>
    ''' Appends one line, prefixed with the current date and time strings, to a fixed log file in
    ''' the system's default text encoding; the file is opened and closed on every call.
    ''' </summary>
    Public Sub WriteText(ByVal str As String) '将错误信息写入
        ' The log is written where AutoCAD 2018 is installed; a user who may not write there, or
        ' another version, gets no log line instead of an error out of the update.
        Try
        Dim sw As New System.IO.StreamWriter(Environ("SystemDrive") & "\Program Files\Autodesk\AutoCAD 2018\ZALRIZA.txt", True, System.Text.Encoding.Default)
        sw.WriteLine(DateString & " " & TimeString & " " & str)
        sw.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "标注部分方法"
    ''' <summary>
    ''' Gives DimEnt the style of a nearby dimension whose base style differs. It searches the
    ''' dimensions that cross DimEnt's bounding box, takes the first one in selection order with
    ''' another base name, and applies that style with fit settings chosen per dimension type.
    ''' Nothing changes when no neighbour has a different base style.
    ''' </summary>
    Public Sub UpDateDimStyleName(ByVal DimEnt As Entity)
        Dim OldName As String = GetDimStyleName(DimEnt)
        Dim NewName As String = ""
        Dim min As Autodesk.AutoCAD.Geometry.Point3d = MinPoint(DimEnt)
        Dim max As Autodesk.AutoCAD.Geometry.Point3d = MaxPoint(DimEnt)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument 
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim dtvs(0) As TypedValue
        dtvs.SetValue(New TypedValue(DxfCode.Start, "DIMENSION"), 0)
        Dim filter As New SelectionFilter(dtvs)
        ' Editor window selection only finds objects that are visible in the current view, so the
        ' box has to be on screen.
        Dim selectResult = ed.SelectCrossingWindow(min, max, filter) 
        If selectResult.Status = PromptStatus.OK Then
            Dim slectedSet As SelectionSet = selectResult.Value
            Using tran As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each objId As SelectedObject In slectedSet
                    ' DimEnt lies inside its own box, so it is skipped.
                    If objId.ObjectId <> DimEnt.ObjectId Then
                        Dim ent As Entity = CType(tran.GetObject(objId.ObjectId, OpenMode.ForRead), Entity)
                        Dim TestName As String = GetDimStyleName(ent)
                        ' Names are compared after GetDimStyleName strips any "$" suffix, so child
                        ' styles of the same base count as the same style.
                        If TestName <> OldName Then
                            NewName = TestName
                            Exit For
                        End If
                    End If
                Next
            End Using
        End If
        Using acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
            ' DimStyleTable.Item looks up the base name, so that base style has to exist in the
            ' table.
            If NewName <> "" Then
                Dim DimStyle As Autodesk.AutoCAD.DatabaseServices.DimStyleTable = CType(acTrans.GetObject(db.DimStyleTableId, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.DimStyleTable)
                If TypeOf DimEnt Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
                    Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.RotatedDimension = CType(acTrans.GetObject(DimEnt.ObjectId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.RotatedDimension)
                    FtDimEnt.DimensionStyle = DimStyle.Item(NewName)
                    ' Linear and aligned dimensions: DIMTMOVE 0 moves the dimension line with the
                    ' text, and DIMATFIT 3 lets AutoCAD choose the best fit for text and arrows.
                    FtDimEnt.Dimtmove = 0
                    FtDimEnt.Dimatfit = 3
                ElseIf TypeOf DimEnt Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
                    Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.AlignedDimension = CType(acTrans.GetObject(DimEnt.ObjectId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.AlignedDimension)
                    FtDimEnt.DimensionStyle = DimStyle.Item(NewName)
                    FtDimEnt.Dimtmove = 0
                    FtDimEnt.Dimatfit = 3
                ElseIf TypeOf DimEnt Is Autodesk.AutoCAD.DatabaseServices.RadialDimension Then
                    Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.RadialDimension = CType(acTrans.GetObject(DimEnt.ObjectId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.RadialDimension)
                    FtDimEnt.DimensionStyle = DimStyle.Item(NewName)
                    FtDimEnt.Dimtmove = 0
                    ' Radial and diameter dimensions: DIMATFIT 0 moves both text and arrows
                    ' outside when they do not fit, and DIMTOFL False leaves out the forced inner
                    ' dimension line.
                    FtDimEnt.Dimatfit = 0
                    FtDimEnt.Dimtofl = False
                ElseIf TypeOf DimEnt Is Autodesk.AutoCAD.DatabaseServices.DiametricDimension Then
                    Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.DiametricDimension = CType(acTrans.GetObject(DimEnt.ObjectId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.DiametricDimension)
                    FtDimEnt.DimensionStyle = DimStyle.Item(NewName)
                    FtDimEnt.Dimtmove = 0
                    FtDimEnt.Dimatfit = 0
                    FtDimEnt.Dimtofl = False
                ElseIf TypeOf DimEnt Is Autodesk.AutoCAD.DatabaseServices.LineAngularDimension2 Then
                    Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.LineAngularDimension2 = CType(acTrans.GetObject(DimEnt.ObjectId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.LineAngularDimension2)
                    FtDimEnt.DimensionStyle = DimStyle.Item(NewName)
                    ' Angular dimensions: DIMTMOVE 2 lets the text move freely without a leader.
                    FtDimEnt.Dimtmove = 2
                    FtDimEnt.Dimatfit = 3
                    FtDimEnt.Dimtofl = False
                End If
            End If
            ' The transaction is committed even when nothing was changed.
            acTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Returns the base style name of a rotated, aligned, radial, diametric or two-line angular
    ''' dimension, and "" for any other entity. AutoCAD names child styles with a "$" suffix, so
    ''' only the part before the first "$" is returned: "Standard$0" gives "Standard".
    ''' </summary>
    Public Function GetDimStyleName(ByVal Ent As Entity) As String
        Dim Name As String = "" 
        If TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
            Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.RotatedDimension = CType(Ent, Autodesk.AutoCAD.DatabaseServices.RotatedDimension)
            Name = FtDimEnt.DimensionStyleName
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
            Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.AlignedDimension = CType(Ent, Autodesk.AutoCAD.DatabaseServices.AlignedDimension)
            Name = FtDimEnt.DimensionStyleName
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.RadialDimension Then
            Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.RadialDimension = CType(Ent, Autodesk.AutoCAD.DatabaseServices.RadialDimension)
            Name = FtDimEnt.DimensionStyleName
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.DiametricDimension Then
            Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.DiametricDimension = CType(Ent, Autodesk.AutoCAD.DatabaseServices.DiametricDimension)
            Name = FtDimEnt.DimensionStyleName
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.LineAngularDimension2 Then
            Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.LineAngularDimension2 = CType(Ent, Autodesk.AutoCAD.DatabaseServices.LineAngularDimension2)
            Name = FtDimEnt.DimensionStyleName
        End If
        If Name.Contains("$") Then
            Return Split(Name, "$")(0)
        Else
            Return Name
        End If
    End Function

    ''' <summary>
    ''' Returns only the two dimension-line ends from GetDimFourPoint: Pt3 on the first extension
    ''' line and Pt4 on the second. The extension-line origins are discarded.
    ''' </summary>
    Public Sub GetDimTwoPoint(ByVal DimEntity As Entity, ByRef Pt3 As Point3d, ByRef Pt4 As Point3d)
        Dim Pt1, Pt2 As Point3d
        GetDimFourPoint(DimEntity, Pt1, Pt2, Pt3, Pt4)
    End Sub
    ''' <summary>
    ''' Fills Pt1 and Pt2 with the extension-line origins and Pt3 and Pt4 with the matching
    ''' dimension-line ends, taking DimLinePoint as the end on the second extension line. Only
    ''' rotated and aligned dimensions are handled; any other entity leaves the arguments as they
    ''' were passed.
    ''' </summary>
    Public Sub GetDimFourPoint(ByVal DimEntity As Entity, ByRef Pt1 As Point3d, ByRef Pt2 As Point3d, ByRef Pt3 As Point3d, ByRef Pt4 As Point3d)
        If TypeOf (DimEntity) Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
            Dim Ent As Autodesk.AutoCAD.DatabaseServices.RotatedDimension = CType(DimEntity, Autodesk.AutoCAD.DatabaseServices.RotatedDimension)
            Pt1 = Ent.XLine1Point
            Pt2 = Ent.XLine2Point
            Pt4 = Ent.DimLinePoint
            ' A rotated dimension need not measure along Pt1-Pt2, so Pt2 is replaced by the foot
            ' of Pt1 on the second extension line (Pt2 to Pt4). Pt2 − Pt1 is then the
            ' dimension-line vector. Example: origins (0,0) and (10,3) with DimLinePoint (10,8)
            ' give Pt2 (10,0), Pt3 (0,8) and Pt4 (10,8).
            Pt2 = GetFootOfTwoPoint(Pt1, Pt2, Pt4)
            Dim Dx As Double = Pt2.X - Pt1.X
            Dim Dy As Double = Pt2.Y - Pt1.Y
            Pt3 = New Point3d(Pt4.X - Dx, Pt4.Y - Dy, 0)
        ElseIf TypeOf (DimEntity) Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
            Dim Ent As Autodesk.AutoCAD.DatabaseServices.AlignedDimension = CType(DimEntity, Autodesk.AutoCAD.DatabaseServices.AlignedDimension)
            Pt1 = Ent.XLine1Point
            Pt2 = Ent.XLine2Point
            Pt4 = Ent.DimLinePoint
            ' An aligned dimension line runs parallel to Pt1-Pt2, so the origin offset is used
            ' unchanged.
            Dim Dx As Double = Pt2.X - Pt1.X
            Dim Dy As Double = Pt2.Y - Pt1.Y
            Pt3 = New Point3d(Pt4.X - Dx, Pt4.Y - Dy, 0)
        End If
    End Sub
    ''' <summary>
    ''' Projects Pt onto the infinite line through SPt and EPt. U is the dot product of Pt − SPt
    ''' with SPt − EPt, divided by that vector's squared length, and the foot is SPt + U × (SPt −
    ''' EPt). Example: Pt (0,0), SPt (10,3) and EPt (10,8) give U = 15 / 25 = 0.6 and foot (10,0).
    ''' </summary>
    Public Function GetFootOfTwoPoint(ByVal Pt As Point3d, ByVal SPt As Point3d, ByVal EPt As Point3d) As Point3d
        Dim Dx As Double = SPt.X - EPt.X
        Dim Dy As Double = SPt.Y - EPt.Y

        ' Coincident end points define no line, so SPt itself is returned.
        If Math.Abs(Dx) < 0.00000001 AndAlso Math.Abs(Dy) < 0.00000001 Then
            Return SPt
        End If
        Dim U As Double = (Pt.X - SPt.X) * (SPt.X - EPt.X) + (Pt.Y - SPt.Y) * (SPt.Y - EPt.Y)
        U = U / (Dx * Dx + Dy * Dy)
        Return New Point3d(SPt.X + U * Dx, SPt.Y + U * Dy, 0)
    End Function
    ''' <summary>
    ''' Returns the TextPosition of a rotated or aligned dimension; any other entity gets the origin
    ''' (0,0,0).
    ''' </summary>
    Public Function GetDimTextPoint(ByVal DimEntity As Entity) As Point3d
        Dim TextP As Point3d
        If TypeOf DimEntity Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
            Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.RotatedDimension = CType(DimEntity, Autodesk.AutoCAD.DatabaseServices.RotatedDimension)
            TextP = FtDimEnt.TextPosition
        ElseIf TypeOf DimEntity Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
            Dim FtDimEnt As Autodesk.AutoCAD.DatabaseServices.AlignedDimension = CType(DimEntity, Autodesk.AutoCAD.DatabaseServices.AlignedDimension)
            TextP = FtDimEnt.TextPosition
        End If
        Return TextP
    End Function
    ''' <summary>
    ''' Reports whether a linear dimension's text stays between its dimension-line ends. A
    ''' horizontal or vertical dimension line is judged by the entity's bounding box; any other
    ''' direction is judged by the text position along the dominant axis.
    ''' </summary>
    Public Function DimDimensionNormal(ByVal Ent As Entity) As Boolean
        Dim Res As Boolean = False
        Dim Pa, Pb As Point3d
        GetDimTwoPoint(Ent, Pa, Pb)
        Dim Pc As Point3d

        Dim Dx As Double = Abs(Pa.X - Pb.X)
        Dim Dy As Double = Abs(Pa.Y - Pb.Y)
        ' Horizontal or vertical line: the bounding box must run from one end to the other within
        ' 1.5 along the line, in either order. Text or arrows pushed past an end widen the box and
        ' fail the test. Example: ends (0,8)-(10,8) with box X from −0.5 to 10.4 pass; a box that
        ' reaches 16 fails.
        If Dx <= 0.001 OrElse Dy <= 0.001 Then
            Dim MinP As Point3d = 常用已封装函数.MinPoint(Ent)
            Dim MaxP As Point3d = 常用已封装函数.MaxPoint(Ent)
            If Dx <= 0.001 Then
                If Abs(MinP.Y - Pa.Y) <= 1.5 And Abs(MaxP.Y - Pb.Y) <= 1.5 Then
                    Res = True
                End If
                If Abs(MinP.Y - Pb.Y) <= 1.5 And Abs(MaxP.Y - Pa.Y) <= 1.5 Then
                    Res = True
                End If

            ElseIf Dy <= 0.001 Then
                If Abs(MinP.X - Pa.X) <= 1.5 And Abs(MaxP.X - Pb.X) <= 1.5 Then
                    Res = True
                End If
                If Abs(MinP.X - Pb.X) <= 1.5 And Abs(MaxP.Coordinate(0) - Pa.X) <= 1.5 Then
                    Res = True
                End If
            End If
            Return Res
        End If

        Pc = GetDimTextPoint(Ent)
        ' Oblique line: the text X, or the text Y when the line is steeper, must lie strictly
        ' between the ends. When Dx equals Dy neither axis is chosen, and the result is False.
        If Dx > Dy Then
            If Pa.X < Pb.X Then
                If Pc.X > Pa.X And Pc.X < Pb.X Then
                    Res = True
                End If
            Else
                If Pc.X < Pa.X And Pc.X > Pb.X Then
                    Res = True
                End If
            End If
        ElseIf Dx < Dy Then
            If Pa.Y < Pb.Y Then
                If Pc.Y > Pa.Y And Pc.Y < Pb.Y Then
                    Res = True
                End If
            Else
                If Pc.Y < Pa.Y And Pc.Y > Pb.Y Then
                    Res = True
                End If

            End If
        End If
        Return Res
    End Function
    ''' <summary>
    ''' Collects dimensions of the same kind as NewEnt (rotated with rotated, aligned with aligned)
    ''' that cross a thin window at NewPt, leaving NewEnt out. With "X" the window is 1 wide and 6
    ''' tall, reaching 3 to either side of a dimension line that runs along X; any other value gives
    ''' 6 wide and 1 tall. Any other kind of NewEnt gives an empty collection.
    ''' </summary>
    Public Function FindDim(ByVal NewEnt As Entity, ByVal NewPt As Point3d, ByVal Str As String) As DBObjectCollection
        Dim Pt1, Pt2 As Point3d
        Dim ColE As New DBObjectCollection
        If Str = "X" Then
            Pt1 = New Point3d(NewPt.X - 0.5, NewPt.Y - 3, 0)
            Pt2 = New Point3d(NewPt.X + 0.5, NewPt.Y + 3, 0)
        Else
            Pt1 = New Point3d(NewPt.X - 3, NewPt.Y - 0.5, 0)
            Pt2 = New Point3d(NewPt.X + 3, NewPt.Y + 0.5, 0)
        End If
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument 
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim dtvs(0) As TypedValue
        dtvs.SetValue(New TypedValue(DxfCode.Start, "DIMENSION"), 0)
        Dim filter As New SelectionFilter(dtvs)
        Dim selectResult = ed.SelectCrossingWindow(Pt1, Pt2, filter) 
        If selectResult.Status = PromptStatus.OK Then
            Dim slectedSet As SelectionSet = selectResult.Value
            Using tran As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each objId As SelectedObject In slectedSet
                    If objId.ObjectId <> NewEnt.ObjectId Then
                        Dim BENT As Entity = CType(tran.GetObject(objId.ObjectId, OpenMode.ForRead), Entity)
                        If TypeOf NewEnt Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
                            If TypeOf BENT Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
                                ' The Contains check keeps the same object from being added twice.
                                If ColE.Count > 0 Then
                                    If Not ColE.Contains(BENT) Then
                                        ColE.Add(BENT)
                                    End If
                                Else
                                    ColE.Add(BENT)
                                End If
                            End If
                        ElseIf TypeOf NewEnt Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
                            If TypeOf BENT Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
                                If ColE.Count > 0 Then
                                    If Not ColE.Contains(BENT) Then
                                        ColE.Add(BENT)
                                    End If
                                Else
                                    ColE.Add(BENT)
                                End If
                            End If
                        End If
                    End If
                Next
                ' Committed so that the returned dimensions stay open in the caller's transaction.
                tran.Commit()
            End Using
        End If
        Return ColE
    End Function
    ''' <summary>
    ''' Returns the first rotated or aligned dimension, other than NewEnt and OldEnt, that has a
    ''' dimension-line end within 0.001 of NewPt on the matching extension line. The search uses a
    ''' 0.4 × 0.4 window, and the result is Nothing when no dimension qualifies. MoveDim uses it to
    ''' tell whether an end point is already shared.
    ''' </summary>
    Public Function FindDimOnPoint(ByVal NewPt As Point3d, ByVal NewEnt As Entity, ByVal OldEnt As Entity) As Entity
        Dim Pt1, Pt2 As Point3d
        Dim ResEnt As Entity = Nothing
        Pt1 = New Point3d(NewPt.X - 0.2, NewPt.Y - 0.2, 0)
        Pt2 = New Point3d(NewPt.X + 0.2, NewPt.Y + 0.2, 0)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim dtvs(0) As TypedValue
        dtvs.SetValue(New TypedValue(DxfCode.Start, "DIMENSION"), 0)
        Dim filter As New SelectionFilter(dtvs)
        Dim selectResult = ed.SelectCrossingWindow(Pt1, Pt2, filter) 
        If selectResult.Status = PromptStatus.OK Then
            Dim slectedSet As SelectionSet = selectResult.Value
            Using tran As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                For Each objId As SelectedObject In slectedSet
                    If objId.ObjectId <> NewEnt.ObjectId AndAlso objId.ObjectId <> OldEnt.ObjectId Then
                        Dim BENT As Entity = CType(tran.GetObject(objId.ObjectId, OpenMode.ForRead), Entity)
                        If TypeOf BENT Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Or TypeOf BENT Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
                            Dim Pa, Pb, Pc, Pd As Point3d
                            GetDimFourPoint(BENT, Pa, Pb, Pc, Pd)
                            ' The second end (Pd, on the line through Pb) is tried first, and the
                            ' first end only when NewPt is not on that line; IsOnOneLineHight
                            ' judges collinearity.
                            If 常用已封装函数.IsOnOneLineHight(NewPt, Pb, Pd) Then
                                If 常用已封装函数.GetDistance(NewPt, Pd) <= 0.001 Then
                                    ResEnt = BENT
                                    Exit For
                                End If
                            ElseIf 常用已封装函数.IsOnOneLineHight(NewPt, Pa, Pc) Then
                                If 常用已封装函数.GetDistance(NewPt, Pc) <= 0.001 Then
                                    ResEnt = BENT
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            End Using
        End If
        Return ResEnt
    End Function
    ''' <summary>
    ''' Finds the neighbouring dimension that NewEnt should chain to. Candidates from FindDim at
    ''' both of NewEnt's dimension-line ends are merged, and the winner is the one whose end lies
    ''' nearest, under 3 units, to an end of NewEnt on a shared extension line. DimData gets
    ''' NewEnt's end (3 for Pc, 4 for Pd) followed by the candidate's end (3 for Pc1, 4 for Pd1).
    ''' </summary>
    Public Function FindMinDim(ByVal NewEnt As Entity, ByRef DimData As String) As Entity
        Dim Pa, Pb, Pc, Pd As Point3d
        Dim ResEnt As Entity = Nothing
        GetDimFourPoint(NewEnt, Pa, Pb, Pc, Pd)
        Dim Dx As Double = Abs(Pd.X - Pc.X)
        Dim Dy As Double = Abs(Pd.Y - Pc.Y)
        Dim MoveStr As String
        ' The search window follows the dimension line: a line longer in X gives "X".
        If Dx > Dy Then
            MoveStr = "X"
        Else
            MoveStr = "Y"
        End If
        Using CE As DBObjectCollection = FindDim(NewEnt, Pc, MoveStr)
            Using CE1 As DBObjectCollection = FindDim(NewEnt, Pd, MoveStr)
                If CE1.Count > 0 Then
                    For Each E As Entity In CE1
                        If CE.Count > 0 Then
                            If Not CE.Contains(E) Then
                                CE.Add(E)
                            End If
                        Else
                            CE.Add(E)
                        End If
                    Next
                End If
            End Using
            If CE.Count > 0 Then
                Dim ResDist As Double = 3
                For Each EEnt As Entity In CE
                    Dim Pa1, Pb1, Pc1, Pd1 As Point3d
                    GetDimFourPoint(EEnt, Pa1, Pb1, Pc1, Pd1)
                    ' Each candidate is tried for the four end pairings in order, and only the
                    ' first collinear pairing is weighed.
                    If 常用已封装函数.IsOnOneLine(Pc, Pb1, Pd1) Then
                        ' Point_Line_Double gives signed sides of the shared extension line; a
                        ' negative product means the two dimensions lie on opposite sides, end to
                        ' end rather than overlapping.
                        If Point_Line_Double(Pb1, Pd1, Pd) * Point_Line_Double(Pb1, Pd1, Pc1) < 0 Then
                            ' ResDist starts at 3 and only a strictly smaller distance replaces
                            ' the choice, so the nearest qualifying candidate wins and a tie keeps
                            ' the earlier one.
                            If 常用已封装函数.GetDistance(Pc, Pd1) < ResDist Then
                                ResDist = 常用已封装函数.GetDistance(Pc, Pd1)
                                ResEnt = EEnt
                                DimData = "34"
                            End If
                        End If
                    ElseIf 常用已封装函数.IsOnOneLine(Pc, Pa1, Pc1) Then
                        If Point_Line_Double(Pa1, Pc1, Pd) * Point_Line_Double(Pa1, Pc1, Pd1) < 0 Then
                            If 常用已封装函数.GetDistance(Pc, Pc1) < ResDist Then
                                ResDist = 常用已封装函数.GetDistance(Pc, Pc1)
                                ResEnt = EEnt
                                DimData = "33"
                            End If
                        End If
                    ElseIf 常用已封装函数.IsOnOneLine(Pd, Pb1, Pd1) Then
                        If Point_Line_Double(Pb1, Pd1, Pc) * Point_Line_Double(Pb1, Pd1, Pc1) < 0 Then
                            If 常用已封装函数.GetDistance(Pd, Pd1) < ResDist Then
                                ResDist = 常用已封装函数.GetDistance(Pd, Pd1)
                                ResEnt = EEnt
                                DimData = "44"
                            End If
                        End If
                    ElseIf 常用已封装函数.IsOnOneLine(Pd, Pa1, Pc1) Then
                        ' Example: NewEnt ends (0,8) and (10,8); a candidate with ends (10,9) and
                        ' (20,9) has extension lines at x = 10 and x = 20. Pd lies on x = 10, Pc
                        ' and Pd1 fall on opposite sides, and the distance is 1, so DimData
                        ' becomes "43".
                        If Point_Line_Double(Pa1, Pc1, Pc) * Point_Line_Double(Pa1, Pc1, Pd1) < 0 Then
                            If 常用已封装函数.GetDistance(Pd, Pc1) < ResDist Then
                                ResDist = 常用已封装函数.GetDistance(Pd, Pc1)
                                ResEnt = EEnt
                                DimData = "43"
                            End If
                        End If
                    End If
                Next
            End If
        End Using
        Return ResEnt
    End Function
    ''' <summary>
    ''' Explodes a clone of the dimension, so the drawing stays untouched, and counts block
    ''' references named exactly _DotSmall or _Oblique among the parts. BrNum is increased rather
    ''' than set, so the caller passes 0. BrName and the returned reference hold the last match, and
    ''' the result is Nothing when there is none.
    ''' </summary>
    Public Function GetDimBlk(ByVal DimEnt As Entity, ByRef BrNum As Integer, ByRef BrName As String) As Autodesk.AutoCAD.DatabaseServices.BlockReference
        Dim ResBR As Autodesk.AutoCAD.DatabaseServices.BlockReference = Nothing
        Using COE As New DBObjectCollection
            Using DimEnt1 As Entity = CType(DimEnt.Clone, Entity)
                DimEnt1.Explode(COE)
                For Each ENT As Entity In COE
                    If TypeOf ENT Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
                        Dim BRe As Autodesk.AutoCAD.DatabaseServices.BlockReference = CType(ENT, Autodesk.AutoCAD.DatabaseServices.BlockReference)
                        If BRe.Name = "_DotSmall" Then
                            BrNum += 1
                            BrName = BRe.Name
                            ResBR = BRe
                        ElseIf BRe.Name = "_Oblique" Then
                            BrNum += 1
                            BrName = BRe.Name
                            ResBR = BRe
                        End If
                    End If
                Next
            End Using
        End Using
        Return ResBR
    End Function
    ''' <summary>
    ''' Moves a rotated or aligned dimension's line through linePt. The text point and old line ends
    ''' are read first; if the text sat on the old dimension line, it is projected onto the new line
    ''' so it moves along, and otherwise it stays where it was.
    ''' </summary>
    Public Sub MoveDimLinePoint(ByVal NewEnt As Entity, ByVal linePt As Point3d)
        Dim Pa, Pb, Pc As Point3d
        Pc = GetDimTextPoint(NewEnt)
        GetDimTwoPoint(NewEnt, Pa, Pb)
        Using acTrans As Transaction = NewEnt.ObjectId.Database.TransactionManager.StartTransaction
            If TypeOf NewEnt Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
                Dim DimEnt As Autodesk.AutoCAD.DatabaseServices.RotatedDimension = CType(NewEnt.ObjectId.GetObject(OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.RotatedDimension)
                DimEnt.DimLinePoint = linePt
                If 常用已封装函数.IsOnOneLine(Pc, Pa, Pb) Then
                    Dim Pe, Pf As Point3d
                    ' The new ends are read from the write-opened object after DimLinePoint has
                    ' changed.
                    GetDimTwoPoint(DimEnt, Pe, Pf)
                    DimEnt.TextPosition = GetFootOfTwoPoint(Pc, Pe, Pf)
                End If
            ElseIf TypeOf NewEnt Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
                Dim DimEnt1 As Autodesk.AutoCAD.DatabaseServices.AlignedDimension = CType(NewEnt.ObjectId.GetObject(OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.AlignedDimension)
                DimEnt1.DimLinePoint = linePt

                If 常用已封装函数.IsOnOneLine(Pc, Pa, Pb) Then
                    Dim Pe, Pf As Point3d
                    GetDimTwoPoint(DimEnt1, Pe, Pf)
                    DimEnt1.TextPosition = GetFootOfTwoPoint(Pc, Pe, Pf)
                End If
            End If
            acTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Snaps NewEnt's dimension line onto the nearest neighbour that FindMinDim finds, then sets
    ''' arrowheads and text at the shared end according to how many dot or oblique arrow blocks the
    ''' neighbour already has. Nothing happens when no neighbour is found or when a third dimension
    ''' already ends at the target point.
    ''' </summary>
    Public Sub MoveDim(ByVal NewEnt As Entity)
        ' The dimensions FindMinDim returns are read and changed below, so they stay open in this transaction.
        Using acTrans As Transaction = NewEnt.ObjectId.Database.TransactionManager.StartTransaction
        Dim DimData As String = ""
        Dim ResEnt As Entity = FindMinDim(NewEnt, DimData)
        If ResEnt IsNot Nothing Then
            ' The first digit of DimData names NewEnt's joined end, and the second digit names the
            ' neighbour's end, as FindMinDim set them.
            Dim DimData1 As String = Mid(DimData, 1, 1)
            Dim DimData2 As String = Mid(DimData, 2, 1)
            Dim Pa, Pb, Pc, Pd, Pe, Pf, Pg, Ph As Point3d
            GetDimFourPoint(NewEnt, Pa, Pb, Pc, Pd)
            GetDimFourPoint(ResEnt, Pe, Pf, Pg, Ph)
            Dim NewPt As Point3d
            ' The target is the neighbour's dimension-line end on the shared extension line.
            If DimData2 = "3" Then
                NewPt = New Point3d(Pg.X, Pg.Y, 0)
            ElseIf DimData2 = "4" Then
                NewPt = New Point3d(Ph.X, Ph.Y, 0)
            End If
            Dim FoundDim As Entity = FindDimOnPoint(NewPt, NewEnt, ResEnt)
            ' A third dimension already ending at the target means that chain point is taken, so
            ' nothing is moved.
            If FoundDim Is Nothing Then
                Dim NewPt1 As Point3d
                ' When NewEnt joins at its second end, the target becomes the new DimLinePoint
                ' directly. At its first end the target is projected onto NewEnt's second
                ' extension line (Pb–Pd), because DimLinePoint is the end on that line.
                If DimData1 = 4 Then
                    NewPt1 = New Point3d(NewPt.X, NewPt.Y, 0)
                ElseIf DimData1 = 3 Then
                    NewPt1 = GetFootOfTwoPoint(NewPt, Pb, Pd)
                End If
                MoveDimLinePoint(NewEnt, NewPt1)
                Dim TSName As String = ""
                Dim BrNum As Integer
                Dim BR As Autodesk.AutoCAD.DatabaseServices.BlockReference = GetDimBlk(ResEnt, BrNum, TSName)
                ' When the neighbour has no dot or oblique arrows, each dimension gets a small dot
                ' at the joint only if neither keeps its text inside; "." at the other end selects
                ' the default arrowhead.
                If BrNum = 0 Then
                    If Not DimDimensionNormal(NewEnt) And Not DimDimensionNormal(ResEnt) Then
                        Dim P1 As Point3d = GetDimTextPoint(ResEnt)
                        Dim P2 As Point3d = GetDimTextPoint(NewEnt)

                        If DimData1 = "3" Then
                            SetDimBlk(NewEnt, "_DOTSMALL", ".")
                        ElseIf DimData1 = "4" Then
                            SetDimBlk(NewEnt, ".", "_DOTSMALL")
                        End If
                        If DimData2 = "3" Then
                            SetDimBlk(ResEnt, "_DOTSMALL", ".")
                        ElseIf DimData2 = "4" Then
                            SetDimBlk(ResEnt, ".", "_DOTSMALL")
                        End If
                        Dim P11 As Point3d = GetDimTextPoint(ResEnt)
                        Dim P22 As Point3d = GetDimTextPoint(NewEnt)
                        ' If changing the arrows moved either text by more than 1, both dimensions
                        ' switch to oblique ticks at both ends.
                        If 常用已封装函数.GetDistance(P1, P11) > 1 OrElse 常用已封装函数.GetDistance(P2, P22) > 1 Then
                            SetDimBlk(ResEnt, "_OBLIQUE", "_OBLIQUE")
                            SetDimBlk(NewEnt, "_OBLIQUE", "_OBLIQUE")
                        End If
                    End If
                ElseIf BrNum = 1 Then
                    ' One special arrow on the neighbour: NewEnt's points are read again because
                    ' MoveDimLinePoint has changed them.
                    GetDimFourPoint(NewEnt, Pa, Pb, Pc, Pd)
                    ' When the neighbour's arrow block sits at NewEnt's first end, the joint is
                    ' there. A dot goes there unless another dimension ends at NewEnt's far end;
                    ' in that case only the text is forced inside.
                    If 常用已封装函数.GetDistance(Pc, BR.Position) < 0.1 Then
                        Dim OtherEndDim As Entity = FindDimOnPoint(Pd, NewEnt, ResEnt)
                        If OtherEndDim Is Nothing Then
                            SetDimBlk(NewEnt, "_DOTSMALL", ".")
                        Else
                            DimTextMove(NewEnt, 0)
                        End If
                    ElseIf 常用已封装函数.GetDistance(Pd, BR.Position) < 0.1 Then
                        Dim OtherEndDim As Entity = FindDimOnPoint(Pc, NewEnt, ResEnt)
                        If OtherEndDim Is Nothing Then
                            SetDimBlk(NewEnt, ".", "_DOTSMALL")
                        Else
                            DimTextMove(NewEnt, 0)
                        End If
                    Else
                        ' The arrow block is elsewhere: the neighbour gets dots at both ends and
                        ' its text inside, and NewEnt gets a dot at whichever end is nearer that
                        ' block.
                        SetDimBlk(ResEnt, "_DOTSMALL", "_DOTSMALL")
                        DimTextMove(ResEnt, 0)
                        If 常用已封装函数.GetDistance(BR.Position, Pc) < 常用已封装函数.GetDistance(BR.Position, Pd) Then
                            SetDimBlk(NewEnt, "_DOTSMALL", ".")
                        Else
                            SetDimBlk(NewEnt, ".", "_DOTSMALL")
                        End If
                    End If
                ElseIf BrNum = 2 Then
                    DimTextMove(ResEnt, 0)
                    If TSName = "_Oblique" Then
                        SetDimBlk(NewEnt, TSName, TSName)
                        DimTextMove(NewEnt, 0)
                    ElseIf TSName = "_DotSmall" Then
                        GetDimFourPoint(NewEnt, Pa, Pb, Pc, Pd)
                        Dim OtherEndDim As Entity = Nothing
                        If DimData1 = "3" Then
                            OtherEndDim = FindDimOnPoint(Pd, NewEnt, ResEnt)
                        ElseIf DimData1 = "4" Then
                            OtherEndDim = FindDimOnPoint(Pc, NewEnt, ResEnt)
                        End If
                        If OtherEndDim Is Nothing Then
                            If DimData1 = "3" Then
                                SetDimBlk(NewEnt, "_DotSmall", ".")
                            ElseIf DimData1 = "4" Then
                                SetDimBlk(NewEnt, ".", "_DotSmall")
                            End If
                        Else
                            SetDimBlk(NewEnt, TSName, TSName)
                            DimTextMove(NewEnt, 0)
                            DimTextMove(ResEnt, 0)
                        End If
                    End If
                End If
            End If
        End If
        acTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Sets DIMTIX on a rotated or aligned dimension, which keeps its text between the extension
    ''' lines; other dimension types are left unchanged.
    ''' </summary>
    Public Sub DimTextMove(ByVal Ent As Entity, ByVal Num As Integer)
        If TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
            Using acTrans As Transaction = Ent.ObjectId.Database.TransactionManager.StartTransaction
                Dim DimEnt As Autodesk.AutoCAD.DatabaseServices.RotatedDimension = CType(Ent.ObjectId.GetObject(OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.RotatedDimension)
                DimEnt.Dimtix = True
                acTrans.Commit()
            End Using
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
            Using acTrans As Transaction = Ent.ObjectId.Database.TransactionManager.StartTransaction
                Dim DimEnt As Autodesk.AutoCAD.DatabaseServices.AlignedDimension = CType(Ent.ObjectId.GetObject(OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.AlignedDimension)
                DimEnt.Dimtix = True
                acTrans.Commit()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Cross product of Pt2 − Pt1 and Pt − Pt1: positive when Pt lies left of the direction
    ''' Pt1→Pt2, negative when right, and zero on the line. Example: Pt1 (0,0), Pt2 (0,1) and Pt
    ''' (−1,0) give 1.
    ''' </summary>
    Public Function Point_Line_Double(ByVal Pt1 As Point3d, ByVal pt2 As Point3d, ByVal Pt As Point3d) As Double
        Return (Pt1.Y - pt2.Y) * Pt.X + (pt2.X - Pt1.X) * Pt.Y + Pt1.X * pt2.Y - pt2.X * Pt1.Y
    End Function
    ''' <summary>
    ''' DIMSAH True makes the separate DIMBLK1 and DIMBLK2 arrowheads apply, and GetArrowObjectId
    ''' supplies both blocks. DIMTOFL True keeps a line between the extension lines even when the
    ''' text is outside. Passing "." yields ObjectId.Null, the default arrowhead.
    ''' </summary>
    Public Sub SetDimBlk(ByVal Ent As Entity, ByVal BlkStr1 As String, ByVal BlkStr2 As String) '设置图块
        Using acTrans As Transaction = Ent.ObjectId.Database.TransactionManager.StartTransaction()
            If TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.RotatedDimension Then
                Dim Dimension1 As Autodesk.AutoCAD.DatabaseServices.RotatedDimension = CType(Ent.ObjectId.GetObject(OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.RotatedDimension)
                Dimension1.Dimsah = True
                Dimension1.Dimblk1 = GetArrowObjectId("DIMBLK1", BlkStr1)
                Dimension1.Dimblk2 = GetArrowObjectId("DIMBLK2", BlkStr2)
                Dimension1.Dimtofl = True
            ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.AlignedDimension Then
                Dim Dimension1 As Autodesk.AutoCAD.DatabaseServices.AlignedDimension = CType(Ent.ObjectId.GetObject(OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.AlignedDimension)
                Dimension1.Dimsah = True
                Dimension1.Dimblk1 = GetArrowObjectId("DIMBLK1", BlkStr1)
                Dimension1.Dimblk2 = GetArrowObjectId("DIMBLK2", BlkStr2)
                Dimension1.Dimtofl = True
            End If
            acTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Returns the block-table ID of an arrowhead block and makes sure the block exists first:
    ''' assigning the name to the DIMBLK1 or DIMBLK2 system variable makes AutoCAD create the arrow
    ''' block definition. Block names are looked up case-insensitively, so "_DOTSMALL" finds
    ''' "_DotSmall".
    ''' </summary>
    Public Function GetArrowObjectId(ByVal arrow As String, ByVal newArrName As String) As ObjectId
        Dim arrObjId As ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim oldValue As String = Application.GetSystemVariable(arrow)
        Application.SetSystemVariable(arrow, newArrName)
        ' An empty previous value is not put back, so the variable then keeps the new name.
        If oldValue.Length <> 0 Then
            Application.SetSystemVariable(arrow, oldValue)
        End If
        Using tran As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As Autodesk.AutoCAD.DatabaseServices.BlockTable = CType(tran.GetObject(db.BlockTableId, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTable)
            ' Empty or "." stands for the default arrow, which has no block, so Null is returned
            ' without a lookup.
            If String.IsNullOrEmpty(newArrName) OrElse newArrName.Equals(".") Then
                Return Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
            End If
            arrObjId = bt(newArrName)
            tran.Commit()
        End Using
        Return arrObjId
    End Function
#End Region
    ''' <summary>
    ''' Value type that groups a name, one block reference, several entity lists, a string
    ''' dictionary and a flag. Its list and dictionary fields start as Nothing, and copies of the
    ''' structure share the same list objects.
    ''' </summary>
    Public Structure ZY_CAD
        Dim CADName As String
        Dim CADEnt As BlockReference
        Dim CheckEnt As List(Of Entity)
        Dim CheckAllEnt As List(Of Entity)
        Dim CheckFourEnt As List(Of Entity)
        Dim CheckSevenEnt As List(Of Entity)
        Dim TextEnt As List(Of Entity)
        Dim DimEnt As List(Of Entity)
        Dim CADDic As Dictionary(Of String, String)
        Dim DrawingGR As Boolean
    End Structure
    ''' <summary>
    ''' Value type holding a file path with X and Y values and a count; copies of it are
    ''' independent.
    ''' </summary>
    Public Structure JoinFileData
        Dim FilePath As String
        Dim X As Double
        Dim Y As Double
        Dim Count As Integer
    End Structure
    ''' <summary>
    ''' Module-level dictionary that stays Nothing until something assigns it.
    ''' </summary>
    Public ZYZLDic As Dictionary(Of String, String)
    ''' <summary>
    ''' Module-level thread reference, shared by every caller and Nothing until a thread is
    ''' assigned.
    ''' </summary>
    Public UpDateThread As Thread
    ''' <summary>
    ''' DimLinePoint and DimNum are module-level, so their values persist between calls for as long
    ''' as the module is loaded.
    ''' </summary>
    Public DimLinePoint As Autodesk.AutoCAD.Geometry.Point3d
    Public DimNum As Integer
End Module
