' 这是 AutoCAD 文字、块参照、属性和标注(Autodesk.AutoCAD.DatabaseServices)的替身：文字范围按 字高×宽度因子×字数 计算，
' 块参照的范围和炸开按块定义经插入变换真实计算，标注的测量值由其定义点算出。
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class DBPoint
        Inherits Entity
        Friend P As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "POINT"
        Friend Overrides Sub Transform(m As Matrix3d)
            P = P.TransformBy(m)
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Return Extents3d.FromPoints({P})
        End Function
    End Class

    Public Class DBText
        Inherits Entity
        Friend Pos As Point3d, Align As Point3d, H As Double = 2.5, WF As Double = 1, Rot As Double, Text As String = ""
        Friend HMode As TextHorizontalMode, VMode As TextVerticalMode, Style As Long
        Friend Overrides ReadOnly Property DxfName As String = "TEXT"
        Public Property TextString As String
            Get
                Return Text
            End Get
            Set(value As String)
                Touch() : Text = value
            End Set
        End Property
        Public Property Height As Double
            Get
                Return H
            End Get
            Set(value As Double)
                Touch() : H = value
            End Set
        End Property
        Public Property WidthFactor As Double
            Get
                Return WF
            End Get
            Set(value As Double)
                Touch() : WF = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return Rot
            End Get
            Set(value As Double)
                Touch() : Rot = value
            End Set
        End Property
        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return HMode
            End Get
            Set(value As TextHorizontalMode)
                Touch() : HMode = value
            End Set
        End Property
        Public Property VerticalMode As TextVerticalMode
            Get
                Return VMode
            End Get
            Set(value As TextVerticalMode)
                Touch() : VMode = value
            End Set
        End Property
        Public Property TextStyleId As ObjectId
            Get
                Return New ObjectId(Db, Style)
            End Get
            Set(value As ObjectId)
                Touch() : Style = value.H
            End Set
        End Property
        Friend ReadOnly Property IsLeftBase As Boolean
            Get
                Return HMode = TextHorizontalMode.TextLeft AndAlso VMode = TextVerticalMode.TextBase
            End Get
        End Property
        Friend ReadOnly Property TextWidth As Double
            Get
                ' Every character counts as one text height times the width factor; AutoCAD
                ' measures the actual glyphs of the font, so text widths and extents here differ
                ' from AutoCAD's.
                Return H * WF * Len(Text)
            End Get
        End Property
        ''' <summary>左下基点：左对齐时即 Position，否则由对齐点和文字宽高推出。</summary>
        Public Property Position As Point3d
            Get
                If IsLeftBase Then Return Pos
                ' Aligned and fit text get no horizontal shift, so Position comes back as the
                ' alignment point, while AutoCAD keeps the start point there; bottom alignment is
                ' treated the same as baseline.
                Dim dx = -TextWidth * Choose(CInt(HMode) + 1, 0, 0.5, 1, 0, 0.5, 0)
                Dim dy = -H * Choose(CInt(VMode) + 1, 0, 0, 0.5, 1)
                If HMode = TextHorizontalMode.TextMid Then dy = -H / 2
                Return Align + New Vector3d(dx * Math.Cos(Rot) - dy * Math.Sin(Rot), dx * Math.Sin(Rot) + dy * Math.Cos(Rot), 0)
            End Get
            Set(value As Point3d)
                Touch() : Pos = value
            End Set
        End Property
        Public Property AlignmentPoint As Point3d
            Get
                Return If(IsLeftBase, Pos, Align)
            End Get
            Set(value As Point3d)
                Touch() : Align = value
            End Set
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            Dim d = New Point3d(Math.Cos(Rot), Math.Sin(Rot), 0).TransformBy(m) - Point3d.Origin.TransformBy(m)
            Pos = Pos.TransformBy(m) : Align = Align.TransformBy(m) : H *= m.ScaleFactor
            Rot = Arc.Norm(Math.Atan2(d.Y, d.X))
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Dim p = Position, w = TextWidth, c = Math.Cos(Rot), s = Math.Sin(Rot)
            Return Extents3d.FromPoints({p, p + New Vector3d(w * c, w * s, 0), p + New Vector3d(-H * s, H * c, 0), p + New Vector3d(w * c - H * s, w * s + H * c, 0)})
        End Function
    End Class

    Public Class MText
        Inherits Entity
        Friend Loc As Point3d, H As Double = 2.5, W As Double, Raw As String = ""
        Friend Overrides ReadOnly Property DxfName As String = "MTEXT"
        Public Property Location As Point3d
            Get
                Return Loc
            End Get
            Set(value As Point3d)
                Touch() : Loc = value
            End Set
        End Property
        ''' <summary>去掉 {\..;} 格式码后的文字。</summary>
        Public ReadOnly Property Text As String
            Get
                Return System.Text.RegularExpressions.Regex.Replace(Raw.Replace("\P", vbLf), "\\[A-Za-z][^;\\{}]*;|[{}]", "")
            End Get
        End Property
        Public Property Width As Double
            Get
                Return W
            End Get
            Set(value As Double)
                Touch() : W = value
            End Set
        End Property
        Friend ReadOnly Property Lines As String()
            Get
                Return Me.Text.Split(ChrW(10))
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            Loc = Loc.TransformBy(m) : H *= m.ScaleFactor : W *= m.ScaleFactor
        End Sub
        ''' <summary>左上角对齐：宽取设定宽度与最长行中较大者，高为行数×字高。</summary>
        Friend Overrides Function Extents() As Extents3d
            ' Each character is taken as one text height wide and Location is always the top-left
            ' corner; AutoCAD measures the font and honours the attachment point.
            Dim wid = Math.Max(W, Lines.Max(Function(l) Len(l)) * H), hei = Lines.Length * H
            Return Extents3d.FromPoints({New Point3d(Loc.X, Loc.Y - hei, Loc.Z), New Point3d(Loc.X + wid, Loc.Y, Loc.Z)})
        End Function
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend AttTag As String = ""
        Friend Overrides ReadOnly Property DxfName As String = "ATTRIB"
        Public Property Tag As String
            Get
                Return AttTag
            End Get
            Set(value As String)
                Touch() : AttTag = value
            End Set
        End Property
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly Owner As BlockReference
        Friend Sub New(o As BlockReference)
            Owner = o
        End Sub
        Private ReadOnly Property Ids As List(Of ObjectId)
            Get
                If Owner.Db Is Nothing Then Return New List(Of ObjectId)
                Return Owner.KidIds.Where(Function(i) TypeOf i.Target Is AttributeReference).ToList
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As ObjectId
            Get
                Return Ids(i)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Ids.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend Block As Long, Pos As Point3d, Rot As Double, Scale As New Scale3d(1)
        ''' <summary>不在库中的副本（炸开所得）所带的属性，加入库时成为其属性。</summary>
        <Transient> Friend Carried As New List(Of AttributeReference)
        <Transient> Friend BlockDb As Database
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Pos = position : Block = blockTableRecord.H : BlockDb = blockTableRecord.Db
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "INSERT"
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return New ObjectId(If(Db, BlockDb), Block)
            End Get
        End Property
        Friend ReadOnly Property Definition As BlockTableRecord
            Get
                Return CType(BlockTableRecord.Target, BlockTableRecord)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property
        Public Property Position As Point3d
            Get
                Return Pos
            End Get
            Set(value As Point3d)
                Touch() : Pos = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return Rot
            End Get
            Set(value As Double)
                Touch() : Rot = value
            End Set
        End Property
        Public Property ScaleFactors As Scale3d
            Get
                Return Scale
            End Get
            Set(value As Scale3d)
                Touch() : Scale = value
            End Set
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
        ''' <summary>块定义坐标到图形坐标：先移基点到原点，再缩放、旋转，最后移到插入点。</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim o = Definition.BaseOrigin
                Dim s As New Matrix3d({Scale.X, 0, 0, 0, 0, Scale.Y, 0, 0, 0, 0, Scale.Z, 0, 0, 0, 0, 1})
                Return Matrix3d.Displacement(Pos - Point3d.Origin) * Matrix3d.Rotation(Rot, Vector3d.ZAxis, Point3d.Origin) * s * Matrix3d.Displacement(Point3d.Origin - o)
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            Dim d = New Point3d(Math.Cos(Rot), Math.Sin(Rot), 0).TransformBy(m) - Point3d.Origin.TransformBy(m)
            Dim f = m.ScaleFactor
            Pos = Pos.TransformBy(m) : Rot = Arc.Norm(Math.Atan2(d.Y, d.X)) : Scale = New Scale3d(Scale.X * f, Scale.Y * f, Scale.Z * f)
            If Db IsNot Nothing Then
                For Each a In KidIds
                    Dim att = CType(a.Target, Entity)
                    att.Touch() : att.Transform(m)
                Next
            End If
            For Each a In Carried
                a.Transform(m)
            Next
        End Sub
        Friend Overrides Function Extents() As Extents3d
            Dim e = Extents3d.Empty, m = BlockTransform
            For Each kid In Definition.KidIds
                Dim ent = CType(kid.Target, Entity)
                Dim x = ent.GetTransformedCopy(m).Extents
                If x.MinPoint.X <= x.MaxPoint.X Then e.AddExtents(x)
            Next
            For Each a In KidIds
                If Not String.IsNullOrEmpty(CType(a.Target, DBText).Text) Then e.AddExtents(CType(a.Target, Entity).Extents)
            Next
            Return e
        End Function
        ''' <summary>块定义中各图元经插入变换后的副本；内嵌的块参照带上它们自己的属性。</summary>
        Public Overrides Sub Explode(result As DBObjectCollection)
            Dim m = BlockTransform
            For Each kid In Definition.KidIds
                Dim ent = CType(kid.Target, Entity)
                Dim c = ent.GetTransformedCopy(m)
                If TypeOf ent Is BlockReference Then
                    Dim br = CType(c, BlockReference)
                    br.BlockDb = ent.Db
                    br.Carried = ent.KidIds.Select(Function(a) CType(CType(a.Target, Entity).GetTransformedCopy(m), AttributeReference)).ToList
                End If
                result.Add(c)
            Next
        End Sub
    End Class

    Public MustInherit Class Dimension
        Inherits Entity
        Friend TextPos As Point3d, DimText As String = "", StyleH As Long, Tmove As Integer, Atfit As Integer = 3, Tofl As Boolean
        Friend Sah As Boolean, Tix As Boolean, Blk1 As Long, Blk2 As Long
        Public Property Dimsah As Boolean
            Get
                Return Sah
            End Get
            Set(value As Boolean)
                Touch() : Sah = value
            End Set
        End Property
        Public Property Dimtix As Boolean
            Get
                Return Tix
            End Get
            Set(value As Boolean)
                Touch() : Tix = value
            End Set
        End Property
        Public Property Dimblk1 As ObjectId
            Get
                Return New ObjectId(Db, Blk1)
            End Get
            Set(value As ObjectId)
                Touch() : Blk1 = value.H
            End Set
        End Property
        Public Property Dimblk2 As ObjectId
            Get
                Return New ObjectId(Db, Blk2)
            End Get
            Set(value As ObjectId)
                Touch() : Blk2 = value.H
            End Set
        End Property
        Public MustOverride ReadOnly Property Measurement As Double
        Public Property TextPosition As Point3d
            Get
                Return TextPos
            End Get
            Set(value As Point3d)
                Touch() : TextPos = value
            End Set
        End Property
        Public Property DimensionText As String
            Get
                Return DimText
            End Get
            Set(value As String)
                Touch() : DimText = value
            End Set
        End Property
        Public Property DimensionStyle As ObjectId
            Get
                Return New ObjectId(Db, StyleH)
            End Get
            Set(value As ObjectId)
                Touch() : StyleH = value.H
            End Set
        End Property
        Public ReadOnly Property DimensionStyleName As String
            Get
                Dim o = DimensionStyle
                Return If(o.IsValid, CType(o.Target, DimStyleTableRecord).Name, "Standard")
            End Get
        End Property
        ''' <summary>线性比例 DIMLFAC：线性、半径和直径标注的测量值是长度乘以样式的这个值；未设样式时为 1。</summary>
        Friend ReadOnly Property Dimlfac As Double
            Get
                Dim o = DimensionStyle
                Return If(o.IsValid, CType(o.Target, DimStyleTableRecord).Dimlfac, 1)
            End Get
        End Property
        Public Property Dimtmove As Integer
            Get
                Return Tmove
            End Get
            Set(value As Integer)
                Touch() : Tmove = value
            End Set
        End Property
        Public Property Dimatfit As Integer
            Get
                Return Atfit
            End Get
            Set(value As Integer)
                Touch() : Atfit = value
            End Set
        End Property
        Public Property Dimtofl As Boolean
            Get
                Return Tofl
            End Get
            Set(value As Boolean)
                Touch() : Tofl = value
            End Set
        End Property
        Friend MustOverride ReadOnly Property Points As Point3d()
        Friend Overrides Function Extents() As Extents3d
            ' Extents span only the definition points and the text position; AutoCAD's include the
            ' drawn arrows, lines and text block, so they are usually larger.
            Return Extents3d.FromPoints(Points.Concat({TextPos}))
        End Function
    End Class

    ''' <summary>两条尺寸界线的线性标注；转角标注量两点在 Rotation 方向上的投影，对齐标注量两点距离。</summary>
    Public MustInherit Class TwoLineDimension
        Inherits Dimension
        Friend X1 As Point3d, X2 As Point3d, DimLine As Point3d
        Public Property XLine1Point As Point3d
            Get
                Return X1
            End Get
            Set(value As Point3d)
                Touch() : X1 = value
            End Set
        End Property
        Public Property XLine2Point As Point3d
            Get
                Return X2
            End Get
            Set(value As Point3d)
                Touch() : X2 = value
            End Set
        End Property
        Public Property DimLinePoint As Point3d
            Get
                Return DimLine
            End Get
            Set(value As Point3d)
                Touch() : DimLine = value
            End Set
        End Property
        Friend Overrides ReadOnly Property Points As Point3d()
            Get
                Return {X1, X2, DimLine}
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            X1 = X1.TransformBy(m) : X2 = X2.TransformBy(m) : DimLine = DimLine.TransformBy(m) : TextPos = TextPos.TransformBy(m)
        End Sub
    End Class

    Public Class RotatedDimension
        Inherits TwoLineDimension
        Friend Rot As Double
        Friend Overrides ReadOnly Property DxfName As String = "DIMENSION"
        Public Property Rotation As Double
            Get
                Return Rot
            End Get
            Set(value As Double)
                Touch() : Rot = value
            End Set
        End Property
        Public Overrides ReadOnly Property Measurement As Double
            Get
                Return Math.Abs((X2.X - X1.X) * Math.Cos(Rot) + (X2.Y - X1.Y) * Math.Sin(Rot)) * Dimlfac
            End Get
        End Property
    End Class

    Public Class AlignedDimension
        Inherits TwoLineDimension
        Friend Overrides ReadOnly Property DxfName As String = "DIMENSION"
        Public Overrides ReadOnly Property Measurement As Double
            Get
                Return X1.DistanceTo(X2) * Dimlfac
            End Get
        End Property
    End Class

    ''' <summary>半径标注（Center 到 ChordPoint）和直径标注（ChordPoint 到 FarChordPoint）。</summary>
    Public Class RadialDimension
        Inherits Dimension
        Friend C As Point3d, Chord As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "DIMENSION"
        Public Overrides ReadOnly Property Measurement As Double
            Get
                Return C.DistanceTo(Chord) * Dimlfac
            End Get
        End Property
        Friend Overrides ReadOnly Property Points As Point3d()
            Get
                Return {C, Chord}
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            C = C.TransformBy(m) : Chord = Chord.TransformBy(m) : TextPos = TextPos.TransformBy(m)
        End Sub
    End Class

    Public Class DiametricDimension
        Inherits Dimension
        Friend Chord As Point3d, FarChord As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "DIMENSION"
        Public Overrides ReadOnly Property Measurement As Double
            Get
                Return Chord.DistanceTo(FarChord) * Dimlfac
            End Get
        End Property
        Friend Overrides ReadOnly Property Points As Point3d()
            Get
                Return {Chord, FarChord}
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            Chord = Chord.TransformBy(m) : FarChord = FarChord.TransformBy(m) : TextPos = TextPos.TransformBy(m)
        End Sub
    End Class

    ''' <summary>两直线夹角标注：第一条线 S1→E1、第二条线 S2→E2 的方向夹角（弧度）。</summary>
    Public Class LineAngularDimension2
        Inherits Dimension
        Friend S1 As Point3d, E1 As Point3d, S2 As Point3d, E2 As Point3d, ArcPt As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "DIMENSION"
        Public Overrides ReadOnly Property Measurement As Double
            Get
                ' The arc point is ignored and the angle between the two line directions, from 0
                ' to π, is returned; AutoCAD measures the angle on the side of the arc point,
                ' which can be the supplement of this one.
                Return (E1 - S1).GetAngleTo(E2 - S2)
            End Get
        End Property
        Friend Overrides ReadOnly Property Points As Point3d()
            Get
                Return {S1, E1, S2, E2, ArcPt}
            End Get
        End Property
        Friend Overrides Sub Transform(m As Matrix3d)
            S1 = S1.TransformBy(m) : E1 = E1.TransformBy(m) : S2 = S2.TransformBy(m) : E2 = E2.TransformBy(m) : ArcPt = ArcPt.TransformBy(m) : TextPos = TextPos.TransformBy(m)
        End Sub
    End Class
End Namespace
