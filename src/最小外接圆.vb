' Computes the radius of a smallest enclosing circle for one selected AutoCAD entity, and can draw
' that circle so the result can be checked. The DDR command passes the entity to Entity_MinR.
' Circles, lines, arcs and whole ellipses are answered directly there, while polylines and regions
' go through a shared pipeline. That pipeline turns the geometry into CADEnt records (arcs plus
' boundary points), drops points near the extents center, and for large sets keeps only hull
' points through OutPoits, then takes the widest pair as a starting diameter. MinRCircle grows
' this into a circle through up to three points, swapping in the farthest outlier until every
' record fits or the retry limit is reached, and the center travels back to the callers through
' ByRef parameters.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD

Public Class 最小外接圆
    ''' <summary>
    ''' One record type covers both shapes the pipeline handles. Name "ARC" uses the geometric
    ''' fields, Name "POINT" uses only Center, and an empty Name marks a slot holding nothing, such
    ''' as a straight polyline segment; later loops skip such slots because they test only for "ARC"
    ''' and "POINT".
    ''' </summary>
    Public Structure CADEnt
        '结构类型 "ARC"---圆弧 "POINT"---点
        Dim Name As String
        Dim Spt As Autodesk.AutoCAD.Geometry.Point3d       '起点
        Dim Ept As Autodesk.AutoCAD.Geometry.Point3d          '终点
        Dim Center As Autodesk.AutoCAD.Geometry.Point3d    '中心点
        Dim Angle As Double             '凸度
        ''' <summary>
        ''' Sangle, Eangle and TotalAngle are stored in degrees. The arc runs counterclockwise from
        ''' Sangle to Eangle, and Eangle may be smaller than Sangle when the span crosses 0°.
        ''' </summary>
        Dim Sangle As Double            '起点角度
        Dim Eangle As Double            '终点角度
        Dim TotalAngle As Double      '圆心角
        Dim R As Double                 '半径
    End Structure

    ''' <summary>
    ''' A candidate circle given by its center, its radius and two points Spt and Ept that lie on
    ''' it; MinRCircle uses those two points as the first two of its three defining points.
    ''' </summary>
    Public Structure CADEntMinR
        Dim Center As Autodesk.AutoCAD.Geometry.Point3d    '中心点
        Dim Spt, Ept As Autodesk.AutoCAD.Geometry.Point3d
        Dim R As Double
    End Structure
    <Autodesk.AutoCAD.Runtime.CommandMethod("DDR")>
    Public Sub DDR1()
        Dim objID = SelectEnt("请选择一个图元(直线、圆弧、椭圆、圆、多线段、面域)")
        If objID = ObjectId.Null Then Return
        Try
            Dim curTime As Long = Now.Ticks
            Dim R As Double
            Using myT As Autodesk.AutoCAD.DatabaseServices.Transaction = objID.Database.TransactionManager.StartTransaction()
                Dim Ent As Entity = GetEntity(objID)
                ' AddEnt is True here, so the found circle is also added to model space as a
                ' visual check.
                R = Entity_MinR(Ent, True)
                If R <> 0 Then
                    CAD_MSG(vbCrLf & "图元最小外接圆" & Math.Round(2 * R, 3) & "MM,耗时" & Math.Round((Now.Ticks - curTime) / 10000000, 3) & "秒！")
                Else
                    CAD_MSG(vbCrLf & "图元最小外接圆计算失败！")
                End If
                ' Commit is reached only when no AutoCAD exception escapes; on an exception the
                ' Using block disposes the transaction without committing it.
                myT.Commit()
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message, vbOKOnly, "提示")

        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the entity type and returns the enclosing radius; when AddEnt is True, a
    ''' circle with that center and radius is also added. The result stays at its default 0 for any
    ''' type not tested here, and for an ellipse whose span is neither 0 nor at least 270°.
    ''' </summary>
    Public Function Entity_MinR(Ent As Entity, Optional AddEnt As Boolean = False) As Double
        'AddEnt如果是True则插入到图面，用于验证
        If TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.Circle Then
            Dim TempCir As Circle = Ent
            If AddEnt = True Then AddCircleToModelspace(TempCir.Center, TempCir.Radius)
            Entity_MinR = TempCir.Radius
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.Ellipse Then
            Dim Tempell As Ellipse = Ent
            ' Ellipse span, in the same degree units as the 270 test, wrapped into 0..360. A start
            ' of 300 and an end of 30 give 30 − 300 = −270, plus 360 = 90.
            Dim TotalAngle As Double = GetRealAngle(Tempell.Center, Tempell.EndPoint) - GetRealAngle(Tempell.Center, Tempell.StartPoint)
            If TotalAngle < 0 Then TotalAngle += 360
            If TotalAngle >= 270# Then
                If (AddEnt = True) Then AddCircleToModelspace(Tempell.Center, Tempell.MajorRadius)
                Entity_MinR = Tempell.MajorRadius
            ElseIf TotalAngle = 0 Then
                If (AddEnt = True) Then AddCircleToModelspace(Tempell.Center, Tempell.MajorRadius)
                Entity_MinR = Tempell.MajorRadius
            End If
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.Line Then
            Dim TempLine As Line = Ent
            ' For a line the segment itself is the diameter: endpoints (0,0) and (6,8) give a
            ' circle at (3,4) with radius 5.
            If AddEnt = True Then AddCircleToModelspace(GetCenter(TempLine.StartPoint, TempLine.EndPoint), GetDistance(TempLine.StartPoint, TempLine.EndPoint) / 2)
            Entity_MinR = GetDistance(TempLine.StartPoint, TempLine.EndPoint) / 2
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.Arc Then
            Dim TempArc As Arc = Ent
            ' An arc of 180° or more contains two opposite points of its own circle, so that
            ' circle is the smallest one. A shorter arc lies inside the circle that has its chord
            ' as diameter: a 90° arc of radius 10 has a chord of about 14.14, giving a radius of
            ' about 7.07.
            If TempArc.TotalAngle * 180 / Math.PI >= 180# Then
                If AddEnt = True Then AddCircleToModelspace(TempArc.Center, TempArc.Radius)
                Entity_MinR = TempArc.Radius
            Else
                If AddEnt = True Then AddCircleToModelspace(GetCenter(TempArc.StartPoint, TempArc.EndPoint), GetDistance(TempArc.StartPoint, TempArc.EndPoint) / 2)
                Entity_MinR = GetDistance(TempArc.StartPoint, TempArc.EndPoint) / 2
            End If
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.Polyline Then
            Dim Center As Autodesk.AutoCAD.Geometry.Point3d
            ' Center is filled in by PolylineMinR through its ByRef parameter before the circle is
            ' drawn.
            Entity_MinR = PolylineMinR(Ent, Center)
            If AddEnt = True Then AddCircleToModelspace(Center, Entity_MinR)
        ElseIf TypeOf Ent Is Autodesk.AutoCAD.DatabaseServices.Region Then
            Dim Center As Autodesk.AutoCAD.Geometry.Point3d
            Entity_MinR = RegionMinR(Ent, Center, AddEnt)
            ' RegionMinR draws nothing itself; the circle is added here from the center it hands
            ' back.
            If AddEnt = True Then AddCircleToModelspace(Center, Entity_MinR)
        End If


    End Function

    ''' <summary>
    ''' Explodes the region and picks a strategy from the pieces. One circle or ellipse is measured
    ''' directly, several circles give the largest one, and a mix of lines, arcs and circles goes
    ''' through OriginalData, with the circles checked afterwards. Any other mix of several pieces,
    ''' such as one containing an ellipse, leaves the result at 0 and Center untouched.
    ''' </summary>
    Private Function RegionMinR(Ent As Region, ByRef Center As Autodesk.AutoCAD.Geometry.Point3d, Optional AddEnt As Boolean = False) As Double
        '包含圆则判断
        '首先打散
        Using Dbc As New DBObjectCollection
            Ent.Explode(Dbc)
            If Dbc.Count = 1 Then
                '如果炸开的只有一个实体
                If TypeOf Dbc(0) Is Circle Or TypeOf Dbc(0) Is Ellipse Then
                    ' Called without AddEnt, so nothing is drawn here; for an ellipse the same
                    ' span rules as in Entity_MinR apply.
                    RegionMinR = Entity_MinR(Dbc(0))
                    If TypeOf Dbc(0) Is Circle Then Center = CType(Dbc(0), Circle).Center Else Center = CType(Dbc(0), Ellipse).Center
                End If
            ElseIf Dbc.Count > 1 Then
                ' Both flags start True and are cleared in one pass: IsAllCircle by any non-circle
                ' piece, and IsCurve by any piece that is not a line, arc or circle.
                Dim IsAllCircle As Boolean = True
                Dim IsCurve As Boolean = True
                For i As Integer = 0 To Dbc.Count - 1
                    If TypeOf Dbc(i) Is Circle = False Then IsAllCircle = False
                    If TypeOf Dbc(i) Is Line Or TypeOf Dbc(i) Is Arc Or TypeOf Dbc(i) Is Circle Then
                        '这里是曲线判断，不包括椭圆
                        Continue For
                    Else
                        IsCurve = False
                    End If
                Next
                If IsAllCircle = True Then
                    Dim CirR As Double
                    Dim index As Integer
                    For i As Integer = 0 To Dbc.Count - 1
                        Dim tempCir As Circle = Dbc(i)
                        ' CirR starts at 0, so the first circle with a positive radius is taken;
                        ' later circles replace it only when strictly larger.
                        If tempCir.Radius > CirR Then
                            CirR = tempCir.Radius
                            index = i
                        End If
                    Next
                    RegionMinR = Entity_MinR(Dbc(index))
                    Center = CType(Dbc(index), Circle).Center
                ElseIf IsCurve = True Then
                    '只有直线和圆弧整体的算法
                    Dim ArcLineEntTemp(0) As CADEnt
                    Dim ArrayNum As Integer
                    Dim Points(0) As Autodesk.AutoCAD.Geometry.Point3d
                    Dim indexArc As Integer
                    Dim CircleAry(0) As Circle
                    Dim indexCircle As Integer
                    For i As Integer = 0 To Dbc.Count - 1
                        If TypeOf Dbc(i) Is Line Then
                            ' Each exploded piece is disposed once its coordinates have been
                            ' copied out.
                            Using TempLine As Line = Dbc(i)
                                ' Each line or arc adds its two endpoints, so Points grows by two
                                ' each time: the first piece fills indexes 0 and 1, the second 2
                                ' and 3. Endpoints shared by neighbouring pieces are therefore
                                ' added more than once.
                                ReDim Preserve Points(ArrayNum + 1)
                                Points(ArrayNum) = TempLine.StartPoint
                                Points(ArrayNum + 1) = TempLine.EndPoint
                                ArrayNum += 2
                                ReDim Preserve ArcLineEntTemp(indexArc)
                            End Using
                        ElseIf TypeOf Dbc(i) Is Arc Then
                            Using TempArc As Arc = Dbc(i)
                                ReDim Preserve Points(ArrayNum + 1)
                                Points(ArrayNum) = TempArc.StartPoint
                                Points(ArrayNum + 1) = TempArc.EndPoint
                                ArrayNum += 2
                                ReDim Preserve ArcLineEntTemp(indexArc)
                                ' AutoCAD gives arc angles in radians; they are stored in degrees,
                                ' the unit every later comparison uses.
                                ArcLineEntTemp(indexArc).Name = "ARC"
                                ArcLineEntTemp(indexArc).Spt = TempArc.StartPoint
                                ArcLineEntTemp(indexArc).Ept = TempArc.EndPoint
                                ArcLineEntTemp(indexArc).R = TempArc.Radius
                                ArcLineEntTemp(indexArc).Center = TempArc.Center
                                ArcLineEntTemp(indexArc).TotalAngle = TempArc.TotalAngle * 180 / Math.PI
                                ArcLineEntTemp(indexArc).Sangle = TempArc.StartAngle * 180 / Math.PI
                                ArcLineEntTemp(indexArc).Eangle = TempArc.EndAngle * 180 / Math.PI
                                indexArc += 1
                            End Using
                        ElseIf TypeOf Dbc(i) Is Circle Then
                            ' Full circles have no endpoints and become no record; they are
                            ' compared against the pipeline result after it finishes.
                            ReDim Preserve CircleAry(indexCircle)
                            Dim TempCir As Circle = Dbc(i)
                            CircleAry(indexCircle) = TempCir
                            indexCircle += 1
                        End If
                    Next
                    ' The region's extents feed the bounding-box estimates in OriginalData.
                    Dim MinPt As Autodesk.AutoCAD.Geometry.Point3d = Ent.GeometricExtents.MinPoint
                    Dim MaxPt As Autodesk.AutoCAD.Geometry.Point3d = Ent.GeometricExtents.MaxPoint
                    RegionMinR = OriginalData(Points, ArcLineEntTemp, MinPt, MaxPt, Center)
                    ' With no circles among the pieces, the pipeline result stands. Otherwise any
                    ' circle larger than it takes over both radius and center.
                    If indexCircle < 1 Then Return RegionMinR
                    For i As Integer = 0 To CircleAry.Length - 1
                        If CircleAry(i).Radius > RegionMinR Then
                            RegionMinR = CircleAry(i).Radius
                            Center = CircleAry(i).Center
                        End If
                    Next
                End If

            End If
        End Using

    End Function

    ''' <summary>
    ''' Copies the vertices, flattened to Z = 0, and the segment bulges, then hands both to
    ''' CreatCADEnt and OriginalData. A closed polyline has one bulge per vertex, the last one
    ''' closing back to vertex 0; an open one has one fewer, so 4 vertices give 3 bulges.
    ''' </summary>
    Private Function PolylineMinR(Ent As Entity, ByRef Center As Autodesk.AutoCAD.Geometry.Point3d) As Double
        Dim TempPoly As Polyline = Ent
        Dim Points(TempPoly.NumberOfVertices - 1) As Autodesk.AutoCAD.Geometry.Point3d
        Dim Angles() As Double
        If TempPoly.Closed = True Then
            ReDim Angles(TempPoly.NumberOfVertices - 1)
        Else
            ReDim Angles(TempPoly.NumberOfVertices - 2)
        End If
        Dim ArcLineEntTemp() As CADEnt
        For i As Integer = 0 To Points.Length - 1
            Dim Pt As Autodesk.AutoCAD.Geometry.Point3d = TempPoly.GetPoint3dAt(i)
            ' A non-zero Z converts to True, and the point is moved to Z = 0 so all later
            ' distances are planar.
            If Pt.Z Then
                Points(i) = New Autodesk.AutoCAD.Geometry.Point3d(Pt.X, Pt.Y, 0)
            Else
                Points(i) = Pt
            End If
        Next
        For i As Integer = 0 To Angles.Length - 1
            Angles(i) = TempPoly.GetBulgeAt(i)
        Next
        Dim MinPt As Autodesk.AutoCAD.Geometry.Point3d = TempPoly.GeometricExtents.MinPoint
        Dim MaxPt As Autodesk.AutoCAD.Geometry.Point3d = TempPoly.GeometricExtents.MaxPoint
        ' Curved segments become arc records; straight ones keep an empty Name.
        ArcLineEntTemp = CreatCADEnt(Points, Angles, TempPoly.Closed)
        PolylineMinR = OriginalData(Points, ArcLineEntTemp, MinPt, MaxPt, Center)


    End Function

    ''' <summary>
    ''' Seeds the search from the bounding box: PtCen is its center, OriginalR half its shorter side
    ''' and NewR half its longer side, since both inner branches set NewR the same way. A 10 × 4 box
    ''' gives OriginalR 2 and NewR 5. A starting pair is found on the more filtered set, and
    ''' MinRCircle then refines it against the less filtered one.
    ''' </summary>
    Private Function OriginalData(Points() As Autodesk.AutoCAD.Geometry.Point3d, CadEnt() As CADEnt, MinPt As Autodesk.AutoCAD.Geometry.Point3d, MaxPt As Autodesk.AutoCAD.Geometry.Point3d, ByRef Center As Autodesk.AutoCAD.Geometry.Point3d) As Double
        Dim PtCen As Autodesk.AutoCAD.Geometry.Point3d = GetCenter(MinPt, MaxPt)
        Dim ValueX = Math.Abs(MaxPt.X - MinPt.X)
        Dim ValueY = Math.Abs(MaxPt.Y - MinPt.Y)
        Dim OriginalR, NewR As Double
        If ValueX > ValueY Then
            OriginalR = ValueY / 2
            If ValueX > 2 * ValueY Then
                NewR = ValueX / 2
            Else
                NewR = ValueX / 2
            End If

        Else
            OriginalR = ValueX / 2
            If ValueY > 2 * ValueX Then
                NewR = ValueY / 2
            Else
                NewR = ValueY / 2
            End If
        End If
        ' Keeps only points farther than OriginalR from the box center. For a 10 × 4 box centered
        ' at (5,2), the point (5,3) lies at distance 1 and is dropped.
        Points = CreatPoints(Points, PtCen, OriginalR)  'PtCen 中心  OriginalR 初步半径
        ' UBound above 50 means at least 52 points; OutPoits then keeps only points on the outer
        ' hull.
        If UBound(Points) > 50 Then Points = OutPoits(Points, MinPt, MaxPt)   '如果点数大于50个，先筛选出有最外边的点，提高效率
        CadEnt = PointsCreatCadEnt(Points, CadEnt)
        ' CreatNewCadEnt filters only when there are more than 11 records. The NewR pass keeps
        ' just the records reaching past half the longer side, a smaller set used for the starting
        ' pair, while the final check uses NewCadEnt.
        Dim NewCadEnt = CreatNewCadEnt(CadEnt, PtCen, OriginalR)
        Dim NewCadEnt2 = CreatNewCadEnt(NewCadEnt, PtCen, NewR)
        Dim MaxDis As CADEntMinR = CadEntMaxDis(NewCadEnt2)
        OriginalData = MinRCircle(NewCadEnt, MaxDis, Center)
    End Function
    ''' <summary>
    ''' Finds the widest candidate. First, every arc of 180° or more offers its own circle; then
    ''' each pair of records offers half the distance between their far points, and the largest
    ''' wins. A pair is skipped when (center distance + radii) / 2, an upper bound on that
    ''' half-distance, does not exceed the current best. If nothing qualifies, an empty CADEntMinR
    ''' is returned.
    ''' </summary>
    Private Function CadEntMaxDis(NewEnt() As CADEnt) As CADEntMinR
        Dim D As Double
        Dim MaxR As Double
        Dim MinR, MinR2 As CADEntMinR
        Dim Center As Autodesk.AutoCAD.Geometry.Point3d
        For i As Integer = 0 To NewEnt.Length - 1
            If NewEnt(i).Name = "ARC" Then
                If NewEnt(i).TotalAngle >= 180 Then
                    D = NewEnt(i).R
                    If D > MaxR Then
                        MaxR = D
                        MinR = ArcCadEntMinR(NewEnt(i))
                    End If
                End If
            End If
        Next
        '下面象棋最小外接圆那个函数，将Point当作实体
        For i As Integer = 0 To NewEnt.Length - 2
            For j As Integer = i + 1 To NewEnt.Length - 1
                If NewEnt(i).Name = "POINT" Then
                    If NewEnt(j).Name = "POINT" Then
                        ' Two points give the circle that has them as its diameter.
                        D = GetDistance(NewEnt(i).Center, NewEnt(j).Center) / 2
                        If D > MaxR Then
                            MaxR = D
                            MinR.R = D
                            MinR.Center = GetCenter(NewEnt(i).Center, NewEnt(j).Center)
                            MinR.Spt = NewEnt(i).Center
                            MinR.Ept = NewEnt(j).Center
                        End If
                    ElseIf NewEnt(j).Name = "ARC" Then
                        ' For a point and an arc, LineIntersectArcPt gives a point on the arc's
                        ' circle at the angle formed by the point and the arc center, and only
                        ' when that angle lies within the arc's span. Half its distance from the
                        ' point is the candidate radius.
                        If (GetDistance(NewEnt(i).Center, NewEnt(j).Center) + NewEnt(j).R) / 2 > MaxR Then
                            If LineIntersectArcPt(NewEnt(i).Center, NewEnt(j), Center) = True Then
                                D = GetDistance(NewEnt(i).Center, Center) / 2
                                If D > MaxR Then
                                    MaxR = D
                                    MinR.R = D
                                    MinR.Spt = NewEnt(i).Center
                                    MinR.Ept = Center
                                    MinR.Center = GetCenter(NewEnt(i).Center, Center)
                                End If
                            End If
                        End If
                    End If
                ElseIf NewEnt(i).Name = "ARC" Then
                    If NewEnt(j).Name = "ARC" Then
                        If (GetDistance(NewEnt(i).Center, NewEnt(j).Center) + NewEnt(i).R + NewEnt(j).R) / 2 > MaxR Then
                            ' ArcIntersectArc looks up, on each arc, the point at the angle seen
                            ' from the other arc's center. It accepts the pair only when both
                            ' points lie within the arc spans, and half their distance is the
                            ' candidate radius.
                            If ArcIntersectArc(NewEnt(i), NewEnt(j), MinR2) = True Then
                                D = MinR2.R
                                If D > MaxR Then
                                    MaxR = D
                                    MinR = MinR2
                                End If
                            End If
                        End If
                    ElseIf NewEnt(j).Name = "POINT" Then
                        If (GetDistance(NewEnt(j).Center, NewEnt(i).Center) + NewEnt(i).R) / 2 > MaxR Then
                            If LineIntersectArcPt(NewEnt(j).Center, NewEnt(i), Center) = True Then
                                D = GetDistance(NewEnt(j).Center, Center) / 2
                                If D > MaxR Then
                                    MaxR = D
                                    MinR.R = D
                                    MinR.Spt = NewEnt(j).Center
                                    MinR.Ept = Center
                                    MinR.Center = GetCenter(NewEnt(j).Center, Center)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        CadEntMaxDis = MinR
    End Function
    ''' <summary>
    ''' Starts from the pair circle and checks it with CircleExist. If something sticks out, the
    ''' farthest outlier becomes Pt3 and the circle through Pt1, Pt2 and Pt3 is built. While points
    ''' still stick out, whichever of the three lies nearest the new outlier is swapped for it and
    ''' the circle rebuilt, up to 12 swaps in all. The last radius and center are returned whether
    ''' or not the final check passed.
    ''' </summary>
    Private Function MinRCircle(NewEnt() As CADEnt, EntR As CADEntMinR, ByRef Center As Autodesk.AutoCAD.Geometry.Point3d) As Double
        Dim Pt1 As Autodesk.AutoCAD.Geometry.Point3d = EntR.Spt
        Dim Pt2 As Autodesk.AutoCAD.Geometry.Point3d = EntR.Ept
        Center = EntR.Center
        Dim Pt3, Pt4 As Autodesk.AutoCAD.Geometry.Point3d
        Dim R As Double = EntR.R

        If CircleExist(NewEnt, Center, R, Pt3) = False Then
            New_Circle_Parameter(Pt1, Pt2, Pt3, Center, R)
            If CircleExist(NewEnt, Center, R, Pt4) = False Then
                ChangePt(Pt1, Pt2, Pt3, Pt4)
                New_Circle_Parameter(Pt1, Pt2, Pt3, Center, R)
                Dim j As Integer
                Dim IsCircleExist As Boolean = CircleExist(NewEnt, Center, R, Pt4)
                Do While j <= 10
                    If IsCircleExist = True Then Exit Do
                    ChangePt(Pt1, Pt2, Pt3, Pt4)
                    New_Circle_Parameter(Pt1, Pt2, Pt3, Center, R)
                    IsCircleExist = CircleExist(NewEnt, Center, R, Pt4)
                    j += 1
                Loop
            End If
        End If
        MinRCircle = R
    End Function

    ''' <summary>
    ''' Collinear points take their longest pairwise distance as the diameter; otherwise a
    ''' CircularArc3d through all three supplies the circle. Points (0,0), (2,0) and (5,0) give
    ''' distances 2, 3 and 5, so the center is (2.5,0) and R is 2.5. When two distances tie for the
    ''' largest, no branch runs and PtCen and R keep their incoming values.
    ''' </summary>
    Private Sub New_Circle_Parameter(Pt1 As Autodesk.AutoCAD.Geometry.Point3d, pt2 As Autodesk.AutoCAD.Geometry.Point3d, Pt3 As Autodesk.AutoCAD.Geometry.Point3d, ByRef PtCen As Autodesk.AutoCAD.Geometry.Point3d, ByRef R As Double)
        '求第一个、第二个、第三个点组成圆的圆心和半径
        If IsOnOneLine(Pt1, pt2, Pt3) = True Then
            Dim D1 As Double = GetDistance(Pt1, pt2)
            Dim D2 As Double = GetDistance(pt2, Pt3)
            Dim D3 As Double = GetDistance(Pt3, Pt1)
            If D1 > D2 And D1 > D3 Then
                PtCen = GetCenter(Pt1, pt2)
                R = D1 / 2
            ElseIf D2 > D1 And D2 > D3 Then
                PtCen = GetCenter(pt2, Pt3)
                R = D2 / 2
            ElseIf D3 > D1 And D3 > D2 Then
                PtCen = GetCenter(Pt3, Pt1)
                R = D3 / 2
            End If
        Else
            Using TempArc As Autodesk.AutoCAD.Geometry.CircularArc3d = New Autodesk.AutoCAD.Geometry.CircularArc3d(Pt1, pt2, Pt3)
                PtCen = TempArc.Center
                R = TempArc.Radius
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Sorts the three distances to Pt4 in ascending order while lc follows their original indexes,
    ''' so lc(1) names the nearest point; index 0 of both arrays is unused. Distances 5, 2 and 7
    ''' leave lc(1) = 2, so Pt2 is replaced by Pt4 flattened to Z = 0.
    ''' </summary>
    Private Sub ChangePt(ByRef Pt1 As Autodesk.AutoCAD.Geometry.Point3d, ByRef Pt2 As Autodesk.AutoCAD.Geometry.Point3d, ByRef Pt3 As Autodesk.AutoCAD.Geometry.Point3d, ByRef Pt4 As Autodesk.AutoCAD.Geometry.Point3d)
        '目的：找到距离Pt4最近的点，并将其替换为Pt4
        'Pt1、Pt2、Pt3、Pt4 两两不重合
        Dim D(3) As Double
        Dim lc(3) As Integer
        D(1) = GetDistance(Pt1, Pt4)
        D(2) = GetDistance(Pt2, Pt4)
        D(3) = GetDistance(Pt3, Pt4)
        lc(1) = 1
        lc(2) = 2
        lc(3) = 3
        '排序
        For i As Integer = 1 To 2
            For j As Integer = i + 1 To 3
                If D(i) > D(j) Then
                    Dim Temp As Double = D(i)
                    Dim TempLc As Integer = lc(i)
                    D(i) = D(j)
                    lc(i) = lc(j)
                    D(j) = Temp
                    lc(j) = TempLc
                End If
            Next
        Next
        If lc(1) = 1 Then
            Pt1 = New Autodesk.AutoCAD.Geometry.Point3d(Pt4.X, Pt4.Y, 0)
        ElseIf lc(1) = 2 Then
            Pt2 = New Autodesk.AutoCAD.Geometry.Point3d(Pt4.X, Pt4.Y, 0)
        ElseIf lc(1) = 3 Then
            Pt3 = New Autodesk.AutoCAD.Geometry.Point3d(Pt4.X, Pt4.Y, 0)
        End If

    End Sub

    ''' <summary>
    ''' Returns True when every record lies within R of Center. Otherwise it returns False, with Pt
    ''' set to the record point farthest beyond R: MaxR starts at R and rises with each worse point,
    ''' so only the farthest one is kept. Points at exactly distance R count as inside.
    ''' </summary>
    Private Function CircleExist(Ent() As CADEnt, Center As Autodesk.AutoCAD.Geometry.Point3d, R As Double, ByRef Pt As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        CircleExist = True
        Dim MaxR As Double = R
        Dim D As Double
        Dim InPt As Autodesk.AutoCAD.Geometry.Point3d
        For i As Integer = 0 To Ent.Length - 1
            If Ent(i).Name = "ARC" Then
                '思路是只要实体的中心距离Center的距离大于Center距离该实体的最大距离，就循环，意思是实体不可能在这个圆里面
                If GetDistance(Center, Ent(i).Center) + Ent(i).R > MaxR Then
                    If LineIntersectArcPt(Center, Ent(i), InPt) = True Then
                        'InPt圆弧中心和实体的交点
                        'D为圆弧中心与实体的距离
                        D = GetDistance(Center, InPt)
                        If D > MaxR Then
                            CircleExist = False
                            MaxR = D
                            Pt = InPt
                        End If
                    End If
                End If
            ElseIf Ent(i).Name = "POINT" Then
                D = GetDistance(Ent(i).Center, Center)
                If D > MaxR Then
                    CircleExist = False
                    MaxR = D
                    Pt = Ent(i).Center
                End If
            End If
        Next

    End Function


    ''' <summary>
    ''' Both lookups must succeed. The two points found become Spt and Ept, and their midpoint
    ''' becomes the center. MinR is left unchanged when either lookup fails.
    ''' </summary>
    Private Function ArcIntersectArc(Ent1 As CADEnt, Ent2 As CADEnt, ByRef MinR As CADEntMinR) As Boolean
        'Ent1或Ent2可以为 点
        Dim Pt1 As Autodesk.AutoCAD.Geometry.Point3d
        Dim Pt2 As Autodesk.AutoCAD.Geometry.Point3d
        If LineIntersectArcPt(Ent1.Center, Ent2, Pt1) = True Then
            If LineIntersectArcPt(Ent2.Center, Ent1, Pt2) = True Then
                MinR.Spt = Pt1
                MinR.Ept = Pt2
                MinR.Center = GetCenter(Pt1, Pt2)
                MinR.R = GetDistance(Pt1, Pt2) / 2
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Pairs the arc's start point with the point 180° from it on the same circle, giving a
    ''' diameter of the arc's own circle; both branches compute the same point.
    ''' </summary>
    Private Function ArcCadEntMinR(Ent As CADEnt) As CADEntMinR
        ArcCadEntMinR.Spt = Ent.Spt
        ArcCadEntMinR.R = Ent.R
        ArcCadEntMinR.Center = Ent.Center
        If Ent.Eangle > Ent.Sangle Then
            ArcCadEntMinR.Ept = New Autodesk.AutoCAD.Geometry.Point3d(Ent.Center.X + Ent.R * Math.Cos((Ent.Sangle + 180) * Math.PI / 180), Ent.Center.Y + Ent.R * Math.Sin((Ent.Sangle + 180) * Math.PI / 180), 0)
        Else
            ArcCadEntMinR.Ept = New Autodesk.AutoCAD.Geometry.Point3d(Ent.Center.X + Ent.R * Math.Cos((Ent.Sangle + 180) * Math.PI / 180), Ent.Center.Y + Ent.R * Math.Sin((Ent.Sangle + 180) * Math.PI / 180), 0)
        End If

    End Function

    ''' <summary>
    ''' Takes the angle n that GetRealAngle gives for Pt and the arc center, and places InPt on the
    ''' arc's circle at that angle. It returns True only when n lies within the arc's span. When
    ''' Eangle is not above Sangle the span wraps through 0°: with Sangle 300 and Eangle 60, n = 10
    ''' is accepted and n = 180 rejected. On False, InPt is left as it was passed in.
    ''' </summary>
    Private Function LineIntersectArcPt(Pt As Autodesk.AutoCAD.Geometry.Point3d, Ent As CADEnt, ByRef InPt As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        '经过圆心的线段与实体的交点
        Dim n As Double = GetRealAngle(Pt, Ent.Center)
        If Ent.Eangle > Ent.Sangle Then
            If n >= Ent.Sangle And n <= Ent.Eangle Then
                InPt = New Autodesk.AutoCAD.Geometry.Point3d(Ent.Center.X + Ent.R * Math.Cos((n) * Math.PI / 180), Ent.Center.Y + Ent.R * Math.Sin((n) * Math.PI / 180), 0)
                Return True
            End If
        Else
            If n >= Ent.Sangle Or n <= Ent.Eangle Then
                InPt = New Autodesk.AutoCAD.Geometry.Point3d(Ent.Center.X + Ent.R * Math.Cos((n) * Math.PI / 180), Ent.Center.Y + Ent.R * Math.Sin((n) * Math.PI / 180), 0)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the points farther than R from Center, in their original order. If none qualify, the
    ''' array still has one element, a default Point3d.
    ''' </summary>
    Private Function CreatPoints(Points() As Autodesk.AutoCAD.Geometry.Point3d, Center As Autodesk.AutoCAD.Geometry.Point3d, R As Double) As Autodesk.AutoCAD.Geometry.Point3d()
        ReDim CreatPoints(0)
        Dim Index As Integer
        For i As Integer = 0 To Points.Length - 1
            If GetDistance(Points(i), Center) > R Then
                ReDim Preserve CreatPoints(Index)
                CreatPoints.SetValue(Points(i), Index)
                Index += 1
            End If
        Next
        Return CreatPoints
    End Function
    ''' <summary>
    ''' With more than 11 records (UBound above 10), keeps points farther than R − 0.01 from Center.
    ''' It also keeps arcs whose circle reaches past that distance, meaning a center distance above
    ''' R − arc radius − 0.01; records with an empty Name are dropped. Smaller arrays are copied
    ''' unchanged, empty records included.
    ''' </summary>
    Private Function CreatNewCadEnt(CadEnt() As CADEnt, Center As Autodesk.AutoCAD.Geometry.Point3d, R As Double) As CADEnt()
        Dim Index As Integer
        Dim NewCadEnt() As CADEnt
        ReDim NewCadEnt(0)
        If UBound(CadEnt) > 10 Then
            '情况1，如果实体个数大于10个，则筛选一下
            For i As Integer = 0 To UBound(CadEnt)
                If CadEnt(i).Name = "POINT" Then
                    If GetDistance(CadEnt(i).Center, Center) > R - 0.01 Then
                        ReDim Preserve NewCadEnt(Index)
                        NewCadEnt(Index) = CadEnt(i)
                        Index += 1
                    End If
                ElseIf CadEnt(i).Name = "ARC" Then
                    If GetDistance(CadEnt(i).Center, Center) > R - CadEnt(i).R - 0.01 Then
                        ReDim Preserve NewCadEnt(Index)
                        NewCadEnt(Index) = CadEnt(i)
                        Index += 1
                    End If
                End If
            Next
        Else
            For i = 0 To UBound(CadEnt)
                ReDim Preserve NewCadEnt(Index)
                NewCadEnt(Index) = CadEnt(i)
                Index += 1
            Next
        End If
        Return NewCadEnt
    End Function


    ''' <summary>
    ''' Appends one POINT record per point after the existing records. A single record with an empty
    ''' Name is a placeholder and is overwritten: i becomes −1, so the first point lands at index 0.
    ''' Three arc records and four points give indexes 3 to 6.
    ''' </summary>
    Private Function PointsCreatCadEnt(Points() As Autodesk.AutoCAD.Geometry.Point3d, Ent() As CADEnt) As CADEnt()
        Dim i As Integer = UBound(Ent)
        If i = 0 Then
            If Ent(0).Name = "" Then i = -1
        End If
        For j As Integer = 0 To UBound(Points)
            i += 1
            ReDim Preserve Ent(i)
            Ent(i).Name = "POINT"
            Ent(i).Center = Points(j)
        Next
        Return Ent
    End Function

    ''' <summary>
    ''' Reduces a point set to its outer hull. Pt1 to Pt4 sit at the midpoints of the left, top,
    ''' right and bottom box sides, pulled 0.1 inward, forming a diamond taken clockwise, so the
    ''' left side of each edge faces outward. Points inside the diamond are dropped. Each outer
    ''' point goes to the first edge it lies left of, and Find_Out_Points keeps the hull points of
    ''' each group.
    ''' </summary>
    Private Function OutPoits(Points() As Autodesk.AutoCAD.Geometry.Point3d, MinPt As Autodesk.AutoCAD.Geometry.Point3d, MaxPt As Autodesk.AutoCAD.Geometry.Point3d) As Autodesk.AutoCAD.Geometry.Point3d()
        Dim Center As Autodesk.AutoCAD.Geometry.Point3d = GetCenter(MinPt, MaxPt)
        Dim Pt1 As New Autodesk.AutoCAD.Geometry.Point3d(MinPt.X + 0.1, Center.Y, 0)
        Dim Pt2 As New Autodesk.AutoCAD.Geometry.Point3d(Center.X, MaxPt.Y - 0.1, 0)
        Dim Pt3 As New Autodesk.AutoCAD.Geometry.Point3d(MaxPt.X - 0.1, Center.Y, 0)
        Dim Pt4 As New Autodesk.AutoCAD.Geometry.Point3d(Center.X, MinPt.Y + 0.1, 0)
        Dim TsArray() As Autodesk.AutoCAD.Geometry.Point3d
        Dim index As Integer
        Using Ord1 As New Autodesk.AutoCAD.Geometry.Point3dCollection
            Using Ord2 As New Autodesk.AutoCAD.Geometry.Point3dCollection
                Using Ord3 As New Autodesk.AutoCAD.Geometry.Point3dCollection
                    Using Ord4 As New Autodesk.AutoCAD.Geometry.Point3dCollection
                        For i As Integer = 0 To UBound(Points)
                            If Point_Line_Left(Pt1, Pt2, Points(i)) = True Then
                                Ord1.Add(Points(i))
                            ElseIf Point_Line_Left(Pt2, Pt3, Points(i)) = True Then
                                Ord2.Add(Points(i))
                            ElseIf Point_Line_Left(Pt3, Pt4, Points(i)) = True Then
                                Ord3.Add(Points(i))
                            ElseIf Point_Line_Left(Pt4, Pt1, Points(i)) = True Then
                                Ord4.Add(Points(i))
                            End If
                        Next
                        Using PtCollection As New Autodesk.AutoCAD.Geometry.Point3dCollection
                            If Ord1.Count > 0 Then Find_Out_Points(Ord1, PtCollection, Pt1, Pt2)
                            If Ord2.Count > 0 Then Find_Out_Points(Ord2, PtCollection, Pt2, Pt3)
                            If Ord3.Count > 0 Then Find_Out_Points(Ord3, PtCollection, Pt3, Pt4)
                            If Ord4.Count > 0 Then Find_Out_Points(Ord4, PtCollection, Pt4, Pt1)
                            ' If every group is empty, PtCollection.Count is 0 and ReDim to −1
                            ' yields an empty array.
                            ReDim TsArray(PtCollection.Count - 1)
                            For Each pt As Autodesk.AutoCAD.Geometry.Point3d In PtCollection
                                TsArray(index) = pt
                                index += 1
                            Next
                        End Using
                    End Using
                End Using
            End Using
        End Using
        Return TsArray
    End Function
    ''' <summary>
    ''' Collects into Order2 the points of Order1 lying strictly left of the line Pt1→pt2. The call
    ''' rotates the arguments to (pt, Pt1, pt2), a cyclic change that keeps the sign of the
    ''' cross-product test. Returns whether any points were found.
    ''' </summary>
    Private Function Points_Line_Left(Order1 As Autodesk.AutoCAD.Geometry.Point3dCollection, ByRef Order2 As Autodesk.AutoCAD.Geometry.Point3dCollection, Pt1 As Autodesk.AutoCAD.Geometry.Point3d, pt2 As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        For Each pt As Autodesk.AutoCAD.Geometry.Point3d In Order1
            If Point_Line_Left(pt, Pt1, pt2) = True Then
                Order2.Add(pt)
            End If
        Next
        If Order2.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function Max_Point(Order1 As Autodesk.AutoCAD.Geometry.Point3dCollection, Pt1 As Autodesk.AutoCAD.Geometry.Point3d, pt2 As Autodesk.AutoCAD.Geometry.Point3d) As Autodesk.AutoCAD.Geometry.Point3d
        Dim d, MaxD As Double
        Dim pt As Autodesk.AutoCAD.Geometry.Point3d
        ' A single point is returned directly; with several, pt keeps its default Point3d unless
        ' some point scores above 0.
        If Order1.Count = 1 Then
            pt = Order1(0)
        Else
            For Each TempPt As Autodesk.AutoCAD.Geometry.Point3d In Order1
                ' This is the same left-side value. The largest one marks the point farthest from
                ' the line. Since MaxD starts at 0, only points on the left side are picked.
                d = (Pt1.Y - pt2.Y) * TempPt.X + (pt2.X - Pt1.X) * TempPt.Y + Pt1.X * pt2.Y - pt2.X * Pt1.Y
                If d > MaxD Then
                    MaxD = d
                    pt = TempPt
                End If
            Next
        End If
        Return pt

    End Function

    ''' <summary>
    ''' One quickhull step for one edge: the point farthest left of Pt1→pt2 is kept, then the points
    ''' left of Pt1→pt and left of pt→pt2 are handled recursively. Points inside the triangle Pt1,
    ''' pt, pt2 fall out, and a lone point is kept as it is.
    ''' </summary>
    Private Sub Find_Out_Points(Order1 As Autodesk.AutoCAD.Geometry.Point3dCollection, ByRef Order2 As Autodesk.AutoCAD.Geometry.Point3dCollection, Pt1 As Autodesk.AutoCAD.Geometry.Point3d, pt2 As Autodesk.AutoCAD.Geometry.Point3d)
        If Order1.Count = 1 Then
            Order2.Add(Order1(0))
        Else
            ' When no point lies more than 1e-6 to the left, all points are kept without
            ' recursion.
            If Point_OnLine(Order1, Pt1, pt2) = False Then
                Dim pt As Autodesk.AutoCAD.Geometry.Point3d = Max_Point(Order1, Pt1, pt2)
                Order2.Add(pt)
                Using Order3 As New Autodesk.AutoCAD.Geometry.Point3dCollection
                    If Points_Line_Left(Order1, Order3, Pt1, pt) = True Then
                        Find_Out_Points(Order3, Order2, Pt1, pt)
                    End If
                End Using
                Using Order4 As New Autodesk.AutoCAD.Geometry.Point3dCollection
                    If Points_Line_Left(Order1, Order4, pt, pt2) = True Then
                        Find_Out_Points(Order4, Order2, pt, pt2)
                    End If
                End Using
            Else
                For Each pt As Autodesk.AutoCAD.Geometry.Point3d In Order1
                    Order2.Add(pt)
                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Returns False as soon as a non-collinear point gives a left-side value above 1e-6; points on
    ''' the line or to its right leave the result True.
    ''' </summary>
    Private Function Point_OnLine(Order As Autodesk.AutoCAD.Geometry.Point3dCollection, Pt1 As Autodesk.AutoCAD.Geometry.Point3d, pt2 As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        Dim D As Double
        Point_OnLine = True
        For Each pt As Autodesk.AutoCAD.Geometry.Point3d In Order
            If IsOnOneLine(pt, Pt1, pt2) = False Then
                D = (Pt1.Y - pt2.Y) * pt.X + (pt2.X - Pt1.X) * pt.Y + Pt1.X * pt2.Y - pt2.X * Pt1.Y
                If D > 0.000001 Then
                    Return False
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' Uses the cross product of Pt1→pt2 with Pt1→pt, where a value above 1e-6 means pt lies left
    ''' of the line. For Pt1 (0,0), pt2 (1,0) and pt (0,1) the value is 1, so pt is on the left.
    ''' Points judged collinear by IsOnOneLineHight return False first.
    ''' </summary>
    Private Function Point_Line_Left(Pt1 As Autodesk.AutoCAD.Geometry.Point3d, pt2 As Autodesk.AutoCAD.Geometry.Point3d, pt As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        If IsOnOneLineHight(pt, Pt1, pt2) = True Then
            Point_Line_Left = False
        Else
            If (Pt1.Y - pt2.Y) * pt.X + (pt2.X - Pt1.X) * pt.Y + Pt1.X * pt2.Y - pt2.X * Pt1.Y > 0.000001 Then
                Point_Line_Left = True
            Else
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' Turns each non-zero bulge into an arc record at the same index, while zero bulges leave an
    ''' empty record. Segment i runs from vertex i to vertex i + 1, or back to vertex 0 for the
    ''' closing segment of a closed polyline.
    ''' </summary>
    Private Function CreatCADEnt(points() As Autodesk.AutoCAD.Geometry.Point3d, Angle() As Double, Closed As Boolean) As CADEnt()
        Dim Ent(Angle.Length - 1) As CADEnt
        Dim SPT, EPT As Autodesk.AutoCAD.Geometry.Point3d
        For i As Integer = 0 To Angle.Length - 1
            If Angle(i) Then
                If i = Angle.Length - 1 Then
                    If Closed = True Then
                        SPT = points(i)
                        EPT = points(0)
                    Else
                        SPT = points(i)
                        EPT = points(i + 1)
                    End If
                Else
                    SPT = points(i)
                    EPT = points(i + 1)
                End If
                Dim chordLength As Double = GetDistance(SPT, EPT)
                ' A segment shorter than 1E-09 is skipped and keeps an empty Name, like a straight
                ' one.
                If chordLength < 1E-09 Then Continue For
                Dim Arcr, Arccr As Double
                Dim bu As Double = Angle(i)
                ' The bulge b is the tangent of a quarter of the included angle. Arcr = c(1 +
                ' b²)/(4b) is the signed radius, and Arccr = c(1 − b²)/(4b) is the signed distance
                ' from the chord midpoint to the center, along the chord's perpendicular. The
                ' chord (0,0)–(2,0) with b = 1 gives Arcr 1, Arccr 0 and center (1,0): a
                ' semicircle.
                Arcr = 0.25 * chordLength * (1 + bu ^ 2) / bu
                Arccr = 0.25 * chordLength * (1 - bu ^ 2) / bu
                Dim Center = New Autodesk.AutoCAD.Geometry.Point3d((SPT.X + EPT.X) / 2 + Arccr / chordLength * (SPT.Y - EPT.Y), (SPT.Y + EPT.Y) / 2 + Arccr / chordLength * (EPT.X - SPT.X), 0)
                Dim Sptrue As Double = GetRealAngle(Center, SPT)
                Dim Eptrue As Double = GetRealAngle(Center, EPT)
                Ent(i).Name = "ARC"
                Ent(i).Angle = Angle(i)
                Ent(i).Center = Center
                Ent(i).R = Math.Abs(Arcr)
                ' A negative bulge runs clockwise, so start and end are swapped to keep every
                ' record counterclockwise from Sangle to Eangle.
                If Angle(i) > 0 Then
                    Ent(i).Sangle = Sptrue
                    Ent(i).Eangle = Eptrue
                    Ent(i).Spt = SPT
                    Ent(i).Ept = EPT
                Else
                    Ent(i).Sangle = Eptrue
                    Ent(i).Eangle = Sptrue
                    Ent(i).Spt = EPT
                    Ent(i).Ept = SPT
                End If
                ' The included angle in degrees is 4·atan|b|, so b = 1 gives 180 and b = 0.5 gives
                ' about 106.26.
                Ent(i).TotalAngle = Math.Abs(4 * Math.Atan(Angle(i))) * 180 / Math.PI
            End If
        Next
        Return Ent
    End Function
    ''' <summary>
    ''' Gathers candidate outer points of a polyline or region. These are the vertices or the line
    ''' and arc endpoints, plus each arc's quadrant points at 0°, 90°, 180° and 270° that lie on its
    ''' span, reduced by OutPoits to the outer hull.
    ''' </summary>
    Public Function EntityOutPoints(ent As Entity) As List(Of Autodesk.AutoCAD.Geometry.Point3d)
        If TypeOf ent Is Ellipse Then
            Dim el As Ellipse = ent
            Dim PNewList As New List(Of Autodesk.AutoCAD.Geometry.Point3d)   '获取1,2,3,4 象现的四个点
        ElseIf TypeOf ent Is Polyline Then
            Dim pline As Polyline = ent
            Dim Jil As List(Of Autodesk.AutoCAD.Geometry.Point3d) = 通用材分类.PolyLineToPoints(pline)
            Dim PNewList As New List(Of Autodesk.AutoCAD.Geometry.Point3d)  '获取每道圆弧1,2,3,4（若有）象现的四个点
            Dim Gdjd As List(Of Double) = 通用材分类.PolyLineToAngle(pline)
            For i As Integer = 0 To Gdjd.Count - 1
                Dim bu As Double = Gdjd(i)
                If bu Then
                    Dim SPT, EPT As Autodesk.AutoCAD.Geometry.Point3d
                    If i = Gdjd.Count - 1 Then
                        If pline.Closed = True Then
                            SPT = Jil(i)
                            EPT = Jil(0)
                        Else
                            SPT = Jil(i)
                            EPT = Jil(i + 1)
                        End If
                    Else
                        SPT = Jil(i)
                        EPT = Jil(i + 1)
                    End If
                    Dim chordLength As Double = GetDistance(SPT, EPT)
                    If chordLength < 0.000001 Then Continue For
                    Dim Arcr, Arccr As Double
                    '计算出凸度后 sp1和sp2点求圆心的坐标 
                    Arcr = 0.25 * chordLength * (1 + bu ^ 2) / bu
                    Arccr = 0.25 * chordLength * (1 - bu ^ 2) / bu
                    ' Each curved segment's center and its counterclockwise start and end angles
                    ' come from the same bulge formulas as in CreatCADEnt.
                    Dim cp = New Autodesk.AutoCAD.Geometry.Point3d((SPT.X + EPT.X) / 2 + Arccr / chordLength * (SPT.Y - EPT.Y), (SPT.Y + EPT.Y) / 2 + Arccr / chordLength * (EPT.X - SPT.X), 0)
                    Dim Sptrue As Double = GetRealAngle(cp, SPT)
                    Dim Eptrue As Double = GetRealAngle(cp, EPT)
                    Dim Sangle As Double
                    Dim EAngle As Double
                    If bu > 0 Then
                        Sangle = Sptrue
                        EAngle = Eptrue
                    Else
                        Sangle = Eptrue
                        EAngle = Sptrue

                    End If
                    Dim Pointarray As List(Of Autodesk.AutoCAD.Geometry.Point3d) = ArcFourPoits(cp, Sangle, EAngle, Math.Abs(Arcr))
                    ' Union also drops repeated points, so a quadrant point shared by two arcs is
                    ' kept once.
                    PNewList = PNewList.Union(Pointarray).ToList()
                End If
            Next
            PNewList = PNewList.Union(Jil).ToList()
            ' MinPoint and MaxPoint give the box corners that OutPoits uses to build its diamond.
            Dim MinPt As Autodesk.AutoCAD.Geometry.Point3d = MinPoint(pline)
            Dim MaxPt As Autodesk.AutoCAD.Geometry.Point3d = MaxPoint(pline)
            Return OutPoits(PNewList.ToArray, MinPt, MaxPt).ToList
        ElseIf TypeOf ent Is Region Then
            '首先打散,实体轮廓点
            Using Dbc As New DBObjectCollection
                ent.Explode(Dbc)
                If Dbc.Count = 1 Then
                    '如果炸开的只有一个实体
                    If TypeOf Dbc(0) Is Circle Or TypeOf Dbc(0) Is Ellipse Then
                        Return EntityOutPoints(Dbc(0))
                    End If
                Else
                    Dim PNewList As New List(Of Autodesk.AutoCAD.Geometry.Point3d)
                    For Each oneent As Entity In Dbc
                        If TypeOf oneent Is Line Then
                            Dim TempLine As Line = oneent
                            PNewList.Add(TempLine.StartPoint) '加线段的两个点
                            PNewList.Add(TempLine.EndPoint)
                        ElseIf TypeOf oneent Is Arc Then
                            Dim Temparc As Arc = oneent
                            PNewList.Add(Temparc.StartPoint) '加圆弧的两个端点
                            PNewList.Add(Temparc.EndPoint)
                            ' Arc angles are converted to degrees, the unit ArcFourPoits compares
                            ' against.
                            PNewList = PNewList.Union(ArcFourPoits(Temparc.Center, Temparc.StartAngle * 180 / Math.PI, Temparc.EndAngle * 180 / Math.PI, Temparc.Radius)).ToList()
                        End If
                    Next
                    Return OutPoits(PNewList.ToArray, MinPoint(ent), MaxPoint(ent)).ToList
                End If
            End Using
        End If
    End Function
    ''' <summary>
    ''' Returns the points at 0°, 90°, 180° and 270° of the circle that lie on the counterclockwise
    ''' span from AngleStart to AngleEnd, in degrees. A span that does not wrap includes the 0°
    ''' point only when it ends at exactly 360. A wrapping span always passes 0°, and includes 90°
    ''' when it starts at or before 90 or ends at or after it. For example, 300 to 100 gives the 0°
    ''' and 90° points.
    ''' </summary>
    Private Function ArcFourPoits(Pc As Autodesk.AutoCAD.Geometry.Point3d, AngleStart As Double, AngleEnd As Double, ArcR As Double) As List(Of Autodesk.AutoCAD.Geometry.Point3d)
        Dim PNewList As New List(Of Autodesk.AutoCAD.Geometry.Point3d) '获取1,2,3,4 象现的四个点
        If AngleEnd > AngleStart Then
            If AngleStart <= 90 And AngleEnd >= 90 Then PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X, Pc.Y + ArcR, 0))
            If AngleStart <= 180 And AngleEnd >= 180 Then PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X - ArcR, Pc.Y, 0))
            If AngleStart <= 270 And AngleEnd >= 270 Then PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X, Pc.Y - ArcR, 0))
            If AngleEnd = 360 Then PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X + ArcR, Pc.Y, 0))
        Else
            PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X + ArcR, Pc.Y, 0))
            If AngleEnd >= 90 Or AngleStart <= 90 Then PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X, Pc.Y + ArcR, 0))
            If AngleEnd >= 180 Or AngleStart <= 180 Then PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X - ArcR, Pc.Y, 0))
            If AngleEnd >= 270 Or AngleStart <= 270 Then PNewList.Add(New Autodesk.AutoCAD.Geometry.Point3d(Pc.X, Pc.Y - ArcR, 0))
        End If
        Return PNewList
    End Function

End Class
