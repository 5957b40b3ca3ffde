' Provides the AutoCAD command OO, which offsets a picked lightweight polyline by two drawing
' units. The sign of its area, from Polyline_Area, chooses the offset side. The vertices and
' bulges are first copied into a new polyline, and on the way some arcs are straightened: those
' whose bulge sign matches the area's sign and whose radius is no larger than the offset distance.
' The helper modules do the picking, distance and area measuring, and adding to the drawing. The
' curve that MaxEntity picks from the offset result goes to model space on layer "7".
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Math


Public Class 偏移
    ''' <summary>
    ''' Any exception from ZYOffset is shown in a message box instead of reaching AutoCAD.
    ''' </summary>
    <CommandMethod("OO")>
    Public Sub OO()
        Try
            ZYOffset()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "提示")
        End Try

    End Sub

    Private Sub ZYOffset()
        Dim gc As String
        Dim poly As ObjectId
        gc = ""
        ' Prompts again whenever the picked entity is not an LWPOLYLINE. A null ObjectId from
        ' SelectEnt sets "取消" and ends the command without changes.
        Do While gc <> "输出" And gc <> "取消"
            poly = 常用已封装函数.SelectEnt("请选择一个多线段")
            If poly <> ObjectId.Null Then
                If poly.ObjectClass.DxfName = "LWPOLYLINE" Then gc = "输出"
            Else
                gc = "取消"
            End If
        Loop
        If gc = "输出" Then
            Using pline As Polyline = 常用已封装函数.GetEntity(poly)
                ' The area's sign drives both the bulge filter and the offset sign; a zero area
                ' takes the same branches as a negative one.
                Dim PlArea As Double = 常用未封装函数.Polyline_Area(pline)
                Using point3dColl As New Point3dCollection
                    Dim dblColl As New DoubleCollection
                    ' numOfBulge starts as the last vertex index. An open polyline has one segment
                    ' fewer, so with 4 vertices an open line gets bulges 0..2 and a closed one
                    ' gets 0..3.
                    Dim numOfBulge As Integer = pline.NumberOfVertices - 1
                    For i As Integer = 0 To numOfBulge
                        '获得多线段每一个顶点的点集合
                        point3dColl.Add(pline.GetPoint3dAt(i))
                    Next
                    If pline.Closed = False Then numOfBulge -= 1
                    For i As Integer = 0 To numOfBulge
                        '获得多线段每一个顶点之间的凸度集合
                        dblColl.Add(pline.GetBulgeAt(i))
                    Next
                    For i As Integer = 0 To dblColl.Count - 1
                        '某两个顶点之间如果凸度不等于0,则将它与后面的一个顶点链接起来，计算它们的距离和凸度
                        Dim po1 As Point3d
                        Dim po2 As Point3d
                        Dim bulge As Double
                        If dblColl(i) <> 0.0 Then
                            ' On a closed polyline, the last bulge belongs to the closing segment
                            ' back to vertex 0.
                            If i = dblColl.Count - 1 Then
                                If pline.Closed Then
                                    po1 = point3dColl(i)
                                    po2 = point3dColl(0)
                                    bulge = dblColl(i)
                                Else
                                    po1 = point3dColl(i)
                                    po2 = point3dColl(i + 1)
                                    bulge = dblColl(i)
                                End If
                            Else
                                po1 = point3dColl(i)
                                po2 = point3dColl(i + 1)
                                bulge = dblColl(i)
                            End If
                            Dim distance As Double = 常用已封装函数.GetDistance(po1, po2)
                            ' A zero-length arc segment (coincident vertices) ends the scan, and
                            ' all later bulges are kept unchanged.
                            If distance < 0.000000001 Then Exit For
                            ' Signed arc radius r = d(1+b²)/(4b). For example, chord 2 and bulge 1
                            ' (a half circle) give 0.25·2·2/1 = 1, and r takes the sign of the
                            ' bulge.
                            Dim r As Double = 0.25 * distance * (1.0 + Pow(bulge, 2)) / bulge

                            '如果多线段的面积大于0.0
                            If PlArea > 0.0 Then
                                '凸度大于0且计算出来的半径绝对值小于等于2，此时将凸度转为0.0
                                If bulge > 0.0 Then
                                    ' Example: with a positive area, bulge 1 on a chord of 2 gives
                                    ' r = 1, which is at most 2, so that segment becomes straight.
                                    If Abs(r) <= 2.0 Then
                                        dblColl(i) = 0.0
                                    End If
                                End If
                            Else
                                If bulge < 0.0 Then
                                    If Abs(r) <= 2.0 Then
                                        dblColl(i) = 0.0
                                    End If
                                End If
                            End If
                        End If

                    Next
                    ' Only X and Y are copied, with zero widths, so the copy lies at the default
                    ' elevation and the picked polyline is left untouched.
                    Using exPline As New Polyline
                        For i As Integer = 0 To point3dColl.Count - 1
                            exPline.AddVertexAt(i, New Point2d(point3dColl(i).X, point3dColl(i).Y), 0.0, 0.0, 0.0)
                        Next
                        For i As Integer = 0 To dblColl.Count - 1
                            ' On an open polyline the last vertex has no segment, so its bulge
                            ' stays at the 0.0 given by AddVertexAt.
                            exPline.SetBulgeAt(i, dblColl(i))
                        Next
                        exPline.Closed = pline.Closed
                        Dim dbc As DBObjectCollection
                        If PlArea > 0.0 Then
                            ' The offset is -2 for a positive area and +2 otherwise, the same
                            ' distance the radius test uses.
                            dbc = exPline.GetOffsetCurves(-2.0)
                        Else
                            dbc = exPline.GetOffsetCurves(2.0)
                        End If
                        If dbc.Count = 0 Then
                            常用已封装函数.CAD_MSG("*偏移失败*")
                        Else
                            Dim list As New List(Of Entity)
                            For Each ent As Entity In dbc
                                list.Add(ent)
                            Next
                            ' When the offset yields several curves, only the one MaxEntity
                            ' returns is added to the drawing, cast to Polyline.
                            Dim OffsetPline As Polyline = 常用已封装函数.MaxEntity(list)
                            常用已封装函数.AddEntityToModelspace(OffsetPline)
                            常用已封装函数.ChangeLayer(OffsetPline, "7")
                        End If
                    End Using

                End Using
            End Using
        End If
    End Sub

End Class
