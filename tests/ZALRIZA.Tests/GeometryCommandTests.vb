' OO（偏移）、DDR（最小外接圆）、QW（删除重复线）经宿主运行，以及它们所依据的多段线面积规则。
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class GeometryCommandTests
    ''' <summary>
    ''' This is a 100×50 closed rectangle with handle 101, with its vertices in counterclockwise
    ''' order.
    ''' </summary>
    Private Const Rect As String = "Polyline|101|Verts=0,0;100,0;100,50;0,50|Bulges=0;0;0;0|IsClosed=True"

    ' 顶点，各坐标取 6 位小数，形如 "0,0 100,0"。
    Private Shared Function Pts(r As Dictionary(Of String, String)) As String
        ' Rounding to 6 decimals removes floating-point noise, so an offset vertex such as
        ' -1.9999999999 compares as -2.
        Return String.Join(" ", r("Verts").Split(";"c).Select(Function(p) String.Join(",", p.Split(","c).Select(Function(x) Math.Round(Double.Parse(x, Globalization.CultureInfo.InvariantCulture), 6)))))
    End Function

    <Fact>
    Public Sub OO_OffsetsPickedPolylineOutwardOnLayer7()
        Dim d As New Drawing("oo.dwg", "LayerTableRecord|50|RecordName=7", "Line|100|P2=10,0,0", Rect)
        Dim text = d.Run("OO", "100", "101")
        ' Splitting on the prompt gives one more piece than the number of times it appears, so 2
        ' means the prompt was shown twice.
        Assert.Equal(2, Text.Split({"请选择一个多线段"}, StringSplitOptions.None).Length - 1)
        Dim made = d.OfType("Polyline").Single(Function(r) r("Handle") <> "101")
        Assert.Equal("7", made("LayerName"))
        ' The offset is 2 outward. The original rectangle must be left unchanged.
        Assert.Equal("-2,-2 102,-2 102,52 -2,52", Pts(made))
        Assert.Equal("0,0 100,0 100,50 0,50", Pts(d.Record("101")))
    End Sub

    <Fact>
    Public Sub OO_StraightensSmallInwardArc_AndEscDrawsNothing()
        ' The bulge -1 on the 48→52 segment is a clockwise semicircle of radius 2 that reaches
        ' into the rectangle, up to (50,2). Its radius equals the offset distance of 2.
        Dim d As New Drawing("oo.dwg", "Polyline|101|Verts=0,0;48,0;52,0;100,0;100,50;0,50|Bulges=0;-1;0;0;0;0|IsClosed=True")
        d.Run("OO", "101")
        Dim made = d.OfType("Polyline").Single(Function(r) r("Handle") <> "101")
        ' The offset result may omit Bulges entirely, or list only zeros. Either way, every
        ' segment is straight.
        Assert.False(made.ContainsKey("Bulges") AndAlso made("Bulges").Split(";"c).Any(Function(b) b <> "0"))
        Assert.StartsWith("-2,-2 48,-2 52,-2 102,-2", Pts(made))
        ' Answering "ESC" at the prompt adds no polyline, so only the original and the first
        ' offset remain.
        d.Run("OO", "ESC")
        Assert.Equal(2, d.OfType("Polyline").Count)
    End Sub

    <Fact>
    Public Sub DDR_GivesSmallestEnclosingCircle()
        Dim d As New Drawing("ddr.dwg", "Circle|100|C=5,5,0|R=10", "Polyline|101|Verts=100,0;130,0;130,40;100,40|Bulges=0;0;0;0|IsClosed=True",
                             "Line|102|P1=200,0,0|P2=230,0,0")
        Dim text = d.Run("DDR", "100", "DDR", "101", "DDR", "102")
        Assert.Contains("图元最小外接圆20MM,", text)
        Assert.Contains("图元最小外接圆50MM,", text)
        Assert.Contains("图元最小外接圆30MM,", text)
        Dim marks = d.OfType("Circle").Where(Function(r) r("Handle") <> "100").Select(Function(r) r("C") & " " & r("R")).ToList
        ' Circle 10 keeps its centre and radius. The 30×40 rectangle has a 50 diagonal, giving
        ' centre (115,20) and radius 25. The 30-long line gives its midpoint and radius 15.
        Assert.Equal({"5,5,0 10", "115,20,0 25", "215,0,0 15"}, marks)
    End Sub

    <Fact>
    Public Sub DDR_RegionMadeFromCircle_AndArcThroughZero()
        ' 由圆生成的面域；右半圆盘（圆弧从 270° 过 0° 到 90°）。
        Dim d As New Drawing("ddr.dwg", "Region|103|Verts=310,0;290,0|Bulges=1;1",
                             "Polyline|101|Verts=0,10;0,-10|Bulges=0;1|IsClosed=True")
        Dim text = d.Run("DDR", "103", "DDR", "101")
        Assert.Equal(2, text.Split({"图元最小外接圆20MM,"}, StringSplitOptions.None).Length - 1)
        ' A circle centred at the origin is written without a C field, so "0,0,0" is filled in.
        ' The only circles in this drawing are the two marks DDR drew.
        Assert.Equal({"300,0,0 10", "0,0,0 10"}, d.OfType("Circle").Select(Function(r) If(r.ContainsKey("C"), r("C"), "0,0,0") & " " & r("R")).ToArray)
    End Sub

    <Fact>
    Public Sub DDR_OutlinePointsOfRegion()
        ' 四分之一圆盘：(0,0)-(0,-10) 直线、圆心 (0,0) 的 180°–270° 圆弧、(-10,0)-(0,0) 直线。
        Dim quarter = OutlinePoints({New Point2d(0, 0), New Point2d(0, -10), New Point2d(-10, 0)}, {0, -Math.Tan(Math.PI / 8), 0})
        Assert.Contains(quarter, Function(p) p.DistanceTo(New Point3d(-10, 0, 0)) < 0.000001)
        ' The quarter disk lies at y ≤ 0, so no outline point may be above it.
        Assert.DoesNotContain(quarter, Function(p) p.Y > 0.000001)
        ' 两段 90° 圆弧围成的透镜形，两个尖点在 (0,0) 和 (10,0)。
        Dim lens = OutlinePoints({New Point2d(0, 0), New Point2d(10, 0)}, {Math.Tan(Math.PI / 8), Math.Tan(Math.PI / 8)})
        Assert.Contains(lens, Function(p) p.DistanceTo(New Point3d(0, 0, 0)) < 0.000001)
    End Sub

    ' 由闭合多段线生成面域，取 最小外接圆.EntityOutPoints 的轮廓点。
    Private Shared Function OutlinePoints(verts As Point2d(), bulges As Double()) As List(Of Point3d)
        ' The bulge at index i applies to the segment that starts at vertex i, and width 0 is used
        ' throughout.
        Dim pl As New Polyline
        For i = 0 To verts.Length - 1
            pl.AddVertexAt(i, verts(i), bulges(i), 0, 0)
        Next
        pl.Closed = True
        Using c As New DBObjectCollection From {pl}
            ' The region built from the closed polyline is the first item CreateFromCurves
            ' returns.
            Return New 最小外接圆().EntityOutPoints(CType(Region.CreateFromCurves(c)(0), Region))
        End Using
    End Function

    <Fact>
    Public Sub QW_DeletesDuplicatesAndJoinsTouchingLines()
        Dim d As New Drawing("qw.dwg", "Line|100|P2=10,0,0", "Line|101|P2=10,0,0", "Line|102|P1=0,20,0|P2=50,20,0", "Line|103|P1=10,20,0|P2=20,20,0",
                             "Line|104|P1=0,40,0|P2=10,40,0", "Line|105|P1=10,40,0|P2=30,40,0", "Circle|106|C=100,100,0|R=5", "Circle|107|C=100,100,0|R=5")
        Dim text = d.Run("QW", "ALL", "Y")
        ' The three deletions are 101, 103 and 107. Joining 104 with 105 gives the single line
        ' from 0,40 to 30,40.
        Assert.Contains("删除3个重复图元；将2图元合并为1图元！", text)
        ' "Y" accepts joining, which sends LISP_PE to the host, and the host answers that it is an
        ' unknown command.
        Assert.Contains("命令: LISP_PE" & vbLf & "未知命令", text)
        ' The first line has no P1 field because it starts at the origin.
        Assert.Equal({"10,0,0", "0,20,0-50,20,0", "0,40,0-30,40,0"}, d.OfType("Line").Select(Function(r) If(r.ContainsKey("P1"), r("P1") & "-", "") & r("P2")).ToArray)
        Assert.Single(d.OfType("Circle"))
        ' On the next run, answering "N" prints "*取消*". The run after that finds no duplicates.
        Assert.Contains("*取消*", d.Run("QW", "ALL", "N"))
        Assert.Contains("未检测到重复图元！", d.Run("QW", "ALL", "N"))
    End Sub

    <Fact>
    Public Sub QW_FindsDuplicatesOutsideTheView_AndKeepsTheView()
        ' 视图只显示 (-5..15, -7.5..7.5)；重复的直线在 x=100 处，屏幕之外。
        Dim d As New Drawing("qw.dwg", "ViewportTableRecord|50|RecordName=*Active|Zoomed=True|C=5,0|W=20|H=15",
                             "Line|100|P2=10,0,0", "Line|101|P1=100,0,0|P2=110,0,0", "Line|102|P1=100,0,0|P2=110,0,0")
        ' The duplicate at x = 100 lies outside the view and is still found.
        Assert.Contains("删除1个重复图元；", d.Run("QW", "ALL", "N"))
        Assert.Equal(2, d.OfType("Line").Count)
        ' The viewport's centre, width and height must match what was stored before the command.
        Assert.Equal({"5,0", "20", "15"}, {d.Record("50")("C"), d.Record("50")("W"), d.Record("50")("H")})
    End Sub

    <Fact>
    Public Sub PolylineArea_SignFollowsDirectionAndCountsBulges()
        ' 逆时针 100×50 矩形，右边换成向外的半圆（半径 25）：面积 5000 + π·25²/2，逆时针为负。
        Dim pl As New Polyline
        For Each p In {New Point2d(0, 0), New Point2d(100, 0), New Point2d(100, 50), New Point2d(0, 50)}
            pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
        Next
        ' A bulge of 1 at vertex 1 turns the right edge into a counterclockwise semicircle of
        ' radius 25 that bulges outward, adding π·625/2 ≈ 981.7.
        pl.SetBulgeAt(1, 1)
        pl.Closed = True
        Dim expected = 5000 + Math.PI * 625 / 2
        ' For this counterclockwise outline Polyline_Area is negative, while the library's Area is
        ' positive.
        Assert.Equal(-expected, 常用未封装函数.Polyline_Area(pl), 6)
        Assert.Equal(expected, pl.Area, 6)
        pl.SetBulgeAt(1, -1)
        ' With a bulge of -1 the semicircle turns inward instead: 5000 − 981.7 ≈ 4018.3, still
        ' negative.
        Assert.Equal(-(5000 - Math.PI * 625 / 2), 常用未封装函数.Polyline_Area(pl), 6)
    End Sub

    <Fact>
    Public Sub QW_KeepsMirrorOfArcWithDownwardNormal()
        ' 法向朝下、OCS 中 0° 到 60° 的弧（世界坐标中 120° 到 180°）：QW 把法向改为朝上并关于过圆心的竖线镜像，弧留在原处。
        Dim d As New Drawing("qw.dwg", "Arc|100|C=0,0,0|R=10|A2=1.0471975511965976|Nrm=0,0,-1")
        ' "100" picks the arc and "N" declines joining.
        d.Run("QW", "100", "N")
        Dim arc = d.Record("100")
        ' After the command, the stored angles must be 2π/3 and π, that is, 120° and 180°.
        Assert.Equal(Math.PI * 2 / 3, Double.Parse(arc("A1"), Globalization.CultureInfo.InvariantCulture), 6)
        Assert.Equal(Math.PI, Double.Parse(arc("A2"), Globalization.CultureInfo.InvariantCulture), 6)
    End Sub
End Class
