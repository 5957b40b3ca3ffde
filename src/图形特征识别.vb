' Turns an AutoCAD polyline into a list of line and arc records and searches that list for a
' direction sign: two small arcs 3 to 6.5 units apart (times the scale Bl) with three straight
' strokes between them, the middle one longest. OptimizationPL builds the records and returns them
' three times over. EntityGRSign and EntityGRBox scan only the middle copy, so looking back or
' ahead by index reaches segments across the polyline's start. GRPos_Check accepts or rejects a
' candidate arc pair and records the middle stroke's index in the shared ZY_Ent_PLNum. EntityGRBox
' then calls NewGRPos to widen that index range and AddGRBox to merge the range's bounds into the
' caller's extents, so GRPos_Check must run before both.
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Module 图形特征识别
    ''' <summary>
    ''' One polyline segment. Name is "ARC" or "LINE", and Pc, R, SAngle and EAngle are filled only
    ''' for arcs.
    ''' </summary>
    Public Structure ZY_Ent_PL
        ''' <summary>
        '''  图元名称
        ''' </summary>
        Public Name As String
        ''' <summary>
        '''  起点
        ''' </summary>
        Public Spt As Point3d
        ''' <summary>
        '''  终点
        ''' </summary>
        Public EPt As Point3d
        ''' <summary>
        ''' Arc start angle. It is swapped with EAngle for clockwise arcs so the arc always runs
        ''' counterclockwise from SAngle to EAngle; AddGRBox reads both as degrees.
        ''' </summary>
        Public SAngle As Double
        Public EAngle As Double
        ''' <summary>
        '''  圆心
        ''' </summary>
        Public Pc As Point3d
        ''' <summary>
        '''  长度
        ''' </summary>
        Public Length As Double
        ''' <summary>
        '''  半径
        ''' </summary>
        Public R As Double
        ''' <summary>
        ''' Holds the segment's bulge, so it is 0 for lines and its sign gives the arc's direction.
        ''' </summary>
        Public Angle As Double
    End Structure
    ''' <summary>
    '''   优化识别结构线 将完整的结构线在考虑公差以多段线的形式返回
    ''' </summary>
    ''' <param name="polyline">输入的多段线</param>
    ''' <returns></returns>
    Public Function OptimizationPL(ByVal polyline As Polyline) As List(Of ZY_Ent_PL)
        Dim newEnt As New List(Of ZY_Ent_PL)
        Dim newEntEx As New List(Of ZY_Ent_PL)
        ' An open polyline with n vertices has n-1 segments and a closed one has n, the last
        ' closing back to vertex 0; bulges is sized to the segment count.
        Dim Pts(polyline.NumberOfVertices - 1) As Point3d
        Dim bulges() As Double
        If polyline.Closed Then
            ReDim bulges(polyline.NumberOfVertices - 1)
        Else
            ReDim bulges(polyline.NumberOfVertices - 2)
        End If
        For i = 0 To Pts.Length - 1
            Pts(i) = polyline.GetPoint3dAt(i)
        Next
        For i = 0 To bulges.Length - 1
            bulges(i) = polyline.GetBulgeAt(i)
        Next
        For i = 0 To bulges.Length - 1
            Dim bulge = bulges(i)
            Dim P1, P2 As Point3d
            If i = bulges.Length - 1 Then   '加入最后一个圆弧优化
                If polyline.Closed Then
                    P1 = Pts(i)
                    P2 = Pts(0)
                Else
                    P1 = Pts(i)
                    P2 = Pts(i + 1)
                End If
            Else
                P1 = Pts(i)
                P2 = Pts(i + 1)
            End If
            If bulges(i) <> 0 Then
                Dim len1 = GetDistance(P1, P2)
                ' A near-zero chord would divide by zero in the formulas below. The segment is
                ' dropped like a zero-length line, and the later ones are still added.
                If len1 < 0.000000001 Then Continue For
                ' Bulge b is the tangent of a quarter of the included angle, so R =
                ' chord(1+b²)/(4b) is the signed radius and xr = chord(1-b²)/(4b) is the signed
                ' distance from the chord midpoint to the centre. Example: chord 2 and bulge 1
                ' give R = 1 and xr = 0, a semicircle centred on the midpoint.
                Dim R = 1 / 4 * len1 * (1 + bulge ^ 2) / bulge
                Dim xr = 1 / 4 * len1 * (1 - bulge ^ 2) / bulge
                ' The centre lies xr along the chord's left normal (P1.Y-P2.Y, P2.X-P1.X)/len1
                ' from the midpoint; Z is set to 0, so elevation is dropped.
                Dim pc1 As New Point3d((P1.X + P2.X) / 2 + xr / len1 * (P1.Y - P2.Y), (P1.Y + P2.Y) / 2 + xr / len1 * (P2.X - P1.X), 0)
                Dim Sang = GetRealAngle(pc1, P1)
                Dim Eang = GetRealAngle(pc1, P2)
                ' A negative bulge is a clockwise arc, so its angles are swapped below to match
                ' the counterclockwise Arc that AddGRBox builds. Length is R times the included
                ' angle 4·atan(b), e.g. radius 1 and bulge 1 give π.
                If bulge > 0 Then
                    newEnt.Add(New ZY_Ent_PL With {
                .Name = "ARC",
                .Spt = P1,
                .EPt = P2,
                .Pc = pc1,
                .R = Abs(R),
                .Angle = bulge,
                .Length = Abs(R * Abs(4 * Atan(bulge))),
                        .SAngle = Sang,
                         .EAngle = Eang})
                Else
                    newEnt.Add(New ZY_Ent_PL With {
                 .Name = "ARC",
                 .Spt = P1,
                 .EPt = P2,
                 .Pc = pc1,
                 .R = Abs(R),
                 .Angle = bulge,
                 .Length = Abs(R * Abs(4 * Atan(bulge))),
                         .SAngle = Eang,
                  .EAngle = Sang})
                End If
            Else
                Dim Dis = GetDistance(P1, P2)
                ' Straight segments of 1e-6 or shorter are dropped, so list indices need not match
                ' vertex indices.
                If Dis > 0.000001 Then
                    newEnt.Add(New ZY_Ent_PL With {
                .Name = "LINE",
                .Spt = P1,
                .EPt = P2,
                .Angle = bulge,
                .Length = Dis})
                End If
            End If
        Next
        ' Concatenates three copies, so n segments become 3n and segment k appears at k, n+k and
        ' 2n+k.
        For j = 0 To 2
            For Each item In newEnt
                newEntEx.Add(item)
            Next
        Next
        Return newEntEx
    End Function
    ''' <summary>
    '''  识别线段端点处是否有方向标
    ''' </summary>
    ''' <param name="ID">对象ID</param>
    ''' <param name="Bl">比例</param>
    ''' <returns></returns>
    Public Function EntityGRSign(ByVal ID As ObjectId, Optional Bl As Double = 1.0) As Boolean
        ' Opens the entity read-only in its own transaction and delegates to the Entity overload;
        ' the transaction is disposed without a commit.
        Dim Flg As Boolean = False
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction()
            Dim pent As Entity = ID.GetObject(OpenMode.ForRead)
            Flg = EntityGRSign(pent, Bl)
        End Using
        Return Flg
    End Function
    ''' <summary>
    ''' Index range of a candidate sign in the tripled list: StartNum and Endnum point at the two
    ''' small arcs, and MidNum at the middle stroke, which GRPos_Check sets to -1 when none is
    ''' found.
    ''' </summary>
    Public Structure ZY_Ent_PLNum
        Public StartNum As Integer
        Public Endnum As Integer
        Public MidNum As Integer
    End Structure
    ''' <summary>
    '''  识别线段端点处是否有方向标
    ''' </summary>
    ''' <param name="Ent">对象</param>
    ''' <param name="Bl">比例</param>
    ''' <returns></returns>
    Public Function EntityGRSign(ByVal Ent As Entity, Optional Bl As Double = 1.0) As Boolean
        Dim HasGRSign As Boolean = False
        If TypeOf Ent Is Polyline Then
            Dim pl As Polyline = Ent
            Dim NewPL As List(Of ZY_Ent_PL) = OptimizationPL(pl)
            ' Count is always a multiple of 3, so Num3 is n-1 for n segments and the loop below
            ' covers i = n to 2n-1, exactly the middle copy; NewPL(i - 1) then reaches back into
            ' the first copy.
            Dim Num3 As Integer = NewPL.Count / 3 - 1
            Dim Sn As ZY_Ent_PLNum
            ' Polylines with 20 or fewer segments are never tested. Since n is then at least 21,
            ' j+1 is at most 2n+15, which is inside the list, so NewPL(j + 1) below cannot run
            ' past the end.
            If NewPL.Count > 60 Then
                '考虑特殊情况，方向标也分段，遍历所有直线段
                For i = Num3 + 1 To Num3 * 2 + 1
                    ' Set once a candidate passes; the Exit For on a match leaves only the inner
                    ' loop, so this check is what ends the outer one.
                    If HasGRSign Then Exit For
                    If NewPL(i - 1).Name = "LINE" Then
                        '从1/3~2/3判断,中间是圆弧,多段线的倒数第一段
                        If NewPL(i).Name = "ARC" Then
                            ' The start arc must follow a line and have a radius within 0.15·Bl of
                            ' 0.2·Bl, i.e. from 0.05·Bl to 0.35·Bl.
                            If Abs(NewPL(i).R - 0.2 * Bl) <= 0.15 * Bl Then
                                '与圆弧相对直线段起点
                                For j = i + 8 To i + 15
                                    If j > NewPL.Count - 1 Then Exit For
                                    ' The end arc is searched 8 to 15 segments after the start
                                    ' arc. It must be followed by a line, fall in the same radius
                                    ' band and lie 3·Bl to 6.5·Bl from the start arc's centre.
                                    If NewPL(j).Name = "ARC" AndAlso NewPL(j + 1).Name = "LINE" Then
                                        If Abs(NewPL(j).R - 0.2 * Bl) <= 0.15 * Bl Then
                                            If GetDistance(NewPL(i).Pc, NewPL(j).Pc) >= 3 * Bl AndAlso GetDistance(NewPL(i).Pc, NewPL(j).Pc) <= 6.5 * Bl Then
                                                Sn.StartNum = i
                                                Sn.Endnum = j
                                                '计算遍历起始方向标, 新增了终点查找方向标 遍历2个方向标
                                                If GRPos_Check(NewPL, Sn, Bl) Then
                                                    HasGRSign = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return HasGRSign
    End Function
    ''' <summary>
    '''  获取方向标所覆盖的范围框
    ''' </summary>
    ''' <param name="Ent">多段线对象</param>
    ''' <param name="Bl">比例</param>
    Public Sub EntityGRBox(ByVal Ent As Entity, ByRef GrBox As Extents3d, Optional Bl As Double = 1.0)
        Dim HasGRSign As Boolean = False
        If TypeOf (Ent) Is Polyline Then
            Dim pl As Polyline = Ent
            Dim NewPL As List(Of ZY_Ent_PL) = OptimizationPL(pl)
            Dim Num3 As Integer = NewPL.Count / 3 - 1
            Dim Sn As ZY_Ent_PLNum
            ' Same candidate search as EntityGRSign, but a match does not end the outer scan: the
            ' Exit For below leaves only the j loop, so every qualifying start arc in the middle
            ' copy adds its own range to GrBox.
            If NewPL.Count > 60 Then
                '考虑特殊情况，方向标也分段，遍历所有直线段
                For i = Num3 + 1 To Num3 * 2 + 1
                    If HasGRSign Then Exit For
                    If NewPL(i - 1).Name = "LINE" Then
                        '从1/3~2/3判断,中间是圆弧,多段线的倒数第一段
                        If NewPL(i).Name = "ARC" Then
                            If Abs(NewPL(i).R - 0.2 * Bl) <= 0.15 * Bl Then
                                '与圆弧相对直线段起点
                                For j = i + 8 To i + 15
                                    If j > NewPL.Count - 1 Then Exit For
                                    If NewPL(j).Name = "ARC" AndAlso NewPL(j + 1).Name = "LINE" Then
                                        If Abs(NewPL(j).R - 0.2 * Bl) <= 0.15 * Bl Then
                                            If GetDistance(NewPL(i).Pc, NewPL(j).Pc) >= 3 * Bl AndAlso GetDistance(NewPL(i).Pc, NewPL(j).Pc) <= 6.5 * Bl Then
                                                ' GRPos_Check fills Sn.MidNum, then NewGRPos widens
                                                ' StartNum and Endnum in place, and AddGRBox reads
                                                ' the widened range; this order is required.
                                                Sn.StartNum = i
                                                Sn.Endnum = j
                                                '计算遍历起始方向标, 新增了终点查找方向标 遍历2个方向标
                                                If GRPos_Check(NewPL, Sn, Bl) Then
                                                    '方向标范围新增一根线段
                                                    NewGRPos(NewPL, Sn)
                                                    '使用方向标数组增加包围盒范围
                                                    AddGRBox(NewPL, Sn, GrBox)
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    '''  添加方向标包围盒
    ''' </summary>
    ''' <param name="NewEnt"></param>
    ''' <param name="Sign"></param>
    ''' <param name="grBox"></param>
    Public Sub AddGRBox(ByVal NewEnt As List(Of ZY_Ent_PL), ByVal Sign As ZY_Ent_PLNum, ByRef grBox As Extents3d)
        ' Only segments strictly between StartNum and Endnum are added; the bounding arcs
        ' themselves count only after NewGRPos has moved the indices outward past them.
        For j As Integer = Sign.StartNum + 1 To Sign.Endnum - 1
            If NewEnt(j).Name = "LINE" Then
                ' Each segment is rebuilt as a temporary Line or Arc that is never added to a
                ' database; it is used only for its Bounds and then disposed.
                Using pLine As New Line()
                    pLine.StartPoint = NewEnt(j).Spt
                    pLine.EndPoint = NewEnt(j).EPt
                    grBox.AddExtents(pLine.Bounds.Value)
                End Using
            ElseIf NewEnt(j).Name = "ARC" Then
                Using pARC As New Arc()
                    With pARC
                        .Center = NewEnt(j).Pc
                        .Radius = NewEnt(j).R
                        ' SAngle and EAngle are stored in degrees and Arc expects radians, e.g. 90
                        ' becomes π/2.
                        .StartAngle = NewEnt(j).SAngle / 180 * PI
                        .EndAngle = NewEnt(j).EAngle / 180 * PI
                    End With
                    grBox.AddExtents(pARC.Bounds.Value)
                End Using
            End If
        Next
    End Sub
    ''' <summary>
    '''  获取增加方向标后的范围
    ''' </summary>
    ''' <param name="NewEnt"></param>
    ''' <param name="Sign"></param>
    Public Sub NewGRPos(ByVal NewEnt As List(Of ZY_Ent_PL), ByRef Sign As ZY_Ent_PLNum)
        ' L1 and L2 are the perpendicular distances, rounded to 0.1, from each end arc's centre to
        ' the middle stroke; the side whose centre is farther is the one extended.
        Dim L1 As Double = Math.Round(GetdisPt_Line(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt, NewEnt(Sign.StartNum).Pc), 1)
        Dim L2 As Double = Math.Round(GetdisPt_Line(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt, NewEnt(Sign.Endnum).Pc), 1)
        Dim L1_Angle As Double
        Dim L2_Angle As Double
        If L1 > L2 Then
            '求L1与起点的另一处同一直线是否垂直
            For j = Sign.StartNum - 1 To 0 Step -1
                If NewEnt(j).Name = "LINE" Then
                    L1_Angle = GetRealAngle(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt)
                    L2_Angle = GetRealAngle(NewEnt(j).Spt, NewEnt(j).EPt)
                    ' Folding angles of 180 or more makes a line and its reverse compare equal, so
                    ' a perpendicular pair differs by 90 after rounding to whole degrees, e.g. 270
                    ' folds to 90 against a middle stroke at 0.
                    If L1_Angle >= 180 Then L1_Angle -= 180
                    If L2_Angle >= 180 Then L2_Angle -= 180
                    If Math.Round(Math.Abs(L2_Angle - L1_Angle), 0) = 90 Then
                        Sign.StartNum = j
                        Exit For
                    End If
                End If
            Next
        ElseIf L1 < L2 Then
            '求L2与终点的另一处同一直线是否垂直
            For j = Sign.Endnum + 1 To NewEnt.Count - 1
                If NewEnt(j).Name = "LINE" Then
                    L1_Angle = GetRealAngle(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt)
                    L2_Angle = GetRealAngle(NewEnt(j).Spt, NewEnt(j).EPt)
                    If L1_Angle >= 180 Then L1_Angle -= 180
                    If L2_Angle >= 180 Then L2_Angle -= 180
                    If Math.Round(Math.Abs(L2_Angle - L1_Angle), 0) = 90 Then
                        Sign.Endnum = j
                        Exit For
                    End If
                End If
            Next
        ElseIf L1 = L2 Then
            'L1 = L2 图元是级联而得的，所以起始点范围要扩展到两端
            For j = Sign.StartNum - 1 To 0 Step -1
                If NewEnt(j).Name = "LINE" Then
                    L1_Angle = GetRealAngle(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt)
                    L2_Angle = GetRealAngle(NewEnt(j).Spt, NewEnt(j).EPt)
                    If L1_Angle >= 180 Then L1_Angle -= 180
                    If L2_Angle >= 180 Then L2_Angle -= 180
                    If Math.Round(Math.Abs(L2_Angle - L1_Angle), 0) = 90 Then
                        Sign.StartNum = j
                        Exit For
                    End If
                End If
            Next
            ' With L1 = L2 both ends are widened, each on its own as in the branches above.
            For j = Sign.Endnum + 1 To NewEnt.Count - 1
                If NewEnt(j).Name = "LINE" Then
                    L1_Angle = GetRealAngle(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt)
                    L2_Angle = GetRealAngle(NewEnt(j).Spt, NewEnt(j).EPt)
                    If L1_Angle >= 180 Then L1_Angle -= 180
                    If L2_Angle >= 180 Then L2_Angle -= 180
                    If Math.Round(Math.Abs(L2_Angle - L1_Angle), 0) = 90 Then
                        Sign.Endnum = j
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    '''  判断方向标在线段端点处是否正式，根据实际情况有一定偏差
    ''' </summary>
    ''' <param name="NewEnt">线段数据</param>
    ''' <param name="Sign">收集的可能性数字</param>
    ''' <param name="Bl">比例</param>
    ''' <returns></returns>
    Public Function GRPos_Check(ByVal NewEnt As List(Of ZY_Ent_PL), ByRef Sign As ZY_Ent_PLNum, ByVal Bl As Double) As Boolean
        Dim bln As Boolean = False
        '1.中间长，两边短
        '求取端点所对应的线段
        Dim LS As Double
        ' LS is the total length of every segment from the start arc to the end arc inclusive,
        ' arcs included.
        For i = Sign.StartNum To Sign.Endnum
            LS += NewEnt(i).Length
        Next
        Dim LM As Double
        ' -1 marks that no middle stroke was found, and the final test then fails.
        Sign.MidNum = -1
        For i = Sign.StartNum + 1 To Sign.Endnum - 1
            If NewEnt(i).Name = "LINE" Then
                ' The middle stroke is the first line longer than 3·Bl, or a shorter line that
                ' exceeds 3·Bl together with a collinear line right before it; LM then holds the
                ' combined length.
                If NewEnt(i).Length > 3 * Bl Then
                    LM = NewEnt(i).Length
                    Sign.MidNum = i
                    Exit For
                Else
                    '相邻线段
                    If NewEnt(i - 1).Name = "LINE" Then
                        If IsOnOneLine(NewEnt(i).Spt, NewEnt(i).EPt, NewEnt(i - 1).Spt) AndAlso IsOnOneLine(NewEnt(i).Spt, NewEnt(i).EPt, NewEnt(i - 1).EPt) Then
                            If NewEnt(i).Length + NewEnt(i - 1).Length > 3 * Bl Then
                                LM = NewEnt(i).Length + NewEnt(i - 1).Length
                                Sign.MidNum = i
                                Exit For
                            End If
                        End If
                    End If
                End If
            End If
        Next
        '提取中间的直线段
        Dim ListLine As List(Of ZY_Ent_PL)
        ListLine = New List(Of ZY_Ent_PL)
        For i = Sign.StartNum + 1 To Sign.Endnum - 1
            ' Lines of length Bl or less are ignored, so short joints do not count as strokes. The
            ' sign must leave exactly three, or four with the middle two collinear.
            If NewEnt(i).Name = "LINE" AndAlso NewEnt(i).Length > 1 * Bl Then
                ListLine.Add(NewEnt(i))
            End If
        Next
        If ListLine.Count = 4 Then
            ' A middle stroke split into two collinear pieces is merged: the combined record goes
            ' in at 1, then the originals, now at 2 and 3, are removed by removing index 2 twice.
            ' The merged record's Name stays empty; only its points and length are read later.
            If IsOnOneLine(ListLine(2).Spt, ListLine(2).EPt, ListLine(1).Spt) AndAlso IsOnOneLine(ListLine(2).Spt, ListLine(2).EPt, ListLine(1).EPt) Then
                Dim L1NewLine As New ZY_Ent_PL
                L1NewLine.Length = ListLine(1).Length + ListLine(2).Length
                L1NewLine.Spt = ListLine(1).Spt
                L1NewLine.EPt = ListLine(2).EPt
                ListLine.Insert(1, L1NewLine)
                ListLine.RemoveAt(2)
                ListLine.RemoveAt(2)
            End If
        End If
        '中间最长
        If Sign.MidNum <> -1 AndAlso ListLine.Count = 3 Then
            ' Stroke angles are folded into half-turns so direction does not matter; ListLine(1)
            ' is the middle stroke and 0 and 2 are the legs.
            Dim za, ya, xa As Double
            za = GetRealAngle(ListLine(0).Spt, ListLine(0).EPt)
            If za >= 180 Then za -= 180
            ya = GetRealAngle(ListLine(1).Spt, ListLine(1).EPt)
            If ya >= 180 Then ya -= 180
            xa = GetRealAngle(ListLine(2).Spt, ListLine(2).EPt)
            If xa >= 180 Then xa -= 180
            Dim StartLegAng, EndLegAng As Double
            ' StartLegAng and EndLegAng are the acute angles, 0 to 90, between the middle stroke and each leg.
            StartLegAng = Math.Abs(ya - za)
            If StartLegAng > 90 Then StartLegAng = 180 - StartLegAng
            EndLegAng = Math.Abs(ya - xa)
            If EndLegAng > 90 Then EndLegAng = 180 - EndLegAng

            ' Distances from each arc centre to the middle stroke chosen earlier, rounded to 0.1
            ' so that nearly equal sides compare equal.
            Dim L1 As Double = Math.Round(GetdisPt_Line(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt, NewEnt(Sign.StartNum).Pc), 1)
            Dim L2 As Double = Math.Round(GetdisPt_Line(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt, NewEnt(Sign.Endnum).Pc), 1)
            ' Size window with Bl = 1: total length over 9.5 and under 15, each centre 2.1 to 3.2
            ' from the middle stroke, their sum 4.2 to 6, and the middle stroke at most 7.4.
            If LS > 9.5 * Bl AndAlso LS < 15 * Bl AndAlso Sign.MidNum <> -1 AndAlso L1 > 2.1 * Bl AndAlso L2 > 2.1 * Bl AndAlso L1 < 3.2 * Bl AndAlso L2 < 3.2 * Bl AndAlso L1 + L2 > 4.2 * Bl AndAlso L1 + L2 < 6 * Bl AndAlso LM <= 7.4 * Bl Then
                '方向标和线段一定在同侧
                Dim L1S = PtToLine(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt, NewEnt(Sign.StartNum).Pc)
                ' PtToLine is signed, so a positive product means both arc centres lie on the same
                ' side of the middle stroke.
                Dim L2S = PtToLine(NewEnt(Sign.MidNum).Spt, NewEnt(Sign.MidNum).EPt, NewEnt(Sign.Endnum).Pc)
                ' The middle stroke must be longer than both legs.
                If ListLine(0).Length < ListLine(1).Length AndAlso ListLine(2).Length < ListLine(1).Length AndAlso L1S * L2S > 0 Then
                    ' Each leg must meet the middle stroke at 50 to 85 degrees, and the two angles
                    ' must sum to 95 to 160.
                    If StartLegAng > 50 AndAlso EndLegAng > 50 AndAlso StartLegAng < 85 AndAlso EndLegAng < 85 AndAlso StartLegAng + EndLegAng < 160 AndAlso StartLegAng + EndLegAng > 95.0 Then
                        ' The order of the leg angles must match the order of the centre
                        ' distances. Example with Bl = 1: StartLegAng 75, EndLegAng 60, L1 2.8 and
                        ' L2 2.4 pass; with L1 2.4 and L2 2.8 the same angles fail.
                        If Math.Round(StartLegAng, 0) > Math.Round(EndLegAng, 0) Then
                            '顺序
                            If L1 > L2 Then
                                bln = True
                            End If
                        ElseIf Math.Round(StartLegAng, 0) < Math.Round(EndLegAng, 0) Then
                            '反序
                            If L1 < L2 Then
                                bln = True
                            End If
                        ElseIf Math.Round(StartLegAng, 0) = Math.Round(EndLegAng, 0) Then
                            ' Equal rounded angles need L1 and L2 to be equal at 0.1 precision.
                            If L1 = L2 Then
                                bln = True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return bln
    End Function
    ''' <summary>
    '''  点到直线的距离是有正负的：|Ax0+By0+C|/√(A^2+B^2)__(其中直线方程为Ax+By+C=0,点坐标(x0,y0))
    ''' </summary>
    ''' <param name="Pt1">直线所用到的点1</param>
    ''' <param name="pt2">直线所用到的点2</param>
    ''' <param name="Pt">所求距离的点</param>
    ''' <returns></returns>
    Public Function PtToLine(ByVal Pt1 As Point3d, ByVal pt2 As Point3d, ByVal Pt As Point3d) As Double
        ' Returns the cross product of pt2−Pt1 and Pt−Pt1 without dividing by the line length. Its
        ' sign tells the side (positive to the left of Pt1→pt2) and its size is the distance times
        ' the line length. Example: line (0,0)→(1,0) and point (0,2) give 2.
        Return (Pt1(1) - pt2(1)) * Pt(0) + (pt2(0) - Pt1(0)) * Pt(1) + Pt1(0) * pt2(1) - pt2(0) * Pt1(1)
    End Function
    ''' <summary>
    '''  已知直线外一点到直线的垂直距离（海伦公式）
    ''' </summary>
    ''' <param name="Pt1">线上第一个点</param>
    ''' <param name="pt2">线上第二个点</param>
    ''' <param name="Pt">所求的点</param>
    ''' <returns></returns>

    Public Function GetdisPt_Line(ByVal Pt1 As Point3d, ByVal pt2 As Point3d, ByVal Pt As Point3d)
        ' Uses Heron's formula for the triangle Pt, Pt1, pt2 and returns its height over side
        ' Pt1–pt2, which is never negative.
        Dim a, b, c, s, area As Double
        a = GetDistance(Pt, Pt1)
        b = GetDistance(Pt, pt2)
        c = GetDistance(Pt1, pt2)
        s = 0.5 * (a + b + c)
        ' A squared area of 1e-8 or less returns 0 before the square root and before dividing by
        ' c. This covers collinear points, coincident line ends and a product pushed negative by
        ' rounding.
        If s * (s - a) * (s - b) * (s - c) <= 1E-08 Then
            Return 0
        End If
        area = Sqrt(s * (s - a) * (s - b) * (s - c))
        ' Height = 2·area/c. Example: Pt1 (0,0), pt2 (4,0) and Pt (0,3) give sides 3, 5, 4, s = 6,
        ' area 6, result 3.
        Return (2 * area / c)
    End Function
End Module
