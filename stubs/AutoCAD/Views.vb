' 这是 AutoCAD 视图、视口、过滤值(Autodesk.AutoCAD.DatabaseServices)的替身：当前视口的中心、宽、高；未缩放时视图
' 覆盖图形范围（宽高比 4:3）。
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DxfCode
        [Operator] = -4
        Start = 0
        BlockName = 2
        LayerName = 8
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer)
            Me.TypeCode = CShort(typeCode)
        End Sub
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ViewTableRecord
        Implements IDisposable
        Public Property CenterPoint As Point2d
        Public Property Width As Double
        Public Property Height As Double
        Public Property Target As Point3d = Point3d.Origin
        Public Property ViewDirection As Vector3d = Vector3d.ZAxis
        Public Property ViewTwist As Double
        ''' <summary>
        ''' Dispose does nothing here, while AutoCAD's ViewTableRecord releases its underlying
        ''' native object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ViewportTableRecord
        Inherits SymbolTableRecord
        Friend Zoomed As Boolean, C As Point2d, W As Double, H As Double
        Public Property Target As Point3d = Point3d.Origin
        Public Property ViewDirection As Vector3d = Vector3d.ZAxis
        Public ReadOnly Property Ucs As CoordinateSystem3d
            Get
                ' Always the world system here; AutoCAD returns the viewport's own UCS.
                Return New CoordinateSystem3d(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
            End Get
        End Property
        ''' <summary>未缩放过时，视图覆盖图形范围，四周留 5%。</summary>
        Private Sub Fit()
            If Zoomed Then Return
            Dim e = Db.ModelExtents
            If e.MinPoint.X > e.MaxPoint.X Then e = New Extents3d(Point3d.Origin, New Point3d(420, 297, 0))
            W = (e.MaxPoint.X - e.MinPoint.X) * 1.1 : H = (e.MaxPoint.Y - e.MinPoint.Y) * 1.1
            If W < H * 4 / 3 Then W = H * 4 / 3 Else H = W * 3 / 4
            C = New Point2d((e.MinPoint.X + e.MaxPoint.X) / 2, (e.MinPoint.Y + e.MaxPoint.Y) / 2)
        End Sub
        Friend Sub SetView(center As Point2d, width As Double, height As Double)
            Db.TransactionManager.Track(Me)
            Zoomed = True : C = center : W = width : H = height
        End Sub
        ''' <summary>
        ''' Read-only here and, until SetView runs, worked out by Fit from the model extents;
        ''' AutoCAD stores these and lets them be set.
        ''' </summary>
        Public ReadOnly Property CenterPoint As Point2d
            Get
                Fit()
                Return C
            End Get
        End Property
        Public ReadOnly Property Width As Double
            Get
                Fit()
                Return W
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Fit()
                Return H
            End Get
        End Property
    End Class

    Partial Public Class Database
        Friend ReadOnly Property ActiveViewport As ViewportTableRecord
            Get
                Dim v = Objects.Values.OfType(Of ViewportTableRecord).FirstOrDefault
                If v Is Nothing Then
                    v = New ViewportTableRecord With {.Name = "*Active"}
                    AddObject(v, Nothing)
                End If
                Return v
            End Get
        End Property
    End Class
End Namespace
