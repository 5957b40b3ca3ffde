' Turns AutoCAD entities into text labels and breaks polylines into vertex and bulge lists.
' DrawingItem labels a single circle by its rounded, scale-adjusted diameter. It labels a pair of
' concentric circles as a pipe, giving the outer diameter and the wall thickness, and returns an
' empty string for anything else. PolyLineToZYEnt pairs consecutive vertices from PolyLineToPoints
' with the bulge values from PolyLineToAngle, one pair per segment. When the polyline is closed,
' its last segment wraps back to the first vertex.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Module 通用材分类
    ''' <summary>
    ''' BL is a scale factor applied to drawing lengths; for example, one circle of radius 5 with BL
    ''' 2 gives "圆20".
    ''' </summary>
    Function DrawingItem(EntList As List(Of Entity), BL As Double) As String
        Dim Value As String = ""
        If EntList.Count = 1 Then
            If TypeOf EntList(0) Is Circle Then
                Dim Cir = CType(EntList(0), Circle)
                Value = "圆" & Math.Round(Cir.Radius * BL * 2)
            ElseIf TypeOf EntList(0) Is Polyline Then

            End If
        ElseIf EntList.Count = 2 Then
            If TypeOf EntList(0) Is Circle AndAlso TypeOf EntList(1) Is Circle Then '圆管
                Dim Cir1 = CType(EntList(0), Circle)
                Dim Cir2 = CType(EntList(1), Circle)
                ' The two circles count as a pipe only when their centers are within 0.001 of each
                ' other; otherwise the label stays empty.
                If GetDistance(Cir1.Center, Cir2.Center) <= 0.001 Then
                    Dim JH As Double
                    ' The larger circle gives the outer diameter and the difference of the radii
                    ' gives the wall thickness, both rounded to two decimals; radii 10 and 8 with
                    ' BL 1 give "圆20X2". Equal radii match neither branch and return an empty
                    ' string.
                    If Cir1.Radius > Cir2.Radius Then
                        JH = (Cir1.Radius - Cir2.Radius) * BL
                        Value = "圆" & Math.Round(Cir1.Radius * BL * 2, 2) & "X" & Math.Round(JH, 2)
                    ElseIf Cir2.Radius > Cir1.Radius Then
                        JH = (Cir2.Radius - Cir1.Radius) * BL
                        Value = "圆" & Math.Round(Cir2.Radius * BL * 2, 2) & "X" & Math.Round(JH, 2)
                    End If
                End If
            End If
        End If
        Return Value
    End Function
    Public Structure ZY_Ent_PL
        '多段线结构，可以表示多段线的0~+∞段
        Dim Name As String        '0段表示普通直线，1+段才是多段线
        Dim Spt As Point3d
        Dim EPt As Point3d
        Dim Pc As Point3d
        Dim Length As Double
        Dim R As Double
        Dim Angle As Double
    End Structure                              '1+段才是多段线，每段的Name第一位固定为#
    Function PolyLineToZYEnt(polyline As Polyline) As List(Of ZY_Ent_PL)
        Dim PL As New List(Of ZY_Ent_PL)
        Dim listAngle As List(Of Double) = PolyLineToAngle(polyline)
        Dim listCoord As List(Of Point3d) = PolyLineToPoints(polyline)
        For i = 0 To listAngle.Count - 1 Step 1
            Dim Angle As Double = listAngle.Item(i)
            Dim BgnPt, EndPt As Point3d
            ' A closed polyline has one more bulge entry, so its last segment runs from the last
            ' vertex back to vertex 0; for an open one, the last segment ends at vertex i + 1.
            If i = listAngle.Count - 1 Then
                If polyline.Closed Then
                    BgnPt = listCoord.Item(i)
                    EndPt = listCoord.Item(0)
                Else
                    BgnPt = listCoord.Item(i)
                    EndPt = listCoord.Item(i + 1)
                End If
            Else
                BgnPt = listCoord.Item(i)       '序号0，无弧度转换方式；序号0-1，弧度NO1；
                EndPt = listCoord.Item(i + 1)   '序号1-2，弧度NO2;  ~~~             序号n-1，弧度NOn；
            End If                              '序号n-0，闭合段弧度NO(n+1)
            If Angle = 0 Then
            Else
            End If
        Next
        Return PL
    End Function
    Function PolyLineToPoints(polyline As Polyline) As List(Of Point3d)
        Dim List As New List(Of Point3d)
        ' Vertices are read in order, so point index i here lines up with bulge index i from
        ' PolyLineToAngle.
        For i = 0 To polyline.NumberOfVertices - 1
            List.Add(polyline.GetPoint3dAt(i))
        Next
        Return List
    End Function
    Function PolyLineToAngle(polyline As Polyline) As List(Of Double)
        Dim List As New List(Of Double)
        Dim JW As Integer
        ' A closed polyline with n vertices has n segments and an open one has n - 1, so the loop
        ' reads bulges 0 to n-1 or 0 to n-2; with 4 vertices that gives 4 or 3 values. An open
        ' polyline with one vertex gives an empty list.
        If polyline.Closed Then
            JW = polyline.NumberOfVertices - 1
        Else
            JW = polyline.NumberOfVertices - 2
        End If
        For i = 0 To JW
            List.Add(polyline.GetBulgeAt(i))
        Next
        Return List
    End Function
End Module
