' The QW command cleans up a user selection by erasing points, zero-length entities and duplicated
' lines, arcs and circles, and by merging collinear lines and concentric arcs that overlap or meet
' end to end. DeleteRepeat sorts and flattens the selection, replaces near-circular ellipses,
' zooms to the selection, then calls SelectDelete repeatedly around each kept entity until a pass
' changes nothing. SelectDelete gathers lines, arcs and circles from a crossing window and passes
' them to DeleteLine and DeleteArc. These compare pairs, erasing the covered member through
' DeleteEnt or stretching one member through LineJoin or Angle2Arc and erasing the other. Counts
' flow back by reference into a summary message, the user's view is restored, and the user may
' then be asked about a polyline conversion.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Public Class 删除重复线

    ''' <summary>
    ''' Only AutoCAD runtime exceptions from DeleteRepeat are caught and shown in a message box;
    ''' exceptions of other types propagate out of the command.
    ''' </summary>
    <CommandMethod("QW")>
    Sub QW()
        Try
            DeleteRepeat()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub
    Private Sub DeleteRepeat()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        ' Index 0 opens the OR group and index 7 closes it, so any added entity type has to go
        ' between them with the array resized to match.
        Dim tvs(7) As TypedValue
        tvs.SetValue((New TypedValue(CType(DxfCode.Operator, Integer), "<OR")), 0)
        tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "CIRCLE"), 1)
        tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "LINE"), 2)
        tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "ARC"), 3)
        tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "POINT"), 4)
        tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "ELLIPSE"), 5)
        tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "LWPOLYLINE"), 6)
        tvs.SetValue(New TypedValue(CType(DxfCode.Operator, Integer), "OR>"), 7)
        Dim sf As New SelectionFilter(tvs)
        ' A cancelled or empty selection leaves the status other than OK, and the method then
        ' returns without changing anything.
        Dim PSR As PromptSelectionResult = ed.GetSelection(sf)
        If PSR.Status = PromptStatus.OK Then
            ' Ticks are 100-nanosecond units, which is why the elapsed difference is later divided
            ' by 10^7 to report seconds.
            Dim BeginNum As Long = Now.Ticks
            Dim sset As SelectionSet = PSR.Value
            '分析是否有零长度线段，有多点
            Dim PassNewNum As Integer
            Dim PassDeleteCount As Integer
            Dim PassJoInNum As Integer
            Dim ZeroNum As Integer
            Dim DeleteCount As Integer
            Dim JoInNum As Integer
            Dim NewNum As Integer
            Dim Minpt As Point3d
            Dim Maxpt As Point3d
            ' Ext grows to the bounds of every selected entity, including ones erased below, and
            ' is reused for the zoom and for the crossing reselection at the end.
            Dim Ext As New Extents3d
            ' The current view is saved here and put back with SetCurrentView once all searches
            ' and the reselection are done.
            Dim OldView As ViewTableRecord = ed.GetCurrentView()
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim LineList As New ArrayList
                For Each id As SelectedObject In sset
                    ' Each entity is opened for write because almost every branch below modifies
                    ' or erases it.
                    Dim ent As Entity = tr.GetObject(id.ObjectId, OpenMode.ForWrite)
                    Ext.AddExtents(ent.Bounds.Value)
                    ' The ellipse is erased only when EllipseToCircle has added a replacement
                    ' circle or arc. That replacement is not put in LineList, so it is checked
                    ' only if a later crossing window around another entity picks it up.
                    If id.ObjectId.ObjectClass.DxfName = "ELLIPSE" Then
                        Using El As Ellipse = ent
                            If EllipseToCircle(El) Then
                                El.Erase()
                            End If
                        End Using
                    ElseIf id.ObjectId.ObjectClass.DxfName = "POINT" Then
                        ent.Erase()
                        ZeroNum = ZeroNum + 1
                    ElseIf id.ObjectId.ObjectClass.DxfName = "LINE" Then
                        Dim Line As Line = ent
                        If Line.Length <= 10 ^ -3 Then
                            Line.Erase()
                            ZeroNum = ZeroNum + 1
                        Else
                            ' Both endpoints and the normal are forced onto the XY plane, so later
                            ' distance and angle comparisons and the Z = 0 crossing windows all
                            ' work in two dimensions.
                            Line.StartPoint = New Point3d(Line.StartPoint.X, Line.StartPoint.Y, 0.0)
                            Line.EndPoint = New Point3d(Line.EndPoint.X, Line.EndPoint.Y, 0.0)
                            Line.Normal = New Vector3d(0, 0, 1)
                            LineList.Add(Line)
                        End If
                    ElseIf id.ObjectId.ObjectClass.DxfName = "ARC" Then
                        Dim Arc As Arc = ent
                        If Arc.Length <= 10 ^ -3 Then
                            Arc.Erase()
                            ZeroNum = ZeroNum + 1
                        Else
                            Dim ArcNormal As Vector3d = Arc.Normal
                            Arc.Center = New Point3d(Arc.Center.X, Arc.Center.Y, 0.0)
                            Arc.Normal = New Vector3d(0, 0, 1)
                            ' Once the normal is forced to +Z, an arc whose normal pointed down
                            ' would be described mirrored left to right. MirrorEntity is therefore
                            ' given the center and a point one radius above it, which define the
                            ' vertical axis through the center.
                            If ArcNormal.Z < 0.0 Then
                                Dim DrewPoint As New Point3d(Arc.Center.X, Arc.Center.Y + Arc.Radius, 0.0)
                                Arc = MirrorEntity(Arc, Arc.Center, DrewPoint, True)
                            End If
                            LineList.Add(Arc)
                        End If
                    ElseIf id.ObjectId.ObjectClass.DxfName = "CIRCLE" Then
                        Dim Cir As Circle = ent
                        If Cir.Radius() <= 10 ^ -3 Then
                            Cir.Erase()
                            ZeroNum = ZeroNum + 1
                        Else
                            ' Circles are flattened in the same way as lines, with the center
                            ' moved to Z = 0 and the normal set to +Z.
                            Cir.Center = New Point3d(Cir.Center.X, Cir.Center.Y, 0.0)
                            Cir.Normal = New Vector3d(0, 0, 1)
                            LineList.Add(Cir)
                        End If
                    End If
                Next
                ' Crossing windows only see what is on screen, so the searches run with the whole
                ' selection in view; the user's view (OldView) comes back after the last one.
                Zoom(Ext.MinPoint, Ext.MaxPoint, New Point3d, 1.1, True)
                ' Entries are skipped once erased, because a search around an earlier entity may
                ' already have deleted them or merged them away.
                For Each ListEnt As Entity In LineList
                    If ListEnt.IsErased = False Then
                        Dim OldNum As Integer = -1
                        ' OldNum starts at -1 so the loop runs at least once. It repeats while a
                        ' pass deletes or joins anything, because a merged entity can newly
                        ' overlap its neighbours.
                        Do While OldNum <> 0
                            PassDeleteCount = 0
                            PassJoInNum = 0
                            PassNewNum = 0
                            ' If the entity itself was erased by an earlier pass, the previous
                            ' window is pulled in by 0.15 on each side instead; for example,
                            ' (0,0)-(10,10) becomes (0.15,0.15)-(9.85,9.85).
                            If ListEnt.IsErased = False Then
                                Minpt = MinPoint(ListEnt)
                                Maxpt = MaxPoint(ListEnt)
                                ' The bounding box is padded by 0.1 on each side so that entities
                                ' which only touch it are still found; for example, (0,0)-(5,0)
                                ' becomes (-0.1,-0.1)-(5.1,0.1).
                                Minpt = New Point3d(Minpt.X - 0.1, Minpt.Y - 0.1, 0.0)
                                Maxpt = New Point3d(Maxpt.X + 0.1, Maxpt.Y + 0.1, 0.0)
                            Else
                                Minpt = New Point3d(Minpt.X + 0.15, Minpt.Y + 0.15, 0.0)
                                Maxpt = New Point3d(Maxpt.X - 0.15, Maxpt.Y - 0.15, 0.0)
                            End If

                            ' The counters go in ByRef and were zeroed above, so each pass reports
                            ' only its own deletions (PassDeleteCount), joined inputs (PassJoInNum) and joined
                            ' results (PassNewNum). SelectDelete widens the window by a further 0.2, so the
                            ' first pass searches 0.3 beyond the entity's box.
                            SelectDelete(Minpt, Maxpt, 10 ^ -3, PassDeleteCount, PassJoInNum, PassNewNum)
                            ' Zero here means the pass neither erased nor joined anything, which
                            ' ends the loop for this entity.
                            OldNum = PassDeleteCount + PassJoInNum + PassNewNum
                            DeleteCount = DeleteCount + PassDeleteCount
                            JoInNum = JoInNum + PassJoInNum
                            NewNum = NewNum + PassNewNum
                        Loop
                    End If
                Next
                ' Edits committed by the helpers' own transactions are nested in this one, so they
                ' become permanent only when this outer transaction commits.
                tr.Commit()
            End Using
            Dim Str As String = ""

            ' Each part of the message is added only when its counter is nonzero. If all three are
            ' zero, the "no duplicates found" text is used instead, and both forms end with the
            ' elapsed seconds rounded to three decimals.
            If ZeroNum <> 0 Then Str = "删除" & ZeroNum & "个零长度图元；"
            If DeleteCount <> 0 Then Str = Str & "删除" & DeleteCount & "个重复图元；"
            If JoInNum <> 0 Then Str = Str & "将" & JoInNum & "图元合并为" & NewNum & "图元！"
            If Str <> "" Then
                Str = Str & "耗时" & Math.Round((Now.Ticks - BeginNum) / (10 ^ 7), 3) & "秒！"
            Else
                Str = Str & "未检测到重复图元！耗时" & Math.Round((Now.Ticks - BeginNum) / (10 ^ 7), 3) & "秒！"
            End If
            CAD_MSG(Str & vbCr)
            ' This runs before SetCurrentView so that the crossing window still lies inside the
            ' zoomed view.
            ed.SelectCrossingWindow(Ext.MinPoint, Ext.MaxPoint, sf)
            ed.SetCurrentView(OldView)
            ' The check reads the original selection set, whose DXF class names stay readable even
            ' for entities erased since.
            Dim HasLineOrArc As Boolean = False
            For Each SelId As SelectedObject In sset
                If SelId.ObjectId.ObjectClass.DxfName = "LINE" OrElse SelId.ObjectId.ObjectClass.DxfName = "ARC" Then
                    HasLineOrArc = True
                    Exit For
                End If
            Next
            If HasLineOrArc = True Then
                Dim DrowStr As String = ""
                ' An OK result can only be the keyword Y or N, and any other status sets 取消, so
                ' each of these three values ends the loop after the first prompt.
                Do Until Not (DrowStr <> "取消" AndAlso DrowStr <> "Y") OrElse DrowStr = "N"
                    Dim pko = New PromptKeywordOptions(vbLf + "是否转化为多线段")
                    pko.Keywords.Add("Y", "Y", "是(Y)")
                    pko.Keywords.Add("N", "N", "否(N)")
                    pko.Keywords.Default = "Y"
                    pko.AllowNone = True
                    Dim prKey As PromptResult = doc.Editor.GetKeywords(pko)
                    If prKey.Status = PromptStatus.OK Then
                        DrowStr = prKey.StringResult
                        If DrowStr = "Y" Then
                            ' SendStringToExecute queues LISP_PE to run after this command
                            ' returns, so the message below prints first; vbCr acts as Enter.
                            doc.SendStringToExecute("LISP_PE" + vbCr, True, False, False)
                            CAD_MSG("已成功转换为多线段！")
                        Else
                            CAD_MSG("*取消*")
                        End If
                    Else
                        DrowStr = "取消"
                    End If
                Loop

            End If
        End If
    End Sub
    ''' <summary>
    ''' The window is widened by another 0.2 on each side before selecting, and all line and arc
    ''' work runs inside this method's own transaction. DeleteLine runs only when there are at least
    ''' two lines, while DeleteArc runs whenever at least one arc or circle is found.
    ''' </summary>
    Private Sub SelectDelete(ByVal MinPt As Point3d, ByVal MaxPt As Point3d, ByVal Precision As Double, ByRef DeleteCount As Integer, ByRef JoInNum As Integer, ByRef NewNum As Integer)
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Using Tr As Transaction = db.TransactionManager.StartTransaction
            Dim tvs(4) As TypedValue
            tvs.SetValue((New TypedValue(CType(DxfCode.Operator, Integer), "<OR")), 0)
            tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "CIRCLE"), 1)
            tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "ARC"), 2)
            tvs.SetValue(New TypedValue(CType(DxfCode.Start, Integer), "LINE"), 3)
            tvs.SetValue(New TypedValue(CType(DxfCode.Operator, Integer), "OR>"), 4)
            Dim sf As New SelectionFilter(tvs)
            MinPt = New Point3d(MinPt.X - 0.2, MinPt.Y - 0.2, 0.0)
            MaxPt = New Point3d(MaxPt.X + 0.2, MaxPt.Y + 0.2, 0.0)
            Dim PSR As PromptSelectionResult = ed.SelectCrossingWindow(MinPt, MaxPt, sf)
            ' If nothing crosses the window, the status is not OK and the transaction commits
            ' without any changes.
            If PSR.Status = PromptStatus.OK Then
                Using ArcId As New DBObjectCollection
                    Using CircleId As New DBObjectCollection
                        Using LineId As New DBObjectCollection
                            Dim sset As SelectionSet = PSR.Value
                            For Each id As SelectedObject In sset
                                ' IDs erased by earlier passes or earlier pairs are skipped so
                                ' that erased objects are never opened.
                                If id.ObjectId.IsErased Then Continue For
                                Dim ent As Entity = Tr.GetObject(id.ObjectId, OpenMode.ForWrite)
                                If id.ObjectId.ObjectClass.DxfName = "ARC" Then
                                    ArcId.Add(ent)
                                ElseIf id.ObjectId.ObjectClass.DxfName = "CIRCLE" Then
                                    CircleId.Add(ent)
                                ElseIf id.ObjectId.ObjectClass.DxfName = "LINE" Then
                                    LineId.Add(ent)
                                End If
                            Next
                            If LineId.Count > 1 Then
                                ' Lines are handled before arcs and circles, and both calls share
                                ' the same ByRef counters, so their counts add together.
                                DeleteLine(LineId, Precision, DeleteCount, JoInNum, NewNum)
                            End If
                            If ArcId.Count > 0 OrElse CircleId.Count > 0 Then
                                DeleteArc(ArcId, CircleId, Precision, DeleteCount, JoInNum, NewNum)
                            End If
                        End Using
                    End Using
                End Using
            End If
            Tr.Commit()
        End Using

    End Sub
    ''' <summary>
    ''' There are four phases. Circle pairs are checked for duplicates, arcs lying on a surviving
    ''' circle are erased, arc pairs where one covers the other lose the shorter arc, and a final
    ''' arc pass also tries merges. A pair counts as matching when its centers and its radii each
    ''' differ by at most Precision after rounding to 8 decimals.
    ''' </summary>
    Private Sub DeleteArc(ByVal ArcId As DBObjectCollection, ByVal CircleId As DBObjectCollection, ByVal Precision As Double, ByRef DeleteCount As Integer, ByRef JoInNum As Integer, ByRef NewNum As Integer)

        For i = 0 To CircleId.Count - 2
            If CircleId.Item(i).IsErased Then Continue For
            Dim C1 As Circle = CircleId.Item(i)
            For j = i + 1 To CircleId.Count - 1
                If C1.IsErased Then Exit For
                If CircleId.Item(j).IsErased Then Continue For
                Dim C2 As Circle = CircleId.Item(j)
                If Math.Round(GetDistance(C1.Center, C2.Center), 8) <= Precision Then
                    If Math.Round(Math.Abs(C1.Radius - C2.Radius), 8) <= Precision Then
                        ' The radii already agree within Precision, so this only decides which
                        ' circle goes; when the radii are exactly equal, C1 is erased and C2 kept.
                        If C1.Radius() > C2.Radius Then
                            DeleteEnt(C2)
                            DeleteCount = DeleteCount + 1
                        Else
                            DeleteEnt(C1)
                            DeleteCount = DeleteCount + 1
                        End If

                    End If
                End If
            Next j
        Next i
        '删除已被删除的圆的对象
        Dim CirObj As DBObject
        ' Erased circles are dropped from the collection so that the index loops that follow see
        ' only surviving circles.
        For Each CirObj In CircleId
            If CirObj.IsErased Then
                CircleId.Remove(CirObj)
            End If
        Next
        For i = 0 To CircleId.Count - 1
            If CircleId.Item(i).IsErased Then Continue For
            Dim C1 As Circle = CircleId.Item(i)
            For j = 0 To ArcId.Count - 1
                If ArcId.Item(j).IsErased Then Continue For
                Dim Arc2 As Arc = ArcId.Item(j)
                ' A concentric arc with the same radius lies entirely on the circle, so it is
                ' erased whatever its start and end angles are.
                If Math.Round(GetDistance(C1.Center, Arc2.Center), 8) <= Precision Then
                    If Math.Round(Math.Abs(C1.Radius - Arc2.Radius), 8) <= Precision Then
                        DeleteEnt(Arc2)
                        DeleteCount = DeleteCount + 1
                    End If
                End If
            Next j
        Next i
        Dim ArcObj As DBObject
        For Each ArcObj In ArcId
            If ArcObj.IsErased Then
                ArcId.Remove(ArcObj)
            End If
        Next
        For i = 0 To ArcId.Count - 2
            If ArcId.Item(i).IsErased Then Continue For
            Dim A1 As Arc = ArcId.Item(i)
            For j = i + 1 To ArcId.Count - 1
                If A1.IsErased Then Exit For
                If ArcId.Item(j).IsErased Then Continue For
                Dim Arc2 As Arc = ArcId.Item(j)
                If Math.Round(GetDistance(A1.Center, Arc2.Center), 8) <= Precision Then
                    If Math.Round(Math.Abs(A1.Radius - Arc2.Radius), 8) <= Precision Then
                        If JRA(A1, Arc2) Then
                            ' When both arcs have the same length, Arc2 is erased.
                            If A1.Length >= Arc2.Length Then
                                DeleteEnt(Arc2)
                                DeleteCount = DeleteCount + 1
                            Else
                                DeleteEnt(A1)
                                DeleteCount = DeleteCount + 1
                            End If
                        End If
                    End If
                End If
            Next j
        Next i
        For Each ArcObj In ArcId
            If ArcObj.IsErased Then
                ArcId.Remove(ArcObj)
            End If
        Next
        ' This pass repeats the containment check and also tries merging non-covering pairs,
        ' counting each merge as two inputs joined into one result.
        For i = 0 To ArcId.Count - 2
            If ArcId.Item(i).IsErased Then Continue For
            Dim A1 As Arc = ArcId.Item(i)
            For j = i + 1 To ArcId.Count - 1
                If A1.IsErased Then Exit For
                If ArcId.Item(j).IsErased Then Continue For
                Dim A2 As Arc = ArcId.Item(j)
                If Math.Round(GetDistance(A1.Center, A2.Center), 8) <= Precision Then
                    If Math.Round(Math.Abs(A1.Radius - A2.Radius), 8) <= Precision Then
                        If JRA(A1, A2) Then
                            If A1.Length >= A2.Length Then
                                DeleteEnt(A2)
                                DeleteCount = DeleteCount + 1
                            Else
                                DeleteEnt(A1)
                                DeleteCount = DeleteCount + 1
                            End If
                        Else
                            If Angle2Arc(A1, A2) Then
                                JoInNum = JoInNum + 2
                                NewNum = NewNum + 1
                                ' A merge enlarges A1, so ReDeleteArc rechecks the pairs before
                                ' (i, j) against the new extent.
                                ReDeleteArc(ArcId, Precision, DeleteCount, JoInNum, NewNum, i, j)
                            End If
                        End If
                    End If
                End If
            Next j
        Next i
    End Sub
    Private Sub ReDeleteArc(ByVal ArcId As DBObjectCollection, ByVal Precision As Double, ByRef DeleteCount As Integer, ByRef JoInNum As Integer, ByRef NewNum As Integer, ByVal INum As Integer, ByVal JNum As Integer)
        ' Pairs are rechecked in order from (0,1) up to, but not including, (INum, JNum), with row
        ' i scanning j from i+1 to JNum. Any further merge recurses with a pair that comes
        ' strictly earlier in this order, so the recursion always ends.
        For i = 0 To INum
            If ArcId.Item(i).IsErased Then Continue For
            Dim A1 As Arc = ArcId.Item(i)
            For j = i + 1 To JNum
                If A1.IsErased Then Exit For
                If i = INum AndAlso j = JNum Then Exit For
                If ArcId.Item(j).IsErased Then Continue For
                Dim A2 As Arc = ArcId.Item(j)
                If Math.Round(GetDistance(A1.Center, A2.Center), 8) <= Precision Then
                    If Math.Round(Math.Abs(A1.Radius - A2.Radius), 8) <= Precision Then
                        If JRA(A1, A2) Then
                            If A1.Length >= A2.Length Then
                                DeleteEnt(A2)
                                DeleteCount = DeleteCount + 1
                            Else
                                DeleteEnt(A1)
                                DeleteCount = DeleteCount + 1
                            End If
                        Else
                            If Angle2Arc(A1, A2) Then
                                JoInNum = JoInNum + 2
                                NewNum = NewNum + 1
                                ReDeleteArc(ArcId, Precision, DeleteCount, JoInNum, NewNum, i, j)
                            End If
                        End If
                    End If
                End If
            Next

        Next i
    End Sub
    '合并圆弧
    Private Function Angle2Arc(ByVal Arc1 As Arc, ByVal Arc2 As Arc) As Boolean
        ' If the two spans in degrees add up to less than the union span A3, minus 0.001, the arcs
        ' leave a gap between them and are not merged. For example, two 90-degree arcs with a
        ' union of 200 give -20, so no merge happens.
        Dim JR As Boolean = False
        Dim SAngle As Double
        Dim EAngle As Double
        Dim A3 As Double = TwoArcTotalAngle(Arc1, Arc2, SAngle, EAngle)
        If (Arc1.TotalAngle() + Arc2.TotalAngle()) * 180 / Math.PI - A3 < -0.001 Then
        Else
            ' A union no larger than either arc means one arc contains the other, and a union of
            ' exactly 360 would be a full circle; in both cases no merge is made. For example,
            ' Arc1 0-90 and Arc2 80-170 give a union of 170, so Arc1 becomes 0-170 and Arc2 is
            ' erased.
            If A3 <= Arc1.TotalAngle() * 180 / Math.PI Then
            ElseIf A3 <= Arc2.TotalAngle() * 180 / Math.PI Then
            ElseIf A3 = 360 Then
            Else
                Try
                    Dim ArcId1 As ObjectId = Arc1.ObjectId
                    ' Arc1 is reopened for write through its ObjectId in its own transaction, and
                    ' the union angles are converted from degrees back to radians.
                    Using trans As Transaction = ArcId1.Database.TransactionManager.StartTransaction
                        Arc1 = ArcId1.GetObject(OpenMode.ForWrite)
                        Arc1.StartAngle = SAngle * Math.PI / 180
                        Arc1.EndAngle = EAngle * Math.PI / 180
                        trans.Commit()
                    End Using
                    DeleteEnt(Arc2)
                    JR = True
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
                End Try

            End If
        End If
        Return JR
    End Function
    Private Function TwoArcTotalAngle(ByVal ArcObj1 As Arc, ByVal ArcObj2 As Arc, ByRef SAngle As Double, ByRef EAngle As Double) As Double
        ' The method returns the union span in degrees and writes its start and end angles to
        ' SAngle and EAngle. ArcAngle's sign tells whether each arc wraps through 0°, and the
        ' endpoint angles are converted to degrees and rounded to 8 decimals.
        Dim A1 As Double = ArcAngle(ArcObj1)
        Dim A2 As Double = ArcAngle(ArcObj2)
        Dim NStarA1 As Double = Math.Round(ArcObj1.StartAngle * 180 / Math.PI, 8)
        Dim NEndA1 As Double = Math.Round(ArcObj1.EndAngle * 180 / Math.PI, 8)
        Dim NStarA2 As Double = Math.Round(ArcObj2.StartAngle * 180 / Math.PI, 8)
        Dim NEndA2 As Double = Math.Round(ArcObj2.EndAngle * 180 / Math.PI, 8)
        Dim AngleX As Double
        If A1 * A2 > 0 Then
            If A1 > 0 Then
                ' Arc2 ends before Arc1 starts, so the union goes around whichever way leaves the
                ' smaller gap. For example, Arc1 100-150 and Arc2 30-90 give gaps of 10 and 240,
                ' so the result is 30-150 with a span of 120.
                If NStarA1 >= NEndA2 Then
                    If NStarA1 - NEndA2 < 360 - NEndA1 + NStarA2 Then
                        SAngle = NStarA2
                        EAngle = NEndA1
                        AngleX = EAngle - SAngle
                    Else
                        SAngle = NStarA1
                        EAngle = NEndA2
                        AngleX = 360 - SAngle + EAngle
                    End If
                Else
                    If NStarA2 > NEndA1 Then
                        If NStarA2 - NEndA1 < 360 - NEndA2 + NStarA1 Then
                            SAngle = NStarA1
                            EAngle = NEndA2
                            AngleX = EAngle - SAngle
                        Else
                            SAngle = NStarA2
                            EAngle = NEndA1
                            AngleX = 360 - SAngle + EAngle
                        End If
                    Else
                        ' Here the two ranges overlap, so the union runs from the smaller start to
                        ' the larger end.
                        If NStarA1 <= NStarA2 Then
                            SAngle = NStarA1
                        Else
                            SAngle = NStarA2
                        End If
                        If NEndA1 <= NEndA2 Then
                            EAngle = NEndA2
                        Else
                            EAngle = NEndA1
                        End If
                        AngleX = EAngle - SAngle
                    End If
                End If
            Else
                ' When both arcs wrap through 0°, the smallest start and the largest end are used,
                ' and the span is counted around through 0°. For example, 350-20 and 340-10 give
                ' 340-20 with a span of 40.
                If NStarA1 <= NStarA2 Then
                    SAngle = NStarA1
                Else
                    SAngle = NStarA2
                End If
                If NEndA1 <= NEndA2 Then
                    EAngle = NEndA2
                Else
                    EAngle = NEndA1
                End If
                AngleX = 360 - SAngle + EAngle
            End If
        Else
            ' When exactly one arc wraps through 0°, the union also wraps. For example, Arc1
            ' 350-20 and Arc2 10-60 go through the branch at 487 and give 350-60, with a span of
            ' 360-350+60 = 70.
            If A1 > 0 Then
                If NStarA1 > NEndA2 AndAlso NEndA1 < NStarA2 Then
                    If NStarA1 - NEndA2 < NStarA2 - NEndA1 Then
                        SAngle = NStarA2
                        EAngle = NEndA1
                    Else
                        SAngle = NStarA1
                        EAngle = NEndA2
                    End If
                Else
                    If NEndA1 >= NStarA2 Then
                        SAngle = NStarA1
                        EAngle = NEndA2
                    Else
                        If NEndA2 >= NStarA1 Then
                            SAngle = NStarA2
                            EAngle = NEndA1
                        End If
                    End If
                End If
            Else
                If NStarA2 > NEndA1 AndAlso NEndA2 < NStarA1 Then
                    If NStarA2 - NEndA1 < NStarA1 - NEndA2 Then
                        SAngle = NStarA1
                        EAngle = NEndA2
                    Else
                        SAngle = NStarA2
                        EAngle = NEndA1
                    End If
                Else
                    If NEndA2 >= NStarA1 Then
                        SAngle = NStarA2
                        EAngle = NEndA1
                    Else
                        If NEndA1 >= NStarA2 Then
                            SAngle = NStarA1
                            EAngle = NEndA2
                        End If
                    End If
                End If
            End If
            AngleX = 360 - SAngle + EAngle
        End If
        Return AngleX
    End Function
    Private Function JRA(ByVal Arc1 As Arc, ByVal Arc2 As Arc) As Boolean
        ' The method returns True when one arc's angular range lies within the other's, comparing
        ' degree angles rounded to 8 decimals. With matching signs, both the start and the end
        ' must be inside; for example, 10-80 and 20-60 give True.
        Dim JR As Boolean = False
        Dim A1 As Double = ArcAngle(Arc1)
        Dim A2 As Double = ArcAngle(Arc2)
        Dim NStarA1 As Double = Math.Round(Arc1.StartAngle * 180 / Math.PI, 8)
        Dim NEndA1 As Double = Math.Round(Arc1.EndAngle * 180 / Math.PI, 8)
        Dim NStarA2 As Double = Math.Round(Arc2.StartAngle * 180 / Math.PI, 8)
        Dim NEndA2 As Double = Math.Round(Arc2.EndAngle * 180 / Math.PI, 8)
        If A1 * A2 > 0 Then
            If NStarA2 >= NStarA1 AndAlso NEndA1 >= NEndA2 Then
                JR = True
            End If
            If NStarA1 >= NStarA2 AndAlso NEndA2 >= NEndA1 Then
                JR = True
            End If
        Else
            ' When only one arc wraps through 0°, the test passes if either of the two comparisons
            ' holds.
            If A1 > 0 Then
                If NStarA1 >= NStarA2 OrElse NEndA2 >= NEndA1 Then
                    JR = True
                End If
            Else
                If NStarA2 >= NStarA1 OrElse NEndA1 >= NEndA2 Then
                    JR = True
                End If
            End If
        End If
        Return JR
    End Function
    Private Function ArcAngle(ByVal Arc As Arc) As Double
        ' The result is the span in degrees, negative when StartAngle is not below EndAngle, that
        ' is, when the arc wraps through 0°. For example, an arc from 350° to 20° gives -30.
        If Arc.StartAngle < Arc.EndAngle Then
            Return Arc.TotalAngle() * 180 / Math.PI
        Else
            Return -Arc.TotalAngle() * 180 / Math.PI
        End If
    End Function
    '删除某图元
    Private Sub DeleteLine(ByVal LineId As DBObjectCollection, ByVal Precision As Double, ByRef DeleteCount As Integer, ByRef JoInNum As Integer, ByRef NewNum As Integer)

        ' A pair is treated as parallel on exact Angle equality, on exact equality of the
        ' GetAngleToXAxis values, or when those values differ by at most 0.5 from zero or from
        ' 180. This last test lets lines drawn in opposite directions match.
        For i = 0 To LineId.Count - 2
            If LineId.Item(i).IsErased Then Continue For
            Dim L1 As Line = LineId.Item(i)
            For j = i + 1 To LineId.Count - 1
                If L1.IsErased Then Exit For
                If LineId.Item(j).IsErased Then Continue For
                Dim l2 As Line = LineId.Item(j)
                Dim JR As Boolean = False
                If L1.Angle = l2.Angle Then
                    JR = True
                Else
                    Dim AngleL1 As Double = GetAngleToXAxis(L1.StartPoint, L1.EndPoint)
                    Dim AngleL2 As Double = GetAngleToXAxis(l2.StartPoint, l2.EndPoint)
                    If AngleL1 = AngleL2 Then
                        JR = True
                    Else
                        If Math.Abs(AngleL1 - AngleL2) <= 0.5 OrElse 180 - Math.Abs(AngleL1 - AngleL2) <= 0.5 Then
                            JR = True
                        End If
                    End If
                End If
                If JR Then
                    Dim Dis1 As Double
                    Dim Dis2 As Double
                    ' Both endpoints of the shorter line must lie within Precision of the longer
                    ' line, so the lines must be collinear and not just parallel.
                    LineToLineDis(L1, l2, Dis1, Dis2)
                    If Dis1 <= Precision AndAlso Dis2 <= Precision Then
                        ' When one line's extent contains the other's, the shorter line is a
                        ' duplicate and is erased; if the lengths are equal, L1 is erased.
                        If JRL(L1, l2) Then
                            If L1.Length > l2.Length Then
                                DeleteEnt(l2)
                                DeleteCount = DeleteCount + 1
                            Else
                                DeleteEnt(L1)
                                DeleteCount = DeleteCount + 1
                            End If
                        End If
                    End If
                End If
            Next j
        Next i
        '删除已被删除的直线的对象
        For Each LineObj As DBObject In LineId
            ' Erased lines are removed here so that the second pass indexes only lines that still
            ' exist.
            If LineObj.IsErased Then
                LineId.Remove(LineObj)
            End If
        Next

        For i = 0 To LineId.Count - 2
            If LineId.Item(i).IsErased Then Continue For
            Dim L1 As Line = LineId.Item(i)
            For j = i + 1 To LineId.Count - 1
                If L1.IsErased Then Exit For
                If LineId.Item(j).IsErased Then Continue For
                Dim l2 As Line = LineId.Item(j)
                Dim JR As Boolean = False
                ' This pass rounds the angles before comparing them, and it sends collinear pairs
                ' that do not contain each other to LineJoin.
                If Math.Round(L1.Angle, 8) = Math.Round(l2.Angle, 8) Then
                    JR = True
                Else
                    Dim AngleL1 As Double = GetAngleToXAxis(L1.StartPoint, L1.EndPoint)
                    Dim AngleL2 As Double = GetAngleToXAxis(l2.StartPoint, l2.EndPoint)
                    If Math.Round(AngleL1, 6) = Math.Round(AngleL2, 6) Then
                        JR = True
                    Else
                        If Math.Abs(AngleL1 - AngleL2) <= 0.5 OrElse 180 - Math.Abs(AngleL1 - AngleL2) <= 0.5 Then
                            JR = True
                        End If
                    End If
                End If
                If JR Then
                    Dim Dis1 As Double
                    Dim Dis2 As Double
                    LineToLineDis(L1, l2, Dis1, Dis2)
                    If Dis1 <= Precision AndAlso Dis2 <= Precision Then
                        If JRL(L1, l2) Then
                            If L1.Length > l2.Length Then
                                DeleteEnt(l2)
                                DeleteCount = DeleteCount + 1
                            Else
                                DeleteEnt(L1)
                                DeleteCount = DeleteCount + 1
                            End If
                        Else
                            If LineJoin(L1, l2, JoInNum, NewNum) Then
                                ' A successful join lengthens L1, so ReDeleteLine rechecks the
                                ' earlier pairs against it.
                                ReDeleteLine(LineId, Precision, DeleteCount, JoInNum, NewNum, i, j)
                            End If
                        End If
                    End If
                End If
            Next j
        Next i
    End Sub
    '重新检测直线
    Private Sub ReDeleteLine(ByVal LineId As DBObjectCollection, ByVal Precision As Double, ByRef DeleteCount As Integer, ByRef JoInNum As Integer, ByRef NewNum As Integer, ByVal INum As Integer, ByVal JNum As Integer)
        ' This uses the same pair order and stop rule as ReDeleteArc: it scans from (0,1) up to
        ' but not including (INum, JNum), and any further join recurses with a strictly earlier
        ' pair.
        For i = 0 To INum
            If LineId.Item(i).IsErased Then Continue For
            Dim L1 As Line = LineId.Item(i)
            For j = i + 1 To JNum

                If i = INum AndAlso j = JNum Then Exit For
                If L1.IsErased Then Exit For
                If LineId.Item(j).IsErased Then Continue For
                Dim l2 As Line = LineId.Item(j)
                Dim JR As Boolean = False
                If L1.Angle = l2.Angle Then
                    JR = True
                Else
                    Dim AngleL1 As Double = GetAngleToXAxis(L1.StartPoint, L1.EndPoint)
                    Dim AngleL2 As Double = GetAngleToXAxis(l2.StartPoint, l2.EndPoint)
                    If AngleL1 = AngleL2 Then
                        JR = True
                    Else
                        If Math.Abs(AngleL1 - AngleL2) <= 0.5 OrElse 180 - Math.Abs(AngleL1 - AngleL2) <= 0.5 Then
                            JR = True
                        End If
                    End If
                End If

                If JR Then
                    Dim Dis1 As Double
                    Dim Dis2 As Double
                    LineToLineDis(L1, l2, Dis1, Dis2)
                    If Dis1 <= Precision AndAlso Dis2 <= Precision Then
                        If JRL(L1, l2) Then
                            If L1.Length > l2.Length Then
                                DeleteEnt(l2)
                                DeleteCount = DeleteCount + 1
                            Else
                                DeleteEnt(L1)
                                DeleteCount = DeleteCount + 1
                            End If
                        Else
                            If LineJoin(L1, l2, JoInNum, NewNum) Then
                                ReDeleteLine(LineId, Precision, DeleteCount, JoInNum, NewNum, i, j)
                            End If
                        End If
                    End If


                End If
            Next j
        Next i
    End Sub
    Private Function LineJoin(ByVal line1 As Line, ByVal line2 As Line, ByRef JoInNum As Integer, ByRef NewNum As Integer) As Boolean
        Dim JOIN As Boolean = False
        Dim SPt As Point3d
        Dim EPt As Point3d
        Dim MaxLenth As Double
        ' MaxLenth starts at zero and ends as the largest distance among the four endpoints, with
        ' SPt and EPt as the points that are that far apart.
        Using ListPt As New Point3dCollection
            ListPt.Add(line1.StartPoint)
            ListPt.Add(line1.EndPoint)
            ListPt.Add(line2.StartPoint)
            ListPt.Add(line2.EndPoint)
            For i = 0 To ListPt.Count - 2
                For j = i + 1 To ListPt.Count - 1
                    Dim DisNum As Double = GetDistance(ListPt(i), ListPt(j))
                    If DisNum > MaxLenth Then
                        MaxLenth = DisNum
                        SPt = ListPt(i)
                        EPt = ListPt(j)
                    End If
                Next
            Next
            ' A total length more than 0.01 short of the span means there is a gap between the
            ' lines. For example, (0,0)-(5,0) and (6,0)-(9,0) have a span of 9 but a total length
            ' of 8, so they are not joined.
            If line1.Length + line2.Length - MaxLenth < -0.01 Then
            Else
                ' A span no longer than either line means one line covers the other, so nothing is
                ' joined. For example, (0,0)-(5,0) and (4,0)-(9,0) span 9, so line1 becomes
                ' (0,0)-(9,0) and line2 is erased.
                If MaxLenth <= line1.Length() OrElse MaxLenth <= line2.Length Then
                Else
                    Try
                        Dim LineId As ObjectId = line1.ObjectId
                        Using trans As Transaction = LineId.Database.TransactionManager.StartTransaction
                            line1 = LineId.GetObject(OpenMode.ForWrite)
                            line1.StartPoint = SPt
                            line1.EndPoint = EPt
                            trans.Commit()
                        End Using
                        DeleteEnt(line2)
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
                    End Try

                    JoInNum = JoInNum + 2
                    NewNum = NewNum + 1
                    JOIN = True
                End If
            End If
        End Using

        Return JOIN
    End Function
    ''' <summary>
    ''' The entity is erased through its ObjectId in its own transaction, and the caller's variable
    ''' is replaced by the reopened object. IDs that are already erased are skipped, so the same
    ''' entity can be passed more than once, and runtime exceptions are shown in a message box
    ''' instead of propagating.
    ''' </summary>
    Private Sub DeleteEnt(ByRef Ent As Entity)
        Dim EntId As ObjectId = Ent.ObjectId
        Try
            If EntId.IsErased = False Then
                Using trans As Transaction = EntId.Database.TransactionManager.StartTransaction
                    Ent = EntId.GetObject(OpenMode.ForWrite)
                    Ent.Erase()
                    trans.Commit()
                End Using
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub
    Private Sub LineToLineDis(ByVal Line1 As Line, ByVal line2 As Line, ByRef Dis1 As Double, ByRef Dis2 As Double)
        ' The endpoints of the shorter line are measured against the longer line; when the lengths
        ' are equal, line2's endpoints are measured against Line1.
        If Line1.Length >= line2.Length() Then
            Dis1 = PtToLineDis(line2.StartPoint, Line1)
            Dis2 = PtToLineDis(line2.EndPoint, Line1)
        Else
            Dis1 = PtToLineDis(Line1.StartPoint, line2)
            Dis2 = PtToLineDis(Line1.EndPoint, line2)
        End If
    End Sub
    '点到直线的距离
    Private Function PtToLineDis(ByVal Pt As Point3d, ByVal Line As Line) As Double
        ' This is Heron's formula: the triangle area s is found from the three side lengths, and
        ' the height over base c is 2s/c, the distance to the infinite line through the segment.
        ' For example, point (0,3) and line (0,0)-(4,0) give a=3, b=5, c=4, p=6 and s=6, so the
        ' distance is 3. Abs keeps rounding error from producing a negative value under the square
        ' root.
        If IsOnOneLine(Line.StartPoint, Line.EndPoint, Pt) Then Return 0.0
        Dim a As Double = GetDistance(Pt, Line.StartPoint)
        Dim b As Double = GetDistance(Pt, Line.EndPoint)
        Dim c As Double = Line.Length()
        Dim p As Double = 0.5 * (a + b + c)
        Dim s As Double = Math.Sqrt(Math.Abs(p * (p - a) * (p - b) * (p - c)))
        Return 2 * s / c
    End Function
    '判断一条直线的范围是否包含另一条直线
    Public Function JRL(ByVal Line1 As Line, ByVal Line2 As Line) As Boolean
        ' The method returns True when either line's bounding box, rounded to 3 decimals, contains
        ' the other's. For collinear lines, this means one segment lies inside the other; for
        ' example, (0,0)-(10,0) and (2,0)-(5,0) give True.
        Dim JR As Boolean = False
        Dim Min1 As Point3d = MinPoint(Line1)
        Dim Max1 As Point3d = MaxPoint(Line1)
        Dim Min2 As Point3d = MinPoint(Line2)
        Dim Max2 As Point3d = MaxPoint(Line2)
        If Math.Round(Min1.X, 3) <= Math.Round(Min2.X, 3) AndAlso Math.Round(Min1.Y, 3) <= Math.Round(Min2.Y, 3) AndAlso Math.Round(Max1.X, 3) >= Math.Round(Max2.X, 3) AndAlso Math.Round(Max1.Y, 3) >= Math.Round(Max2.Y, 3) Then
            JR = True
        ElseIf Math.Round(Min1.X, 3) >= Math.Round(Min2.X, 3) AndAlso Math.Round(Min1.Y, 3) >= Math.Round(Min2.Y, 3) AndAlso Math.Round(Max1.X, 3) <= Math.Round(Max2.X, 3) AndAlso Math.Round(Max1.Y, 3) <= Math.Round(Max2.Y, 3) Then
            JR = True
        End If
        Return JR
    End Function
    Private Function EllipseToCircle(ByVal Ellipse As Ellipse)
        Dim JR As Boolean = False
        ' An ellipse counts as circular only when its major and minor radii differ by at most
        ' 0.01; otherwise the method returns False and nothing is added.
        If Math.Abs(Ellipse.MajorRadius - Ellipse.MinorRadius) <= 0.01 Then
            Dim StartA1 As Double = GetRealAngle(Ellipse.Center, Ellipse.StartPoint)
            Dim EndA1 As Double = GetRealAngle(Ellipse.Center, Ellipse.EndPoint)
            Dim TotalA As Double = (Ellipse.EndAngle - Ellipse.StartAngle) * 180 / Math.PI
            ' A parameter span within 1e-6 of 360 degrees means a closed ellipse, which is
            ' replaced by a full circle of the major radius.
            If Math.Abs(TotalA - 360) <= 0.000001 Then
                AddCircleToModelspace(Ellipse.Center, Ellipse.MajorRadius)
                JR = True
            Else
                ' The trial arc takes its start and end angles from the ellipse's endpoints
                ' measured around the center. It is kept only if its area, span and bounding-box
                ' corners all match the ellipse within 0.01.
                Using Arc1 As New Arc
                    Arc1.Center = Ellipse.Center
                    Arc1.Radius = Ellipse.MajorRadius
                    Arc1.StartAngle = StartA1 * Math.PI / 180
                    Arc1.EndAngle = EndA1 * Math.PI / 180
                    Dim Min1 As Point3d = MinPoint(Ellipse)
                    Dim Max1 As Point3d = MaxPoint(Ellipse)
                    Dim Min2 As Point3d = MinPoint(Arc1)
                    Dim Max2 As Point3d = MaxPoint(Arc1)
                    If Math.Abs(Arc1.Area - Ellipse.Area) <= 0.01 AndAlso Math.Abs(TotalA - Arc1.TotalAngle * 180 / Math.PI) <= 0.01 AndAlso GetDistance(Min1, Min2) <= 0.01 AndAlso GetDistance(Max1, Max2) <= 0.01 Then
                        AddEntityToModelspace(Arc1)
                        JR = True
                    Else
                        ' A mismatch means the trial arc goes the other way around the circle, so
                        ' the angles are swapped and the arc is added anyway. A near-circular
                        ' ellipse therefore always gets a replacement and returns True.
                        Arc1.StartAngle = EndA1 * Math.PI / 180
                        Arc1.EndAngle = StartA1 * Math.PI / 180
                        AddEntityToModelspace(Arc1)
                        JR = True
                    End If
                End Using
            End If
        End If
        Return JR
    End Function
End Class
