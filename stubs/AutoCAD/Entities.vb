' 这是 AutoCAD 图元(Autodesk.AutoCAD.DatabaseServices)的替身之二：插件用到的图元类型，几何（范围、面积、长度、变换、偏移、
' 面域、炸开）都按图元数据真实计算。
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight025 = 25
        LineWeight040 = 40
        LineWeight060 = 60
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String
        Friend Sub New(name As String, dxf As String)
            Me.Name = name : DxfName = dxf
        End Sub
    End Class

    Public Structure Extents3d
        Public MinPoint As Point3d, MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
        Public Sub AddPoint(p As Point3d)
            MinPoint = New Point3d(Math.Min(MinPoint.X, p.X), Math.Min(MinPoint.Y, p.Y), Math.Min(MinPoint.Z, p.Z))
            MaxPoint = New Point3d(Math.Max(MaxPoint.X, p.X), Math.Max(MaxPoint.Y, p.Y), Math.Max(MaxPoint.Z, p.Z))
        End Sub
        Public Sub AddExtents(e As Extents3d)
            AddPoint(e.MinPoint) : AddPoint(e.MaxPoint)
        End Sub
        ''' <summary>变换后的各角点的范围。</summary>
        Public Sub TransformBy(m As Matrix3d)
            Dim a = MinPoint, b = MaxPoint
            Dim r = FromPoints({a, b, New Point3d(a.X, b.Y, a.Z), New Point3d(b.X, a.Y, a.Z)}.Select(Function(p) p.TransformBy(m)))
            MinPoint = r.MinPoint : MaxPoint = r.MaxPoint
        End Sub
        Friend Shared Function Empty() As Extents3d
            Return New Extents3d(New Point3d(1.0E+20, 1.0E+20, 1.0E+20), New Point3d(-1.0E+20, -1.0E+20, -1.0E+20))
        End Function
        Friend Shared Function FromPoints(pts As IEnumerable(Of Point3d)) As Extents3d
            Dim e = Empty()
            For Each p In pts
                e.AddPoint(p)
            Next
            Return e
        End Function
    End Structure

    Public Class HyperLink
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property SubLocation As String = ""
    End Class

    ''' <summary>图元的超链接，存为 名称、说明、子位置 三个一组的字符串。</summary>
    Public Class HyperLinkCollection
        Private ReadOnly Owner As Entity
        Friend Sub New(e As Entity)
            Owner = e
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Owner.Links.Count \ 3
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As HyperLink
            Get
                Return New HyperLink With {.Name = Owner.Links(3 * i), .Description = Owner.Links(3 * i + 1), .SubLocation = Owner.Links(3 * i + 2)}
            End Get
        End Property
        Public Sub RemoveAt(i As Integer)
            Owner.Touch()
            Owner.Links.RemoveRange(3 * i, 3)
        End Sub
        Public Sub Insert(i As Integer, l As HyperLink)
            Owner.Touch()
            Owner.Links.InsertRange(3 * i, {l.Name, l.Description, l.SubLocation})
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Friend LayerName As String = "0"
        Friend ColorIdx As Short = 256
        Friend LinetypeName As String = "ByLayer"
        Friend LtScale As Double = 1
        Friend Weight As LineWeight = LineWeight.ByLayer
        Friend Links As New List(Of String)
        <Transient> Friend Highlighted As Boolean

        Friend MustOverride ReadOnly Property DxfName As String
        Friend MustOverride Sub Transform(m As Matrix3d)
        Friend MustOverride Function Extents() As Extents3d

        ''' <summary>改动前记下原状（事务回滚用）。</summary>
        Friend Sub Touch()
            If Db IsNot Nothing Then Db.TransactionManager.Track(Me)
        End Sub
        Public Property Layer As String
            Get
                Return LayerName
            End Get
            Set(value As String)
                Touch() : LayerName = value
            End Set
        End Property
        Public Property Color As Colors.Color
            Get
                ' Colors come back as plain ACI indexes in this stub: the setter keeps only
                ' value.ColorIndex, so an RGB or color-book color set on an entity is lost,
                ' whereas AutoCAD keeps the full color.
                Return Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, ColorIdx)
            End Get
            Set(value As Colors.Color)
                Touch() : ColorIdx = value.ColorIndex
            End Set
        End Property
        Public Property Linetype As String
            Get
                Return LinetypeName
            End Get
            Set(value As String)
                Touch() : LinetypeName = value
            End Set
        End Property
        Public Property LinetypeScale As Double
            Get
                Return LtScale
            End Get
            Set(value As Double)
                Touch() : LtScale = value
            End Set
        End Property
        Public Property LineWeight As LineWeight
            Get
                Return Weight
            End Get
            Set(value As LineWeight)
                Touch() : Weight = value
            End Set
        End Property
        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                Return New HyperLinkCollection(Me)
            End Get
        End Property
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim e = Extents()
                If e.MinPoint.X > e.MaxPoint.X Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidExtents")
                Return e
            End Get
        End Property
        Public ReadOnly Property Bounds As Extents3d?
            Get
                Dim e = Extents()
                If e.MinPoint.X > e.MaxPoint.X Then Return Nothing
                Return e
            End Get
        End Property
        ''' <summary>
        ''' Unlike AutoCAD, this stub does not check that the entity is open for write before
        ''' changing it; Touch only records the prior state, and only when the entity belongs to a
        ''' database.
        ''' </summary>
        Public Sub TransformBy(m As Matrix3d)
            Touch() : Transform(m)
        End Sub
        Public Function GetTransformedCopy(m As Matrix3d) As Entity
            Dim c = CType(Clone(), Entity)
            c.Transform(m)
            Return c
        End Function
        ''' <summary>不在任何数据库中的副本。</summary>
        Public Function Clone() As Object
            Dim c = CType(CopyState(), Entity)
            c.Db = Nothing : c.H = 0 : c.Owner = 0 : c.Kids = New List(Of Long)
            Return c
        End Function
        ''' <summary>
        ''' Highlight and Unhighlight only flip a flag here, while AutoCAD redraws the entity
        ''' highlighted on screen.
        ''' </summary>
        Public Sub Highlight()
            Highlighted = True
        End Sub
        Public Sub Unhighlight()
            Highlighted = False
        End Sub
        ''' <summary>直线、圆弧、圆之间的交点；不延伸的一方只取落在其上的点。</summary>
        Public Sub IntersectWith(other As Entity, mode As Intersect, points As Point3dCollection, thisGsMarker As IntPtr, otherGsMarker As IntPtr)
            Dim a = Seg.Carrier(Me), b = Seg.Carrier(other)
            If a Is Nothing OrElse b Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            For Each p In a.Meets(b)
                If (mode = Intersect.ExtendThis OrElse mode = Intersect.ExtendBoth OrElse a.Holds(p, Me)) AndAlso
                   (mode = Intersect.ExtendArgument OrElse mode = Intersect.ExtendBoth OrElse b.Holds(p, other)) Then points.Add(p)
            Next
        End Sub
        Public Overridable Sub Explode(result As DBObjectCollection)
            Throw New Runtime.Exception(ErrorStatus.NotApplicable, "eNotApplicable")
        End Sub
        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return a IsNot b
        End Operator
        ''' <summary>给新对象复制本图元的图层、颜色等通用属性。</summary>
        Friend Function Styled(Of T As Entity)(e As T) As T
            e.LayerName = LayerName : e.ColorIdx = ColorIdx : e.LinetypeName = LinetypeName : e.LtScale = LtScale : e.Weight = Weight
            Return e
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride Property StartPoint As Point3d
        Public MustOverride Property EndPoint As Point3d
        Public MustOverride ReadOnly Property Length As Double
        Public Overridable ReadOnly Property Area As Double
            Get
                Return 0
            End Get
        End Property
        Public Overridable Property Closed As Boolean
            Get
                Return StartPoint.IsEqualTo(EndPoint)
            End Get
            Set(value As Boolean)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Friend Nrm As Vector3d = Vector3d.ZAxis
        Public Property Normal As Vector3d
            Get
                Return Nrm
            End Get
            Set(value As Vector3d)
                Touch() : Nrm = value
            End Set
        End Property
    End Class

    Public Class Line
        Inherits Curve
        Friend P1 As Point3d, P2 As Point3d
        Public Sub New()
        End Sub
        Public Sub New(p1 As Point3d, p2 As Point3d)
            Me.P1 = p1 : Me.P2 = p2
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "LINE"
        Public Overrides Property StartPoint As Point3d
            Get
                Return P1
            End Get
            Set(value As Point3d)
                Touch() : P1 = value
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return P2
            End Get
            Set(value As Point3d)
                Touch() : P2 = value
            End Set
        End Property
        Public Overrides ReadOnly Property Length As Double
            Get
                Return P1.DistanceTo(P2)
            End Get
        End Property
        Public ReadOnly Property Angle As Double
            Get
                Dim a = Math.Atan2(P2.Y - P1.Y, P2.X - P1.X)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            P1 = P1.TransformBy(m) : P2 = P2.TransformBy(m)
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Return Extents3d.FromPoints({P1, P2})
        End Function
    End Class

    Public Class Circle
        Inherits Curve
        Friend C As Point3d, R As Double
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The normal argument is ignored in this stub, so the circle keeps the Z axis as its
        ''' normal and its geometry lies parallel to the XY plane; AutoCAD stores and uses the given
        ''' normal.
        ''' </summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            C = center : R = radius
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"
        Public Property Center As Point3d
            Get
                Return C
            End Get
            Set(value As Point3d)
                Touch() : C = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return R
            End Get
            Set(value As Double)
                Touch() : R = value
            End Set
        End Property
        Public Overrides Property StartPoint As Point3d
            Get
                Return New Point3d(C.X + R, C.Y, C.Z)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return StartPoint
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Public Overrides ReadOnly Property Length As Double
            Get
                Return 2 * Math.PI * R
            End Get
        End Property
        Public ReadOnly Property Circumference As Double
            Get
                Return Length
            End Get
        End Property
        Public Overrides ReadOnly Property Area As Double
            Get
                Return Math.PI * R * R
            End Get
        End Property
        ''' <summary>
        ''' The normal is not transformed here, and there is no check for non-uniform scaling, which
        ''' AutoCAD rejects for circles; the radius is simply scaled by the in-plane ScaleFactor.
        ''' </summary>
        Friend Overrides Sub Transform(m As Matrix3d)
            C = C.TransformBy(m) : R *= m.ScaleFactor
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Return New Extents3d(New Point3d(C.X - R, C.Y - R, C.Z), New Point3d(C.X + R, C.Y + R, C.Z))
        End Function
    End Class

    Public Class Arc
        Inherits Curve
        Friend C As Point3d, R As Double, A1 As Double, A2 As Double
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            C = center : R = radius : A1 = Norm(startAngle) : A2 = Norm(endAngle)
        End Sub
        ''' <summary>
        ''' As in Circle, the normal is dropped here, while AutoCAD builds the arc in the plane of
        ''' that normal.
        ''' </summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, radius, startAngle, endAngle)
        End Sub
        Friend Shared Function Norm(a As Double) As Double
            a = a Mod (2 * Math.PI)
            Return If(a < 0, a + 2 * Math.PI, a)
        End Function
        Friend Overrides ReadOnly Property DxfName As String = "ARC"
        Public Property Center As Point3d
            Get
                Return C
            End Get
            Set(value As Point3d)
                Touch() : C = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return R
            End Get
            Set(value As Double)
                Touch() : R = value
            End Set
        End Property
        Public Property StartAngle As Double
            Get
                Return A1
            End Get
            Set(value As Double)
                Touch() : A1 = Norm(value)
            End Set
        End Property
        Public Property EndAngle As Double
            Get
                Return A2
            End Get
            Set(value As Double)
                Touch() : A2 = Norm(value)
            End Set
        End Property
        Public ReadOnly Property TotalAngle As Double
            Get
                Dim t = A2 - A1
                Return If(t <= 0, t + 2 * Math.PI, t)
            End Get
        End Property
        Friend Function PointAt(a As Double) As Point3d
            Return New Point3d(C.X + R * Math.Cos(a), C.Y + R * Math.Sin(a), C.Z)
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return PointAt(A1)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return PointAt(A2)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Public Overrides ReadOnly Property Length As Double
            Get
                Return R * TotalAngle
            End Get
        End Property
        ''' <summary>弧与其弦围成的弓形面积。</summary>
        Public Overrides ReadOnly Property Area As Double
            Get
                Return R * R * (TotalAngle - Math.Sin(TotalAngle)) / 2
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            Dim s = StartPoint.TransformBy(m), e = EndPoint.TransformBy(m)
            C = C.TransformBy(m) : R *= m.ScaleFactor
            If m.IsMirror Then
                Dim t = s : s = e : e = t
            End If
            A1 = Norm(Math.Atan2(s.Y - C.Y, s.X - C.X)) : A2 = Norm(Math.Atan2(e.Y - C.Y, e.X - C.X))
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Dim pts As New List(Of Point3d) From {StartPoint, EndPoint}
            For k = 0 To 3
                Dim a = k * Math.PI / 2
                If Norm(a - A1) <= TotalAngle Then pts.Add(PointAt(a))
            Next
            Return Extents3d.FromPoints(pts)
        End Function
    End Class

    Public Class Ellipse
        Inherits Curve
        Friend C As Point3d, Major As Vector3d, Ratio As Double = 1, P1 As Double, P2 As Double = 2 * Math.PI
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The normal argument is ignored here, and MinorAxis is always derived in the XY plane
        ''' from the major axis, whereas AutoCAD orients the ellipse by the given normal.
        ''' </summary>
        Public Sub New(center As Point3d, normal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            C = center : Major = majorAxis : Ratio = radiusRatio : P1 = startAngle : P2 = endAngle
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "ELLIPSE"
        Public ReadOnly Property Center As Point3d
            Get
                Return C
            End Get
        End Property
        Public ReadOnly Property MinorAxis As Vector3d
            Get
                Return New Vector3d(-Major.Y, Major.X, 0) * Ratio
            End Get
        End Property
        Public ReadOnly Property MajorRadius As Double
            Get
                Return Major.Length
            End Get
        End Property
        Public ReadOnly Property MinorRadius As Double
            Get
                Return Major.Length * Ratio
            End Get
        End Property
        Public ReadOnly Property StartAngle As Double
            Get
                Return P1
            End Get
        End Property
        Public ReadOnly Property EndAngle As Double
            Get
                Return P2
            End Get
        End Property
        Friend ReadOnly Property Sweep As Double
            Get
                Dim t = P2 - P1
                Return If(t <= 0, t + 2 * Math.PI, t)
            End Get
        End Property
        Friend Function PointAt(t As Double) As Point3d
            Return C + Major * Math.Cos(t) + MinorAxis * Math.Sin(t)
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return PointAt(P1)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return PointAt(P2)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        ''' <summary>
        ''' Length is approximated by summing 2000 chords, so it comes out slightly below the true
        ''' arc length that AutoCAD returns.
        ''' </summary>
        Public Overrides ReadOnly Property Length As Double
            Get
                Dim n = 2000, s = 0.0, p = PointAt(P1)
                For i = 1 To n
                    Dim q = PointAt(P1 + Sweep * i / n)
                    s += p.DistanceTo(q) : p = q
                Next
                Return s
            End Get
        End Property
        Public Overrides ReadOnly Property Area As Double
            Get
                Return Math.PI * MajorRadius * MinorRadius * Sweep / (2 * Math.PI)
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            C = C.TransformBy(m) : Major = Major.TransformBy(m)
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Dim pts As New List(Of Point3d) From {StartPoint, EndPoint}
            Dim mi = MinorAxis
            For Each t0 In {Math.Atan2(mi.X, Major.X), Math.Atan2(mi.Y, Major.Y)}
                For k = 0 To 1
                    Dim t = t0 + k * Math.PI
                    If Arc.Norm(t - P1) <= Sweep Then pts.Add(PointAt(t))
                Next
            Next
            Return Extents3d.FromPoints(pts)
        End Function
    End Class
End Namespace
