' 这是 AutoCAD 轻量多段线与面域(Autodesk.AutoCAD.DatabaseServices.Polyline / Region)的替身：顶点、凸度、面积、长度、范围、
' 偏移曲线（直线段和圆弧段各自偏移，相邻段在交点处连接）、炸开，以及由闭合曲线生成面域，全部真实计算。
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Computes lightweight polyline and region geometry from lists of 2D vertices and bulges. Seg
    ''' is the shared per-segment helper: it turns a bulge into a sweep angle (4·atan bulge),
    ''' radius, centre, length and signed area. Polyline derives its length, area, extents, explode
    ''' and offset from the Seg list that Segs builds. Region wraps its single stored loop in a
    ''' temporary closed Polyline to get the same results. GetOffsetCurves offsets each Seg, moves
    ''' the shared ends of neighbouring segments to their intersection nearest the original corner,
    ''' and then recomputes bulges with Refit. CreateFromCurves chains loose lines, arcs and open
    ''' polylines end to end, and makes a region from each chain that closes.
    ''' </summary>
    Public Class DoubleCollection
        Inherits List(Of Double)
    End Class

    ''' <summary>一段：直线或圆弧（Ccw 为逆时针），由起点、终点和凸度给出。</summary>
    Friend Class Seg
        Public P1 As Point3d, P2 As Point3d, Bulge As Double
        Public Sub New(p1 As Point3d, p2 As Point3d, bulge As Double)
            Me.P1 = p1 : Me.P2 = p2 : Me.Bulge = bulge
        End Sub
        Public ReadOnly Property IsArc As Boolean
            Get
                Return Bulge <> 0
            End Get
        End Property
        Public ReadOnly Property Chord As Double
            Get
                Return P1.DistanceTo(P2)
            End Get
        End Property
        Public ReadOnly Property Angle As Double
            Get
                Return 4 * Math.Atan(Bulge)
            End Get
        End Property
        Public ReadOnly Property Radius As Double
            Get
                Return Chord / (2 * Math.Abs(Math.Sin(Angle / 2)))
            End Get
        End Property
        Public ReadOnly Property Center As Point3d
            Get
                Dim m = New Point3d((P1.X + P2.X) / 2, (P1.Y + P2.Y) / 2, P1.Z), d = P2 - P1
                Dim k = (1 - Bulge * Bulge) / (4 * Bulge)
                Return New Point3d(m.X - d.Y * k, m.Y + d.X * k, P1.Z)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return If(IsArc, Radius * Math.Abs(Angle), Chord)
            End Get
        End Property
        ''' <summary>带符号面积：弦与原点的三角形加上弓形。</summary>
        Public ReadOnly Property SignedArea As Double
            Get
                Dim a = (P1.X * P2.Y - P2.X * P1.Y) / 2
                If IsArc Then a += Math.Sign(Bulge) * Radius ^ 2 * (Math.Abs(Angle) - Math.Sin(Math.Abs(Angle))) / 2
                Return a
            End Get
        End Property
        Public Function ToCurve() As Curve
            If Not IsArc Then Return New Line(P1, P2)
            Dim c = Center, a1 = Math.Atan2(P1.Y - c.Y, P1.X - c.X), a2 = Math.Atan2(P2.Y - c.Y, P2.X - c.X)
            Return If(Bulge > 0, New Arc(c, Radius, a1, a2), New Arc(c, Radius, a2, a1))
        End Function
        Public Sub AddExtents(ByRef e As Extents3d)
            e.AddPoint(P1) : e.AddPoint(P2)
            If IsArc Then e.AddExtents(ToCurve.Extents)
        End Sub

        ''' <summary>向行进方向右侧偏移 d；圆弧半径变为零或负时返回 Nothing。</summary>
        Public Function Offset(d As Double) As Seg
            If Not IsArc Then
                Dim v = (P2 - P1).GetNormal, n = New Vector3d(v.Y, -v.X, 0) * d
                Return New Seg(P1 + n, P2 + n, 0)
            End If
            Dim c = Center, r = Radius + If(Bulge > 0, d, -d)
            If r <= 0.000000001 Then Return Nothing
            Return New Seg(c + (P1 - c).GetNormal * r, c + (P2 - c).GetNormal * r, Bulge) With {.OffCenter = c, .OffRadius = r}
        End Function
        Public OffCenter As Point3d, OffRadius As Double
        ''' <summary>改变端点后按原方向重算凸度。</summary>
        Public Sub Refit()
            If Not IsArc Then Return
            Dim c = OffCenter, a1 = Math.Atan2(P1.Y - c.Y, P1.X - c.X), a2 = Math.Atan2(P2.Y - c.Y, P2.X - c.X)
            Dim sweep = Arc.Norm(If(Bulge > 0, a2 - a1, a1 - a2))
            If sweep < 0.000000001 Then sweep = 2 * Math.PI
            Bulge = Math.Sign(Bulge) * Math.Tan(sweep / 4)
        End Sub
        ''' <summary>直线、圆弧、圆所在的无限直线或整圆。</summary>
        Friend Shared Function Carrier(e As Entity) As Seg
            Select Case True
                Case TypeOf e Is Line : Return New Seg(CType(e, Line).P1, CType(e, Line).P2, 0)
                Case TypeOf e Is Arc : Dim a = CType(e, Arc) : Return New Seg(a.StartPoint, a.EndPoint, 1) With {.OffCenter = a.C, .OffRadius = a.R}
                Case TypeOf e Is Circle : Dim c = CType(e, Circle) : Return New Seg(c.StartPoint, c.StartPoint, 1) With {.OffCenter = c.C, .OffRadius = c.R}
                Case Else : Return Nothing
            End Select
        End Function
        Friend Function Meets(b As Seg) As List(Of Point3d)
            If Not IsArc AndAlso Not b.IsArc Then
                Dim p = Meet(b, P1)
                Return If(p.HasValue, New List(Of Point3d) From {p.Value}, New List(Of Point3d))
            End If
            If IsArc AndAlso b.IsArc Then Return CircleCircle(OffCenter, OffRadius, b.OffCenter, b.OffRadius)
            If IsArc Then Return LineCircle(b.P1, b.P2, OffCenter, OffRadius)
            Return LineCircle(P1, P2, b.OffCenter, b.OffRadius)
        End Function
        ''' <summary>点是否落在图元本身上（直线段内、圆弧的角度范围内）。</summary>
        Friend Function Holds(p As Point3d, e As Entity) As Boolean
            If TypeOf e Is Line Then Return Math.Abs(P1.DistanceTo(p) + p.DistanceTo(P2) - P1.DistanceTo(P2)) < 0.000001
            If TypeOf e Is Arc Then Dim a = CType(e, Arc) : Return Arc.Norm(Math.Atan2(p.Y - a.C.Y, p.X - a.C.X) - a.A1) <= a.TotalAngle + 0.000000001
            Return True
        End Function
        ''' <summary>本段（所在直线或圆）与下一段的交点中离 near 最近的一个。</summary>
        Public Function Meet(b As Seg, near As Point3d) As Point3d?
            Dim pts As New List(Of Point3d)
            If Not IsArc AndAlso Not b.IsArc Then
                Dim d1 = P2 - P1, d2 = b.P2 - b.P1, den = d1.X * d2.Y - d1.Y * d2.X
                If Math.Abs(den) < 0.000000001 * d1.Length * d2.Length Then Return Nothing
                Dim t = ((b.P1.X - P1.X) * d2.Y - (b.P1.Y - P1.Y) * d2.X) / den
                pts.Add(P1 + d1 * t)
            ElseIf IsArc AndAlso b.IsArc Then
                pts.AddRange(CircleCircle(OffCenter, OffRadius, b.OffCenter, b.OffRadius))
            ElseIf IsArc Then
                pts.AddRange(LineCircle(b.P1, b.P2, OffCenter, OffRadius))
            Else
                pts.AddRange(LineCircle(P1, P2, b.OffCenter, b.OffRadius))
            End If
            If pts.Count = 0 Then Return Nothing
            Return pts.OrderBy(Function(p) p.DistanceTo(near)).First
        End Function
        Private Shared Function LineCircle(a As Point3d, b As Point3d, c As Point3d, r As Double) As List(Of Point3d)
            Dim d = (b - a).GetNormal, f = a - c, t0 = -(f.X * d.X + f.Y * d.Y), h = (f.X * f.X + f.Y * f.Y) - t0 * t0
            Dim res As New List(Of Point3d)
            If h > r * r Then Return res
            Dim s = Math.Sqrt(r * r - h)
            res.Add(a + d * (t0 - s)) : res.Add(a + d * (t0 + s))
            Return res
        End Function
        Private Shared Function CircleCircle(c1 As Point3d, r1 As Double, c2 As Point3d, r2 As Double) As List(Of Point3d)
            Dim res As New List(Of Point3d), v = c2 - c1, d = v.Length
            If d < 0.000000001 OrElse d > r1 + r2 OrElse d < Math.Abs(r1 - r2) Then Return res
            Dim a = (r1 * r1 - r2 * r2 + d * d) / (2 * d), h = Math.Sqrt(Math.Max(0, r1 * r1 - a * a))
            Dim m = c1 + v * (a / d), n = New Vector3d(-v.Y / d, v.X / d, 0)
            res.Add(m + n * h) : res.Add(m - n * h)
            Return res
        End Function
    End Class

    Public Class Polyline
        Inherits Curve
        Friend Verts As New List(Of Point2d)
        Friend Bulges As New List(Of Double)
        Friend IsClosed As Boolean
        Friend Elev As Double
        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Verts.Count
            End Get
        End Property
        Public Overrides Property Closed As Boolean
            Get
                Return IsClosed
            End Get
            Set(value As Boolean)
                Touch() : IsClosed = value
            End Set
        End Property
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            ' startWidth and endWidth are ignored and no widths are stored. AutoCAD's Polyline
            ' keeps per-vertex widths, which GetStartWidthAt and GetEndWidthAt read back.
            Touch() : Verts.Insert(index, pt) : Bulges.Insert(index, bulge)
        End Sub
        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            Touch() : Bulges(index) = bulge
        End Sub
        Public Sub SetPointAt(index As Integer, pt As Point2d)
            Touch() : Verts(index) = pt
        End Sub
        Public Function GetBulgeAt(index As Integer) As Double
            Return Bulges(index)
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(Verts(index).X, Verts(index).Y, Elev)
        End Function
        Friend Function Segs() As List(Of Seg)
            Dim r As New List(Of Seg)
            Dim n = Verts.Count - If(IsClosed, 0, 1)
            For i = 0 To n - 1
                r.Add(New Seg(GetPoint3dAt(i), GetPoint3dAt((i + 1) Mod Verts.Count), Bulges(i)))
            Next
            Return r
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
            Set(value As Point3d)
                SetPointAt(0, New Point2d(value.X, value.Y))
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return If(IsClosed, GetPoint3dAt(0), GetPoint3dAt(Verts.Count - 1))
            End Get
            Set(value As Point3d)
                SetPointAt(Verts.Count - 1, New Point2d(value.X, value.Y))
            End Set
        End Property
        Public Overrides ReadOnly Property Length As Double
            Get
                Return Segs.Sum(Function(s) s.Length)
            End Get
        End Property
        ''' <summary>面积按闭合计算（末点连回起点），取正值。</summary>
        Public Overrides ReadOnly Property Area As Double
            Get
                Dim s = Segs()
                If Not IsClosed AndAlso Verts.Count > 1 Then s.Add(New Seg(EndPoint, StartPoint, 0))
                Return Math.Abs(s.Sum(Function(x) x.SignedArea))
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            For i = 0 To Verts.Count - 1
                Dim p = GetPoint3dAt(i).TransformBy(m)
                ' Only the transformed X and Y are kept, so Elev stays unchanged under a transform
                ' that moves along Z. In AutoCAD, such a move changes the polyline's elevation.
                Verts(i) = New Point2d(p.X, p.Y)
                If m.IsMirror Then Bulges(i) = -Bulges(i)
            Next
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Dim e = Extents3d.Empty
            For i = 0 To Verts.Count - 1
                e.AddPoint(GetPoint3dAt(i))
            Next
            For Each s In Segs()
                s.AddExtents(e)
            Next
            Return e
        End Function
        Public Overrides Sub Explode(result As DBObjectCollection)
            For Each s In Segs()
                result.Add(Styled(s.ToCurve))
            Next
        End Sub

        ''' <summary>每段向右偏移 d（法向 +Z），相邻段在交点处连接；不成曲线时返回空集合。</summary>
        Public Function GetOffsetCurves(d As Double) As DBObjectCollection
            Dim res As New DBObjectCollection
            Dim src = Segs(), offs As New List(Of Seg), corners As New List(Of Point3d)
            For Each s In src
                Dim o = s.Offset(d)
                If o IsNot Nothing Then offs.Add(o) : corners.Add(s.P2)
            Next
            If offs.Count = 0 Then Return res
            Dim last = If(IsClosed, offs.Count - 1, offs.Count - 2)
            Dim pl As New Polyline With {.IsClosed = IsClosed, .Elev = Elev}
            Styled(pl)
            Dim joined As New List(Of Seg)
            For i = 0 To offs.Count - 1
                joined.Add(offs(i))
            Next
            For i = 0 To last
                Dim a = joined(i), b = joined((i + 1) Mod joined.Count)
                If a.P2.IsEqualTo(b.P1) Then Continue For
                Dim x = a.Meet(b, corners(i))
                If x.HasValue Then
                    a.P2 = x.Value : b.P1 = x.Value
                End If
            Next
            For Each s In joined
                s.Refit()
            Next
            For Each s In joined
                pl.Verts.Add(New Point2d(s.P1.X, s.P1.Y)) : pl.Bulges.Add(s.Bulge)
                If Not IsClosed Then
                    Dim k = joined.IndexOf(s)
                    If k < joined.Count - 1 AndAlso Not s.P2.IsEqualTo(joined(k + 1).P1) Then
                        pl.Verts.Add(New Point2d(s.P2.X, s.P2.Y)) : pl.Bulges.Add(0)
                    End If
                End If
            Next
            If Not IsClosed Then pl.Verts.Add(New Point2d(joined.Last.P2.X, joined.Last.P2.Y)) : pl.Bulges.Add(0)
            res.Add(pl)
            Return res
        End Function
    End Class

    ''' <summary>面域：一条闭合边界，以顶点和凸度存储（圆存为两段半圆）。</summary>
    Public Class Region
        Inherits Entity
        ''' <summary>
        ''' Only one boundary loop is stored, so inner loops (holes) cannot be represented. AutoCAD
        ''' regions can have inner loops.
        ''' </summary>
        Friend Verts As New List(Of Point2d)
        Friend Bulges As New List(Of Double)
        Friend Overrides ReadOnly Property DxfName As String = "REGION"
        Private Function Boundary() As Polyline
            Return New Polyline With {.Verts = Verts, .Bulges = Bulges, .IsClosed = True}
        End Function
        Public ReadOnly Property Area As Double
            Get
                Return Boundary.Area
            End Get
        End Property
        Public ReadOnly Property Perimeter As Double
            Get
                Return Boundary.Length
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            Boundary.Transform(m)
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Return Boundary.Extents
        End Function
        ''' <summary>边界曲线；由圆生成的面域（两段同圆心的半圆）炸开为圆。</summary>
        Public Overrides Sub Explode(result As DBObjectCollection)
            Dim segs = Boundary.Segs
            If segs.Count = 2 AndAlso segs.All(Function(s) Math.Abs(s.Bulge) = 1) AndAlso segs(0).Bulge = segs(1).Bulge Then
                result.Add(Styled(New Circle(segs(0).Center, Vector3d.ZAxis, segs(0).Radius)))
                Return
            End If
            For Each s In segs
                result.Add(Styled(s.ToCurve))
            Next
        End Sub

        ''' <summary>每条闭合曲线一个面域；首尾相接的直线和圆弧连成闭环也成一个面域。</summary>
        Public Shared Function CreateFromCurves(curves As DBObjectCollection) As DBObjectCollection
            Dim res As New DBObjectCollection, open As New List(Of Seg)
            For Each o In curves
                If TypeOf o Is Circle Then
                    Dim c = CType(o, Circle)
                    res.Add(c.Styled(New Region With {.Verts = New List(Of Point2d) From {New Point2d(c.C.X + c.R, c.C.Y), New Point2d(c.C.X - c.R, c.C.Y)}, .Bulges = New List(Of Double) From {1, 1}}))
                ElseIf TypeOf o Is Polyline AndAlso (CType(o, Polyline).IsClosed OrElse CType(o, Polyline).StartPoint.IsEqualTo(CType(o, Polyline).EndPoint)) Then
                    Dim p = CType(o, Polyline)
                    Dim r = p.Styled(New Region With {.Verts = New List(Of Point2d)(p.Verts), .Bulges = New List(Of Double)(p.Bulges)})
                    If Not p.IsClosed Then r.Verts.RemoveAt(r.Verts.Count - 1) : r.Bulges.RemoveAt(r.Bulges.Count - 1)
                    res.Add(r)
                ElseIf TypeOf o Is Polyline Then
                    open.AddRange(CType(o, Polyline).Segs)
                ElseIf TypeOf o Is Line Then
                    open.Add(New Seg(CType(o, Line).P1, CType(o, Line).P2, 0))
                ElseIf TypeOf o Is Arc Then
                    Dim a = CType(o, Arc)
                    open.Add(New Seg(a.StartPoint, a.EndPoint, Math.Tan(a.TotalAngle / 4)))
                End If
            Next
            While open.Count > 0
                Dim chain As New List(Of Seg) From {open(0)}
                open.RemoveAt(0)
                Do
                    Dim tail = chain.Last.P2
                    Dim nx = open.FirstOrDefault(Function(s) s.P1.IsEqualTo(tail) OrElse s.P2.IsEqualTo(tail))
                    If nx Is Nothing Then Exit Do
                    open.Remove(nx)
                    If Not nx.P1.IsEqualTo(tail) Then nx = New Seg(nx.P2, nx.P1, -nx.Bulge)
                    chain.Add(nx)
                Loop
                If chain.Last.P2.IsEqualTo(chain(0).P1) Then
                    res.Add(New Region With {.Verts = chain.Select(Function(s) New Point2d(s.P1.X, s.P1.Y)).ToList, .Bulges = chain.Select(Function(s) s.Bulge).ToList})
                End If
            End While
            If res.Count = 0 AndAlso curves.Count > 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput")
            Return res
        End Function
    End Class
End Namespace
