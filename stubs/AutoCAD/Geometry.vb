' 这是 AutoCAD 几何库(Autodesk.AutoCAD.Geometry)的替身：只有插件调用到的类型和成员，按平面/三维解析几何真实计算。
Namespace Autodesk.AutoCAD.Geometry

    Public Class Tolerance
        Public Shared ReadOnly Property [Global] As New Tolerance
        Public ReadOnly Property EqualPoint As Double = 0.0000000001
    End Class

    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & ")"
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Shared ReadOnly XAxis As New Vector3d(1, 0, 0), YAxis As New Vector3d(0, 1, 0), ZAxis As New Vector3d(0, 0, 1)
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Dim l = Length
            Return If(l = 0, Me, New Vector3d(X / l, Y / l, Z / l))
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        ''' <summary>两向量之间的夹角，0 到 π。</summary>
        Public Function GetAngleTo(v As Vector3d) As Double
            Return Math.Atan2(CrossProduct(v).Length, DotProduct(v))
        End Function
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.Apply(X, Y, Z, 0).ToVector
        End Function
        Public Shared Operator *(d As Double, v As Vector3d) As Vector3d
            Return New Vector3d(d * v.X, d * v.Y, d * v.Z)
        End Operator
        Public Shared Operator *(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(d * v.X, d * v.Y, d * v.Z)
        End Operator
        Public Shared Operator /(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.X / d, v.Y / d, v.Z / d)
        End Operator
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & "," & Z & ")"
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Shared ReadOnly Origin As New Point3d(0, 0, 0)
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Sub New(xyz As Double())
            Me.New(xyz(0), xyz(1), If(xyz.Length > 2, xyz(2), 0))
        End Sub
        Default Public ReadOnly Property Item(i As Integer) As Double
            Get
                Return {X, Y, Z}(i)
            End Get
        End Property
        Public ReadOnly Property Coordinate(i As Integer) As Double
            Get
                Return Me(i)
            End Get
        End Property
        Public Function DistanceTo(p As Point3d) As Double
            Return (p - Me).Length
        End Function
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return p - Me
        End Function
        Public Function Add(v As Vector3d) As Point3d
            Return Me + v
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(X, Y, Z, 1).ToPoint
        End Function
        Public Function IsEqualTo(p As Point3d) As Boolean
            Return DistanceTo(p) <= Tolerance.[Global].EqualPoint
        End Function
        Public Function ToArray() As Double()
            Return {X, Y, Z}
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & "," & Z & ")"
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(s As Double)
            Me.New(s, s, s)
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Class Point3dCollection
        Inherits List(Of Point3d)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure CoordinateSystem3d
        Public ReadOnly Property Origin As Point3d
        Public ReadOnly Property Xaxis As Vector3d
        Public ReadOnly Property Yaxis As Vector3d
        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return Xaxis.CrossProduct(Yaxis)
            End Get
        End Property
        Public Sub New(o As Point3d, x As Vector3d, y As Vector3d)
            Origin = o : Xaxis = x : Yaxis = y
        End Sub
    End Structure

    Public Class Line3d
        Implements IDisposable
        Public ReadOnly StartPoint As Point3d, EndPoint As Point3d
        Public Sub New(p1 As Point3d, p2 As Point3d)
            StartPoint = p1 : EndPoint = p2
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>过三点的圆弧：圆心与半径由三点的外接圆求得。</summary>
    Public Class CircularArc3d
        Implements IDisposable
        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Radius As Double
        ''' <summary>
        ''' Only the X and Y of the three points enter the calculation, and the center takes its Z
        ''' from p1, so the circle is fitted in the XY projection; AutoCAD's CircularArc3d fits the
        ''' circle in the plane through the three points, whatever its orientation.
        ''' </summary>
        Public Sub New(p1 As Point3d, p2 As Point3d, p3 As Point3d)
            Dim d = 2 * (p1.X * (p2.Y - p3.Y) + p2.X * (p3.Y - p1.Y) + p3.X * (p1.Y - p2.Y))
            If Math.Abs(d) < 0.000000000001 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
            Dim s1 = p1.X ^ 2 + p1.Y ^ 2, s2 = p2.X ^ 2 + p2.Y ^ 2, s3 = p3.X ^ 2 + p3.Y ^ 2
            Center = New Point3d((s1 * (p2.Y - p3.Y) + s2 * (p3.Y - p1.Y) + s3 * (p1.Y - p2.Y)) / d,
                                 (s1 * (p3.X - p2.X) + s2 * (p1.X - p3.X) + s3 * (p2.X - p1.X)) / d, p1.Z)
            Radius = Center.DistanceTo(p1)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>4×4 齐次变换矩阵（行主序）。</summary>
    Public Structure Matrix3d
        Private ReadOnly m As Double()
        Public Sub New(values As Double())
            m = values
        End Sub
        Private ReadOnly Property V As Double()
            Get
                Return If(m, {1.0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property
        Default Public ReadOnly Property Item(r As Integer, c As Integer) As Double
            Get
                Return V(r * 4 + c)
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(Nothing)
            End Get
        End Property
        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Double()
            Dim a = V
            Return {a(0) * x + a(1) * y + a(2) * z + a(3) * w, a(4) * x + a(5) * y + a(6) * z + a(7) * w, a(8) * x + a(9) * y + a(10) * z + a(11) * w}
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(15) As Double, x = a.V, y = b.V
            For i = 0 To 3
                For j = 0 To 3
                    For k = 0 To 3
                        r(i * 4 + j) += x(i * 4 + k) * y(k * 4 + j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d({1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function
        Public Shared Function Scaling(s As Double, c As Point3d) As Matrix3d
            Return New Matrix3d({s, 0, 0, c.X * (1 - s), 0, s, 0, c.Y * (1 - s), 0, 0, s, c.Z * (1 - s), 0, 0, 0, 1})
        End Function
        ''' <summary>绕过 c 点、方向 axis 的轴旋转 angle（右手法则）。</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, c As Point3d) As Matrix3d
            Dim u = axis.GetNormal, co = Math.Cos(angle), si = Math.Sin(angle), t = 1 - co
            Dim r As New Matrix3d({t * u.X * u.X + co, t * u.X * u.Y - si * u.Z, t * u.X * u.Z + si * u.Y, 0,
                                   t * u.X * u.Y + si * u.Z, t * u.Y * u.Y + co, t * u.Y * u.Z - si * u.X, 0,
                                   t * u.X * u.Z - si * u.Y, t * u.Y * u.Z + si * u.X, t * u.Z * u.Z + co, 0, 0, 0, 0, 1})
            Return Displacement(c - Point3d.Origin) * r * Displacement(Point3d.Origin - c)
        End Function
        ''' <summary>关于一条直线的镜像（在直线与 Z 轴所成的平面内）。</summary>
        Public Shared Function Mirroring(l As Line3d) As Matrix3d
            Dim d = l.StartPoint.GetVectorTo(l.EndPoint).GetNormal, p = l.StartPoint
            Dim a = d.X * d.X - d.Y * d.Y, b = 2 * d.X * d.Y
            Dim r As New Matrix3d({a, b, 0, 0, b, -a, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            Return Displacement(p - Point3d.Origin) * r * Displacement(Point3d.Origin - p)
        End Function
        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Dim z = normal.GetNormal
            If Math.Abs(z.X) < 1 / 64 AndAlso Math.Abs(z.Y) < 1 / 64 Then Return If(z.Z >= 0, Identity, Mirroring(New Line3d(Point3d.Origin, New Point3d(1, 0, 0))))
            Dim x = Vector3d.ZAxis.CrossProduct(z).GetNormal, y = z.CrossProduct(x)
            Return New Matrix3d({x.X, y.X, z.X, 0, x.Y, y.Y, z.Y, 0, x.Z, y.Z, z.Z, 0, 0, 0, 0, 1})
        End Function
        Public Function Inverse() As Matrix3d
            ' 仿射矩阵求逆：上 3×3 用伴随矩阵，平移取反。
            Dim a = V
            Dim det = a(0) * (a(5) * a(10) - a(6) * a(9)) - a(1) * (a(4) * a(10) - a(6) * a(8)) + a(2) * (a(4) * a(9) - a(5) * a(8))
            Dim r = {(a(5) * a(10) - a(6) * a(9)) / det, (a(2) * a(9) - a(1) * a(10)) / det, (a(1) * a(6) - a(2) * a(5)) / det, 0.0,
                     (a(6) * a(8) - a(4) * a(10)) / det, (a(0) * a(10) - a(2) * a(8)) / det, (a(2) * a(4) - a(0) * a(6)) / det, 0.0,
                     (a(4) * a(9) - a(5) * a(8)) / det, (a(1) * a(8) - a(0) * a(9)) / det, (a(0) * a(5) - a(1) * a(4)) / det, 0.0, 0, 0, 0, 1}
            For i = 0 To 2
                r(i * 4 + 3) = -(r(i * 4) * a(3) + r(i * 4 + 1) * a(7) + r(i * 4 + 2) * a(11))
            Next
            Return New Matrix3d(r)
        End Function
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(Point3d.Origin.TransformBy(Me), Vector3d.XAxis.TransformBy(Me), Vector3d.YAxis.TransformBy(Me))
            End Get
        End Property
        ''' <summary>变换对长度的缩放比例（平面内）。</summary>
        Friend ReadOnly Property ScaleFactor As Double
            Get
                Return Math.Sqrt(Math.Abs(V(0) * V(5) - V(1) * V(4)))
            End Get
        End Property
        Friend ReadOnly Property IsMirror As Boolean
            Get
                Return V(0) * V(5) - V(1) * V(4) < 0
            End Get
        End Property
    End Structure

    Friend Module ArrayExt
        <System.Runtime.CompilerServices.Extension>
        Function ToPoint(a As Double()) As Point3d
            Return New Point3d(a(0), a(1), a(2))
        End Function
        <System.Runtime.CompilerServices.Extension>
        Function ToVector(a As Double()) As Vector3d
            Return New Vector3d(a(0), a(1), a(2))
        End Function
    End Module
End Namespace
