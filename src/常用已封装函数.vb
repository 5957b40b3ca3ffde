' Helpers for an AutoCAD plug-in that measure and classify drawing entities, find
' attribute-bearing title blocks and the geometry inside them, and wrap common edits. Most entity
' helpers come in pairs: an Entity overload does the work, and an ObjectId overload opens the
' object read-only in a transaction on that id's database and delegates to it. The list helpers
' treat the largest-area entity from MaxEntity as the outer profile, and de-duplication, position
' filtering, grouping and the area, length and width figures all build on that choice.
' GetDocZYDrawing drives the block workflow: it selects the tagged blocks, drops any crossed by a
' long line, has GetZYEntity sort layered entities into each block's GetBox frame, and reads
' attributes through ReadBlock. The move, scale, rotate, mirror and layer helpers change an object
' with IsNewObject directly in memory; any other object is reopened for write through its ObjectId
' and committed.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Module 常用已封装函数
    ''' <summary>
    ''' Circle and Region pass at once; Polyline and Ellipse pass only when they bound a closed
    ''' area; every other type returns False. On a rejection Msg is overwritten, not appended, with
    ''' one reason that ends in a comma, so callers can join several reasons. When the entity
    ''' passes, or its type is not handled, Msg stays as it was passed.
    ''' </summary>
    Public Function CAD_Entity_Type(Ent As Entity, Optional ByRef Msg As String = "") As Boolean
        CAD_Entity_Type = False
        If TypeOf (Ent) Is Circle OrElse TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Region Then
            CAD_Entity_Type = True
        ElseIf TypeOf (Ent) Is Polyline Then
            Dim PL_Ent As Polyline = Ent
            ' The reference area comes from 常用未封装函数.Polyline_Area. Its absolute value is taken, so
            ' winding direction does not matter, and the check below needs it to match the API
            ' Area to six decimals. Example: 12.3456789 and 12.3456791 both round to 12.345679, so
            ' the polyline is accepted.
            Dim Area As Double = Math.Abs(常用未封装函数.Polyline_Area(Ent))
            If PL_Ent.Closed Then
                If Math.Round(PL_Ent.Area, 6) = Math.Round(Area, 6) Then
                    CAD_Entity_Type = True
                Else
                    Msg = "多线段面积" & Math.Round(Area, 6) & "不对,"
                End If
            Else
                ' An open polyline can still pass if its ends meet. The vertex list from
                ' 通用材分类.PolyLineToPoints needs at least three points, and the first and last
                ' vertex may be at most 0.3 units apart. Example: first (0,0), last (0.2,0.2)
                ' gives a gap of about 0.283, so the area check runs; last (0.3,0.3) gives about
                ' 0.424 and the not-closed message.
                Dim pointList As List(Of Point3d) = 通用材分类.PolyLineToPoints(PL_Ent)
                If pointList.Count > 2 Then
                    If GetDistance(pointList.Item(0), pointList.Item(pointList.Count - 1)) > 0.3 Then
                        Msg = "多线段不闭合,"
                    Else
                        If Math.Round(PL_Ent.Area, 6) = Math.Round(Area, 6) Then
                            CAD_Entity_Type = True
                        Else
                            Msg = "多线段面积" & Math.Round(Area, 6) & "不对,"
                        End If
                    End If
                Else
                    Msg = "零长度多线段,"
                End If
            End If
        ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Ellipse Then
            Dim E_Ent As Autodesk.AutoCAD.DatabaseServices.Ellipse = Ent
            ' GetRealAngle returns a direction from the centre in 0–360 degrees. When the start
            ' and end points are the same, as on a full ellipse, the two directions are equal and
            ' the difference is 0. Any partial ellipse gives a nonzero difference and the result
            ' stays False.
            Dim Ang As Double = GetRealAngle(E_Ent.Center, E_Ent.EndPoint) - GetRealAngle(E_Ent.Center, E_Ent.StartPoint)
            If Ang = 0 Then
                CAD_Entity_Type = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Opens the entity read-only on the id's own database and applies the Entity overload. Msg is
    ''' passed on ByRef, so the rejection reason reaches the caller.
    ''' </summary>
    Public Function CAD_Entity_Type(ID As ObjectId, Optional ByRef Msg As String = "") As Boolean
        CAD_Entity_Type = False
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = ID.GetObject(OpenMode.ForRead)
            CAD_Entity_Type = CAD_Entity_Type(Ent, Msg)
            Trans.Commit()
        End Using
    End Function

    ''' <summary>
    ''' 判断图元类型是否符合要求
    ''' </summary>
    ''' <param name="EntityList">图元队列</param>
    ''' <param name="Highlight">是否将队列中不符合要求的图元高亮显示</param>
    ''' <returns>Boolean</returns>
    Public Function CAD_List_Type(EntityList As List(Of Autodesk.AutoCAD.DatabaseServices.Entity), Optional Highlight As Boolean = True) As Boolean
        ' Starts True and can only become False. The loop does not stop at the first failure, so
        ' every rejected entity is highlighted when Highlight is set. The per-entity reason is
        ' thrown away.
        CAD_List_Type = True
        For Each Ent As Entity In EntityList
            Dim msg As String = ""
            If Not CAD_Entity_Type(Ent, msg) Then

                CAD_List_Type = False
                If Highlight Then Ent.Highlight()
            End If
        Next
    End Function
    ''' <summary>
    '''   获得Entitiy的长度
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <returns></returns>
    Public Function EntityLength(Ent As Entity) As Double
        ' Dispatches on the runtime type; a type that matches no branch returns the Double default
        ' of 0.
        If TypeOf (Ent) Is Circle Then
            Dim C_Ent As Circle = Ent
            EntityLength = C_Ent.Circumference
        ElseIf TypeOf (Ent) Is Polyline Then
            Dim PL_Ent As Polyline = Ent
            EntityLength = PL_Ent.Length
        ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Region Then
            Dim R_Ent As Autodesk.AutoCAD.DatabaseServices.Region = Ent
            EntityLength = R_Ent.Perimeter
        ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Ellipse Then
            Dim E_Ent As Autodesk.AutoCAD.DatabaseServices.Ellipse = Ent
            ' The ellipse's length is taken as the perimeter of a temporary Region built from it
            ' by CreateFromCurves. Only the first region in the result is read. The input
            ' collection, the result collection and that region are all disposed when their Using
            ' blocks end.
            Using Dbo As New DBObjectCollection
                Dbo.Add(E_Ent)
                Using DboFil As DBObjectCollection = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(Dbo)
                    Using objR As Autodesk.AutoCAD.DatabaseServices.Region = DboFil(0)
                        EntityLength = objR.Perimeter
                    End Using
                End Using
            End Using
        End If
    End Function
    ''' <summary>
    ''' Opens read-only inside a transaction on the id's database and hands the entity to the Entity
    ''' overload; nothing is written back.
    ''' </summary>
    Public Function EntityLength(ID As ObjectId) As Double
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = ID.GetObject(OpenMode.ForRead)
            EntityLength = EntityLength(Ent)

        End Using
    End Function


    ''' <summary>
    '''   获得Entitiy的面积
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <returns></returns>
    Public Function EntityArea(Ent As Entity) As Double
        ' Uses the same type dispatch as EntityLength, reading the API Area of a circle, polyline,
        ' region or ellipse; any other type returns 0. For a polyline this is the raw API value,
        ' not the absolute value that CAD_Entity_Type compares against.
        If TypeOf (Ent) Is Circle Then
            Dim C_Ent As Circle = Ent
            EntityArea = C_Ent.Area
        ElseIf TypeOf (Ent) Is Polyline Then
            Dim PL_Ent As Polyline = Ent
            EntityArea = PL_Ent.Area
        ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Region Then
            Dim R_Ent As Autodesk.AutoCAD.DatabaseServices.Region = Ent
            EntityArea = R_Ent.Area
        ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Ellipse Then
            Dim E_Ent As Autodesk.AutoCAD.DatabaseServices.Ellipse = Ent
            EntityArea = E_Ent.Area
        End If
    End Function
    ''' <summary>
    ''' Read-only wrapper around the Entity overload on the id's own database.
    ''' </summary>
    Public Function EntityArea(ID As ObjectId) As Double
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = ID.GetObject(OpenMode.ForRead)
            EntityArea = EntityArea(Ent)

        End Using
    End Function
    ''' <summary>
    '''   获得Entity的最短边
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <param name="Add">语音仅为兼容处理，无实际意义</param>
    ''' <returns></returns>
    Public Function EntityMinD(Ent As Entity, Optional Add As Boolean = False) As Double
        ' Returns twice the radius given by 最小外接圆.Entity_MinR; Add is passed through unchanged.
        Dim ZGZ As New 最小外接圆
        EntityMinD = ZGZ.Entity_MinR(Ent, Add) * 2

    End Function
    ''' <summary>
    ''' Commit comes before the measurement, but the entity is still used inside the open Using
    ''' block; the measurement itself writes nothing.
    ''' </summary>
    Public Function EntityMinD(ID As ObjectId, Optional Add As Boolean = False) As Double
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = ID.GetObject(OpenMode.ForRead)
            Trans.Commit()
            EntityMinD = EntityMinD(Ent, Add)
        End Using
    End Function

    ''' <summary>
    '''  获得Entity所在的图层
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    Public Function Layer(ID As ObjectId) As String
        ' Returns the entity's layer name, read in a short read-only transaction.
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = ID.GetObject(OpenMode.ForRead)
            Layer = Ent.Layer

        End Using
    End Function

    ''' <summary>
    ''' 亮显显示ObjectId的图元
    ''' </summary>
    ''' <param name="ID"></param>
    Public Sub Highlight(ID As ObjectId)
        ' Highlighting only changes the display, so the entity is opened ForRead and the
        ' transaction is never committed; Unhighlight below follows the same pattern.
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = ID.GetObject(OpenMode.ForRead)
            Ent.Highlight()
        End Using

    End Sub
    ''' <summary>
    ''' 取消亮显显示ObjectId的图元
    ''' </summary>
    ''' <param name="ID"></param>
    Public Sub Unhighlight(ID As ObjectId)
        Using Trans As Transaction = ID.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = ID.GetObject(OpenMode.ForRead)
            Ent.Unhighlight()
        End Using

    End Sub
    ''' <summary>
    ''' 亮显显示Entitylist的图元
    ''' </summary>
    ''' <param name="EntityList"></param>
    Public Sub Highlight(EntityList As List(Of Entity))
        ' The list versions work on Entity objects the caller already holds and open no
        ' transaction.
        For Each Ent As Entity In EntityList
            Ent.Highlight()
        Next
    End Sub
    ''' <summary>
    ''' 取消亮显显示Entitylist的图元
    ''' </summary>
    ''' <param name="EntityList"></param>
    Public Sub Unhighlight(EntityList As List(Of Entity))
        For Each Ent As Entity In EntityList
            Ent.Unhighlight()
        Next
    End Sub
    ''' <summary>
    '''   获取EntIty的最小外接矩形的左下角点
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <returns></returns>
    Public Function MinPoint(Ent As Entity) As Point3d
        ' GeometricExtents throws for an entity that has no extents. This helper does not catch
        ' that, so callers that need tolerance, such as the window tests below, wrap it in Try.
        Return Ent.GeometricExtents.MinPoint
    End Function
    Public Function MinPoint(Id As ObjectId) As Point3d
        Using Trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = Id.GetObject(OpenMode.ForRead)
            Return MinPoint(Ent)
        End Using
    End Function
    ''' <summary>
    ''' 获取EntIty的最小外接矩形的右上角点
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <returns></returns>
    Public Function MaxPoint(Ent As Entity) As Point3d
        Return Ent.GeometricExtents.MaxPoint
    End Function
    Public Function MaxPoint(Id As ObjectId) As Point3d
        Using Trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = Id.GetObject(OpenMode.ForRead)
            Return MaxPoint(Ent)
        End Using
    End Function

    ''' <summary>
    ''' Both corners come from the same extents. On any exception the function returns False and the
    ''' ByRef points keep whatever values they had, so callers can skip entities without extents.
    ''' </summary>
    Public Function GetEntityBox(Ent As Entity, ByRef MinPt As Point3d, ByRef MaxPt As Point3d) As Boolean
        Try
            MinPt = Ent.GeometricExtents.MinPoint
            MaxPt = Ent.GeometricExtents.MaxPoint
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the block or entity read-only on the id's database and delegates; the ByRef corners
    ''' pass straight through.
    ''' </summary>
    Public Function GetEntityBox(Id As ObjectId, ByRef MinPt As Point3d, ByRef MaxPt As Point3d) As Boolean

        Using Trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = Id.GetObject(OpenMode.ForRead)
            Return GetEntityBox(Ent, MinPt, MaxPt)

        End Using
    End Function
    ''' <summary>
    '''   判断EntIty是否与最小外接矩形相交
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <returns></returns>
    Public Function EntitySelectCrossingWindow(Ent As Entity, MinPt As Point3d, MaxPt As Point3d) As Boolean
        ' Each axis is tested on its own. An axis passes when the entity box's max edge or min
        ' edge lies strictly inside the window's range on that axis, or when the box spans the
        ' whole range. Both axes must pass. Any exception, such as missing extents, gives False.
        Dim YBX As Boolean = False
        Dim YBY As Boolean = False
        Dim Ret As Boolean = False
        Try
            Dim minPnt As Point3d = MinPoint(Ent)
            Dim maxPnt As Point3d = MaxPoint(Ent)

            ' Example window X 0–10: entity X 5–20 passes through its min edge at 5; entity X
            ' −5–15 has neither edge inside but spans the window, so it passes through the third
            ' case.
            If (maxPnt.X > MinPt.X AndAlso maxPnt.X < MaxPt.X) Then
                YBX = True
            ElseIf (minPnt.X > MinPt.X AndAlso minPnt.X < MaxPt.X) Then
                YBX = True
            ElseIf (minPnt.X <= MinPt.X AndAlso maxPnt.X >= MaxPt.X) Then

                YBX = True
            End If

            If (maxPnt.Y > MinPt.Y AndAlso maxPnt.Y < MaxPt.Y) Then
                YBY = True

            ElseIf (minPnt.Y > MinPt.Y AndAlso minPnt.Y < MaxPt.Y) Then
                YBY = True

            ElseIf (minPnt.Y <= MinPt.Y AndAlso maxPnt.Y >= MaxPt.Y) Then
                YBY = True

            End If

            ' The result is True only when both the X and the Y overlap hold.
            If YBX AndAlso YBY Then
                Ret = True
            End If
        Catch ex As System.Exception
            Return False
        End Try
        Return Ret
    End Function
    ''' <summary>
    '''   判断EntIty是否与最小外接矩形相交
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <returns></returns>
    Public Function EntityIntersectBox(Ent As Entity, MinPt As Point3d, MaxPt As Point3d) As Boolean
        ' Same edge-inside tests as EntitySelectCrossingWindow, but without the spanning case. An
        ' entity whose box covers the whole window on an axis, with both edges outside, fails that
        ' axis. Example: window X 0–10 and entity X −5–15 gives False here and True in
        ' EntitySelectCrossingWindow.
        Dim YBX As Boolean = False
        Dim YBY As Boolean = False
        Dim Ret As Boolean = False
        Try
            Dim minPnt As Point3d = MinPoint(Ent)
            Dim maxPnt As Point3d = MaxPoint(Ent)
            If (maxPnt.X > MinPt.X AndAlso maxPnt.X < MaxPt.X) Then
                YBX = True
            ElseIf (minPnt.X > MinPt.X AndAlso minPnt.X < MaxPt.X) Then
                YBX = True
            End If

            If (maxPnt.Y > MinPt.Y AndAlso maxPnt.Y < MaxPt.Y) Then
                YBY = True
            ElseIf (minPnt.Y > MinPt.Y AndAlso minPnt.Y < MaxPt.Y) Then
                YBY = True
            End If

            If YBX AndAlso YBY Then
                Ret = True
            End If
        Catch ex As System.Exception
            Return False
        End Try
        Return Ret
    End Function
    ''' <summary>
    '''   判断EntIty是否包含于最小外接矩形
    ''' </summary>
    ''' <param name="Ent"></param>
    ''' <returns></returns>
    Public Function EntitySelecWindow(Ent As Entity, MinPt As Point3d, MaxPt As Point3d)
        ' Requires strict containment: all four extents edges must lie strictly inside the window,
        ' so touching an edge counts as outside. Example: window (0,0)–(10,10) and entity
        ' (0,1)–(5,5) gives False because 0 is not greater than 0. The function is declared
        ' without As, so it returns an Object holding a Boolean.
        Try
            Dim minPnt As Point3d = Ent.GeometricExtents.MinPoint
            Dim maxPnt As Point3d = Ent.GeometricExtents.MaxPoint
            If minPnt.X > MinPt.X AndAlso minPnt.Y > MinPt.Y AndAlso maxPnt.X < MaxPt.X AndAlso maxPnt.Y < MaxPt.Y Then
                Return True
            End If
        Catch ex As System.Exception
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    '''   获得队列中最大面积的EntityID 
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function MaxEntityObjectId(EntityList As List(Of Entity)) As ObjectId
        ' An empty list returns ObjectId.Null. A non-empty list still needs one entity with
        ' positive area, because MaxEntity returns Nothing otherwise and ObjectId is then read
        ' from it.
        If EntityList.Count > 0 Then
            Return MaxEntity(EntityList).ObjectId
        Else
            Return ObjectId.Null
        End If
    End Function

    ''' <summary>
    '''   获得队列中最大面积的Entity 
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function MaxEntity(EntityList As List(Of Entity)) As Entity
        ' Linear scan that keeps the strictly largest EntityArea seen so far. Area2 starts at 0,
        ' so only positive areas can win, and a tie keeps the earlier entry. Example: areas [0, 8,
        ' 8, 3] return the second entry. An empty list, or one with no positive area, returns
        ' Nothing.
        Dim Ent As Entity = Nothing
        If EntityList.Count > 0 Then
            Dim Area1 As Double
            Dim Area2 As Double
            For Each Temp As Entity In EntityList
                Area1 = EntityArea(Temp)
                If Area1 > Area2 Then
                    Area2 = Area1
                    Ent = Temp
                End If
            Next
        End If
        Return Ent
    End Function
    ''' <summary>
    '''  对队列进行整理顺序,并返回
    '''  能够删除重复的，结构，移位的
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ZY_Sset(ByRef EntityList As List(Of Entity)) As List(Of Entity)
        ' Both passes change the passed list in place, and the returned list is that same object.
        ' Duplicates are removed before the position filter runs.
        ListRemoveRepeatEntity(EntityList)
        ListRemovePositionErrorEntity(EntityList)
        Return EntityList
    End Function

    ''' <summary>
    '''   对队列中重复的Entity进行删除处理
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListRemoveRepeatEntity(ByRef EntityList As List(Of Entity)) As List(Of Entity)
        ' Compares each entry i with every earlier entry j. A pair counts as a duplicate when the
        ' X and Y of both box corners agree within 0.001 and area and length agree to 3 decimals;
        ' Z is ignored. The earlier entry j is queued for removal, so the last member of a
        ' duplicate group survives. Example: [A, B, C] with A matching C queues A, leaving [B, C].
        Dim DeleteList As New List(Of Entity)
        For i = EntityList.Count - 1 To 1 Step -1
            Dim Ent As Entity = EntityList.Item(i)
            Dim minPnt As Point3d = MinPoint(Ent)
            Dim maxPnt As Point3d = MaxPoint(Ent)
            For j = i - 1 To 0 Step -1
                Dim TempEnt As Entity = EntityList.Item(j)
                If Ent IsNot TempEnt Then
                    Dim Tempmin As Point3d = MinPoint(TempEnt)
                    Dim Tempmax As Point3d = MaxPoint(TempEnt)
                    If Math.Abs(minPnt.X - Tempmin.X) < 0.001 AndAlso Math.Abs(minPnt.Y - Tempmin.Y) < 0.001 AndAlso Math.Abs(maxPnt.X - Tempmax.X) < 0.001 AndAlso Math.Abs(maxPnt.Y - Tempmax.Y) < 0.001 Then
                        If Math.Round(EntityArea(TempEnt), 3) = Math.Round(EntityArea(Ent), 3) AndAlso Math.Round(EntityLength(TempEnt), 3) = Math.Round(EntityLength(Ent), 3) Then
                            DeleteList.Add(TempEnt)
                        End If
                    End If
                End If
            Next
        Next

        ' Removal waits until both loops finish so the indices stay valid during the scan.
        ' List.Remove takes out the first matching reference and returns False, without throwing,
        ' when an entity queued twice is already gone.
        For Each Ent As Entity In DeleteList
            EntityList.Remove(Ent)
        Next

        Return EntityList
    End Function

    ''' <summary>
    '''   对队列进行返回，无移位的图元
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListRemovePositionErrorEntity(ByRef EntityList As List(Of Entity)) As List(Of Entity)
        ' The list must hold an entity with positive area, because MaxEntity's result is used at
        ' once. The largest entity is kept. Any other entity stays if it lies strictly inside the
        ' largest entity's box, or if its copy rotated 45° lies strictly inside the rotated box of
        ' the largest. Everything else is removed from the passed list.
        Dim Ent As Entity = MaxEntity(EntityList)
        Dim minPnt As Point3d = MinPoint(Ent)
        Dim maxPnt As Point3d = MaxPoint(Ent)
        Dim Center As Point3d = GetCenter(minPnt, maxPnt)
        Dim RotMinPnt As Point3d
        Dim RotMaxPnt As Point3d
        ' The largest entity and each candidate are rotated by the same 45° about the same centre,
        ' on clones that are disposed afterwards. Their relative position is unchanged, but their
        ' bounding boxes are not, which gives a second containment test alongside the axis-aligned
        ' one.
        Using CloneEnt As Entity = Ent.Clone
            Dim TempEnt As Entity = CloneEnt
            RotaEntity(TempEnt, Center, 45)
            RotMinPnt = MinPoint(CloneEnt)
            RotMaxPnt = MaxPoint(CloneEnt)
        End Using

        ' Runs backwards so that RemoveAt(i) does not shift entries still to be visited. The
        ' largest entity is skipped by reference.
        For i = EntityList.Count - 1 To 0 Step -1
            If EntityList.Item(i) IsNot Ent Then
                Using Temp As Entity = EntityList(i).Clone

                    Dim TempEnt As Entity = Temp
                    RotaEntity(TempEnt, Center, 45)
                    If Not EntitySelecWindow(EntityList(i), minPnt, maxPnt) AndAlso Not EntitySelecWindow(Temp, RotMinPnt, RotMaxPnt) Then
                        EntityList.RemoveAt(i)
                    End If
                End Using
            End If
        Next
        Return EntityList
    End Function

    ''' <summary>
    '''   根据队列的图元数量返回模具类型
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListMouldType(EntityList As List(Of Entity)) As String
        ' Classifies by count: exactly one entity returns the first label, more than one returns
        ' the second, and an empty list returns the third.
        If EntityList.Count = 1 Then
            Return "平模"
        ElseIf EntityList.Count > 1 Then
            Return "分流模"
        Else
            Return "错误"
        End If
    End Function


    ''' <summary>
    '''   计算队列合法图形的总面积
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListArea(EntityList As List(Of Entity), Optional BL As Double = 1) As Double
        ' Net area: the largest-area entity is the outer profile and every other entity's area is
        ' subtracted as a hole. BL is a linear scale, so the area scales by BL squared. Example:
        ' outer 100, holes 10 and 15, BL 2 gives 75 × 4 = 300. A single entity returns its own
        ' area, and an empty list returns 0.
        If EntityList.Count > 0 Then
            If EntityList.Count = 1 Then
                ListArea = EntityArea(EntityList.Item(0))
            Else
                Dim _Ent As Entity = MaxEntity(EntityList)
                ListArea = EntityArea(_Ent)
                For Each Temp As Entity In EntityList
                    If Temp IsNot _Ent Then
                        ListArea = ListArea - EntityArea(Temp)
                    End If

                Next

            End If
        End If

        Return ListArea * BL * BL
    End Function


    ''' <summary>
    '''  计算队列的所有的周长
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListLength(EntityList As List(Of Entity), Optional BL As Double = 1) As Double
        ' Sums every perimeter, holes included, then scales linearly by BL. Example: perimeters 40
        ' and 12 with BL 0.5 give 26.
        For Each Temp As Entity In EntityList
            ListLength = ListLength + EntityLength(Temp)
        Next
        Return ListLength * BL
    End Function
    ''' <summary>
    '''   计算队列单个的最小高度
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListMinH(EntityList As List(Of Entity), Optional BL As Double = 1) As Double
        ' Estimates the smallest dimension, rounded to 2 decimals before scaling by BL. A single
        ' circle or ellipse gives an exact figure; other shapes are estimated from the net area S
        ' and the total perimeter L through Min and R, which the end of the function reconciles.
        Dim H_1, L, S, R, Min As Double
        If EntityList.Count = 1 Then

            ' A single circle gives its diameter; a single ellipse gives its minor axis, which is
            ' twice MinorRadius.
            If TypeOf EntityList.Item(0) Is Circle Then
                Dim C_Ent As Circle = EntityList.Item(0)
                H_1 = Math.Round(C_Ent.Radius * 2, 2)
            ElseIf TypeOf EntityList.Item(0) Is Autodesk.AutoCAD.DatabaseServices.Ellipse Then
                Dim E_Ent As Autodesk.AutoCAD.DatabaseServices.Ellipse = EntityList.Item(0)
                H_1 = Math.Round(E_Ent.MinorRadius * 2, 2)
            Else
                ' Treats the shape as a rectangle with sides a and b, where a + b = L/2 and a·b =
                ' S. The sides are the roots of t² − (L/2)t + S = 0, whose discriminant is L²/4 −
                ' 4S; R is the longer root and Min = S/R the shorter. Example 10×2: L = 24, S =
                ' 20, discriminant 64, R = (12 + 8)/2 = 10, Min = 2.
                S = ListArea(EntityList)
                L = ListLength(EntityList)
                If L * L / 4 - 4 * S >= 0 Then
                    R = (L / 2 + Math.Sqrt(L * L / 4 - 4 * S)) / 2
                    Min = S / R
                Else
                    ' A negative discriminant means no rectangle has this area and perimeter, so R
                    ' = √((L/2)² − S) is used instead. Example: S = 40, L = 24 gives R = √104 ≈
                    ' 10.198 and Min ≈ 3.92.
                    R = Math.Sqrt(Math.Pow(L / 2, 2) - S)
                    Min = S / R
                End If
            End If
        ElseIf EntityList.Count = 2 Then
            ' Two circles: centres closer than 0.001 count as concentric and give the radius
            ' difference. Otherwise the centre offset is also subtracted, which is the narrowest
            ' gap when the smaller circle lies inside the larger. Example: radii 10 and 6 with
            ' centres 1 apart give 4 − 1 = 3.
            If TypeOf EntityList.Item(0) Is Circle AndAlso TypeOf EntityList.Item(1) Is Circle Then
                Dim C_Ent As Circle = EntityList.Item(0)
                Dim C_Ent1 As Circle = EntityList.Item(1)
                Dim Length As Double = GetDistance(C_Ent.Center, C_Ent1.Center)

                If Length < 0.001 Then
                    H_1 = Math.Round(Math.Abs(C_Ent.Radius - C_Ent1.Radius), 2)

                Else
                    H_1 = Math.Round(Math.Abs(C_Ent.Radius - C_Ent1.Radius) - Length, 2)
                End If

            Else
                ' Any other pair uses Min = 2S/L and R = (L − 8·Min)/8. Example: S = 20, L = 24
                ' gives Min ≈ 1.667 and R ≈ 1.333, so the result is 1.33.
                S = ListArea(EntityList)
                L = ListLength(EntityList)
                Min = S * 2 / L
                R = (L - 8 * Min) / 8
            End If
        Else
            S = ListArea(EntityList)
            L = ListLength(EntityList)
            Min = S * 2 / L
            R = (L - 8 * Min) / 8
        End If
        ' H_1 is still 0 when no branch set it directly, or when a circle figure rounded to 0. The
        ' smaller of Min and R is then used, but only when neither is zero; otherwise the result
        ' stays 0.
        If H_1 = 0 Then
            If Min <> 0 AndAlso R <> 0 Then
                If Min <= R Then
                    H_1 = Math.Round(Min, 2)
                Else
                    H_1 = Math.Round(R, 2)
                End If
            End If
        End If
        Return H_1 * BL
    End Function

    ''' <summary>
    '''  计算队列的最长边的长宽比
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListLH(EntityList As List(Of Entity)) As Double
        ' Ratio of the shorter to the longer side of the largest-area entity's bounding box, so
        ' the value lies between 0 and 1. Example: a 20 × 5 box gives 0.25. The list needs an
        ' entity with positive area.
        Dim Ent As Entity = MaxEntity(EntityList)
        Dim minPnt As Point3d = MinPoint(Ent)
        Dim maxPnt As Point3d = MaxPoint(Ent)
        Dim W As Double = Math.Abs(maxPnt.X - minPnt.X)
        Dim H As Double = Math.Abs(maxPnt.Y - minPnt.Y)
        If W >= H Then
            ListLH = H / W
        Else

            ListLH = W / H
        End If
    End Function
    ''' <summary>
    '''   对队列进行分组
    '''   分组的原则是：
    '''   按照面积的大小进行分组。将面积最大的Entity的矩形的边转的45°，然后将队列中和它相交的包含在此图元的队列作为一组；否者作为下一组
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <returns></returns>
    Public Function ListGREntity(EntityList As List(Of Entity)) As Collection
        ' Returns a Collection of List(Of Entity). The passed list is de-duplicated and then used
        ' up, so every entity moves into a group and the caller's list is empty on return. Each
        ' round takes the largest remaining entity as the head and pulls in every entity strictly
        ' inside both its axis-aligned box and its 45°-rotated box; the rest wait for later
        ' rounds.
        ListGREntity = New Collection
        ListRemoveRepeatEntity(EntityList)
        ' Each round removes at least its head, so the loop ends. While two or more entities
        ' remain, one of them must have positive area for MaxEntity to return a head.
        Do Until EntityList.Count = 0
            Dim List As List(Of Entity) = New List(Of Entity)
            If EntityList.Count = 1 Then
                List.Add(EntityList.Item(0))
                EntityList.RemoveAt(0)
            Else
                Dim Ent As Entity = MaxEntity(EntityList)
                Dim minPnt As Point3d = MinPoint(Ent)
                Dim maxPnt As Point3d = MaxPoint(Ent)
                Dim Center As Point3d = GetCenter(minPnt, maxPnt)
                Dim RotMinPnt As Point3d
                Dim RotMaxPnt As Point3d
                Using CloneEnt As Entity = Ent.Clone
                    Dim TempEnt As Entity = CloneEnt
                    RotaEntity(TempEnt, Center, 45)
                    RotMinPnt = MinPoint(CloneEnt)
                    RotMaxPnt = MaxPoint(CloneEnt)
                End Using

                List.Add(Ent)
                EntityList.Remove(Ent)
                ' Runs backwards so RemoveAt keeps later indices valid. Both containment tests
                ' must pass here (AndAlso), whereas ListRemovePositionErrorEntity keeps an entity
                ' that passes either one.
                For i = EntityList.Count - 1 To 0 Step -1
                    Using Temp As Entity = EntityList(i).Clone
                        Dim TempEnt2 As Entity = Temp
                        RotaEntity(TempEnt2, Center, 45)
                        If EntitySelecWindow(EntityList.Item(i), minPnt, maxPnt) AndAlso EntitySelecWindow(Temp, RotMinPnt, RotMaxPnt) Then
                            List.Add(EntityList.Item(i))
                            EntityList.RemoveAt(i)
                        End If
                    End Using
                Next
            End If
            ListGREntity.Add(List)
        Loop
    End Function

    ''' <summary>
    '''  队列过滤，类型不对的删除
    ''' </summary>
    ''' <param name="EntityList">形状类型</param>
    ''' <returns>布尔值</returns>
    Public Function ListEntityType(ByRef EntityList As List(Of Entity)) As List(Of Entity)
        ' Walks backwards and removes, in place, every entity that CAD_Entity_Type rejects; the
        ' returned list is the same object as the one passed in.
        For i = EntityList.Count - 1 To 0 Step -1
            Dim Ent As Entity = EntityList.Item(i)
            Dim Msg As String = ""
            If Not CAD_Entity_Type(Ent, Msg) Then
                EntityList.RemoveAt(i)
            End If
        Next i
        Return EntityList
    End Function


    ''' <summary>
    ''' Opens each selected object read-only from the working database in a single transaction and
    ''' collects the Entity objects in selection order.
    ''' </summary>
    Public Function SSetToEntityList(acSSet As SelectionSet) As List(Of Entity)
        SSetToEntityList = New List(Of Entity)
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase

        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            For Each acSSObj As SelectedObject In acSSet
                Dim Ent As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                SSetToEntityList.Add(Ent)
            Next
        End Using
    End Function
    ''' <summary>
    ''' Returns True as soon as one INSERT that matches the block-name filter has at least one
    ''' attribute. It returns False when the selection finds nothing or no match has attributes. The
    ''' direct assignment to BlockReference relies on the filter admitting only INSERT entities.
    ''' </summary>
    Public Function ContainZYDrawing(acDoc As Document) As Boolean
        Dim acCurDb As Database = acDoc.Database
        Dim ed As Editor = acDoc.Editor
        Dim TVs(3) As TypedValue
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
        TVs.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 1)
        ' The wildcard matches any block name that contains ZALRIZA.
        TVs.SetValue(New TypedValue(DxfCode.BlockName, "*ZALRIZA*"), 2)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 3)
        Dim acSelFtr As New SelectionFilter(TVs)
        Dim acSSPrompt As PromptSelectionResult
        ' 通过过滤选择信息选择对象，选择块参照
        acSSPrompt = ed.SelectAll(acSelFtr)
        Dim acSSet As SelectionSet
        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    ' 打开对象用来读, 转换 SelectedEntity 为一个 
                    ' BlockReference 
                    Dim acEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                    Dim acBlkRef As BlockReference
                    acBlkRef = acEnt
                    If acBlkRef.AttributeCollection.Count > 0 Then
                        Return True

                    End If

                Next
            End Using
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Collects every marked title block (a name matching *ZALRIZA* with at least one attribute).
    ''' It drops blocks crossed by a long line, then gathers each block's entities and attributes.
    ''' When more than six blocks remain, the result is an empty list.
    ''' </summary>
    Public Function GetDocZYDrawing(acDoc As Document) As List(Of 常用未封装函数.ZY_CAD)
        GetDocZYDrawing = New List(Of 常用未封装函数.ZY_CAD)
        ' BrList collects the candidate blocks; the steps below narrow it down before any entities
        ' are gathered.
        Dim BrList As New List(Of BlockReference)
        Dim acCurDb As Database = acDoc.Database
        Dim ed As Editor = acDoc.Editor
        Dim TVs(3) As TypedValue
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
        TVs.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 1)
        TVs.SetValue(New TypedValue(DxfCode.BlockName, "*ZALRIZA*"), 2)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 3)
        Dim acSelFtr As New SelectionFilter(TVs)
        Dim acSSPrompt As PromptSelectionResult
        ' 通过过滤选择信息选择对象，选择块参照
        acSSPrompt = ed.SelectAll(acSelFtr)
        Dim acSSet As SelectionSet
        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    ' 打开对象用来读, 转换 SelectedEntity 为一个 
                    ' BlockReference 
                    Dim acEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                    Dim acBlkRef As BlockReference
                    acBlkRef = acEnt
                    If acBlkRef.AttributeCollection.Count > 0 Then
                        BrList.Add(acEnt)
                    End If

                Next
            End Using

        End If
        If BrList.Count > 0 Then
            '排除一下刚好添加了标识块的非制作表格CAD
            Dim LineList As New List(Of Line)
            ' The second filter selects LINE entities only, and only lines longer than 250 drawing
            ' units are kept for the crossing test.
            TVs = New TypedValue(0) {}
            Dim acSelFtr2 As New SelectionFilter(TVs)
            TVs.SetValue(New TypedValue(DxfCode.Start, "LINE"), 0)
            acSSPrompt = ed.SelectAll(acSelFtr2)
            If acSSPrompt.Status = PromptStatus.OK Then
                acSSet = acSSPrompt.Value

                Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                    For Each acSSObj As SelectedObject In acSSet
                        Dim acEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                        Dim Line As Line
                        Line = acEnt
                        If Line.Length > 250 Then
                            LineList.Add(Line)
                        End If

                    Next
                End Using

            End If
            If LineList.Count > 0 Then
                ' Runs backwards so RemoveAt keeps the remaining indices valid. Exit For stops at
                ' the first crossing line so each block is removed only once. The test uses the
                ' block's geometric extents, not the GetBox frame.
                For i = BrList.Count - 1 To 0 Step -1
                    Dim Br As BlockReference = BrList(i)
                    Dim MinPt_Br As Point3d = MinPoint(Br)
                    Dim MaxPt_Br As Point3d = MaxPoint(Br)
                    For Each Line As Line In LineList
                        If EntitySelectCrossingWindow(Line, MinPt_Br, MaxPt_Br) Then
                            BrList.RemoveAt(i)
                            Exit For
                        End If
                    Next
                Next
            End If
        End If


        ' The arrays are sized to the block count and filled ByRef by GetZYEntity; index i in
        ' every array refers to BrList(i).
        If BrList.Count > 0 AndAlso BrList.Count <= 6 Then
            Dim CheckAllEnt(BrList.Count - 1) As List(Of Entity)
            Dim CheckEnt(BrList.Count - 1) As List(Of Entity)
            Dim TextEnt(BrList.Count - 1) As List(Of Entity)
            Dim DimEnt(BrList.Count - 1) As List(Of Entity)
            Dim CheckFourEnt(BrList.Count - 1) As List(Of Entity)
            Dim CheckSevenEnt(BrList.Count - 1) As List(Of Entity)
            GetZYEntity(BrList, CheckAllEnt, CheckEnt, TextEnt, DimEnt, CheckFourEnt, CheckSevenEnt)
            For i = 0 To BrList.Count - 1
                ' CadName stays an empty string when the attributes have no BSTH tag.
                Dim ZYDic As Dictionary(Of String, String) = ReadBlock(BrList.Item(i))
                Dim CadName As String = ""
                If ZYDic.ContainsKey("BSTH") Then
                    CadName = ZYDic("BSTH")
                End If
                ' Keeps text in this block's frame that is a DBText whose content, with spaces
                ' removed, contains either marker phrase and whose number from GetNumber equals 1.
                ' MText and other text types never match, because only DBText is inspected.
                Dim ModifyCadNameEntityList = TextEnt(i).Where(Function(value)

                                                                   Dim ModifyCadNameID As ObjectId = ObjectId.Null
                                                                   If TypeOf value Is DBText Then
                                                                       Dim DBT As DBText = CType(value, DBText)
                                                                       Dim Temp_TextString As String = Replace(DBT.TextString, " ", "")
                                                                       If Temp_TextString.Contains("装饰面为") OrElse Temp_TextString.Contains("DECORATEDSURFACE") Then
                                                                           If GetNumber(DBT.TextString) = 1 Then
                                                                               ModifyCadNameID = DBT.ObjectId

                                                                           End If
                                                                       End If
                                                                   End If
                                                                   Return ModifyCadNameID <> ObjectId.Null
                                                               End Function).ToList
                ' Runs only when exactly one such text exists. Its box is widened 10 units to the
                ' right, and the first layer-7 entity crossing it is removed. Exit For follows
                ' Remove at once, so the For Each does not continue over the changed list.
                If ModifyCadNameEntityList.Count = 1 Then
                    Dim minPnt = MinPoint(ModifyCadNameEntityList(0))
                    Dim maxPnt = MaxPoint(ModifyCadNameEntityList(0))
                    maxPnt = New Point3d(maxPnt.X + 10, maxPnt.Y, 0)
                    For Each Ent In CheckSevenEnt(i)
                        If EntitySelectCrossingWindow(Ent, minPnt, maxPnt) Then
                            CheckSevenEnt(i).Remove(Ent)
                            Exit For

                        End If
                    Next
                End If
                ' Bundles the block, its attribute dictionary and the six entity lists at index i
                ' into one ZY_CAD result.
                GetDocZYDrawing.Add(New 常用未封装函数.ZY_CAD With {.CADName = CadName, .CADEnt = BrList.Item(i), .CADDic = ZYDic, .CheckAllEnt = CheckAllEnt(i), .CheckEnt = CheckEnt(i), .CheckFourEnt = CheckFourEnt(i), .CheckSevenEnt = CheckSevenEnt(i), .DimEnt = DimEnt(i), .TextEnt = TextEnt(i)})
            Next
        End If
        Return GetDocZYDrawing
    End Function
    ''' <summary>
    ''' The caller passes arrays sized to BrList.Count, and each slot gets a fresh list here. Five
    ''' SelectAll passes sort entities into the blocks: each entity goes to the first block, in
    ''' BrList order, whose GetBox frame strictly contains it, so it lands in at most one block's
    ''' list per pass.
    ''' </summary>
    Public Sub GetZYEntity(BrList As List(Of BlockReference), ByRef ALLCheckEnt() As List(Of Entity), ByRef CheckEnt() As List(Of Entity), ByRef TextEnt() As List(Of Entity), ByRef DimEnt() As List(Of Entity), ByRef CheckFourEnt() As List(Of Entity), ByRef CheckSevenEnt() As List(Of Entity))
        Dim VZYBox(BrList.Count - 1) As Extents3d
        Dim SumBox As New Extents3d
        ' VZYBox(i) holds block i's frame, and SumBox grows to the union of all frames for a quick
        ' rejection test.
        For i = 0 To BrList.Count - 1
            Dim MinPt, MaxPt As Point3d
            GetBox(BrList.Item(i), MinPt, MaxPt)
            VZYBox(i) = New Extents3d(MinPt, MaxPt)
            SumBox.AddPoint(MinPt)
            SumBox.AddPoint(MaxPt)
            ALLCheckEnt(i) = New List(Of Entity)
            CheckEnt(i) = New List(Of Entity)
            TextEnt(i) = New List(Of Entity)
            DimEnt(i) = New List(Of Entity)
            CheckFourEnt(i) = New List(Of Entity)
            CheckSevenEnt(i) = New List(Of Entity)
        Next

        ' Every selection runs on the active document's editor and database.
        Dim acCurDb As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim TVs(8) As TypedValue
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<OR"), 1)
        TVs.SetValue(New TypedValue(DxfCode.Start, "CIRCLE"), 2)
        TVs.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 3)
        TVs.SetValue(New TypedValue(DxfCode.Start, "ELLIPSE"), 4)
        TVs.SetValue(New TypedValue(DxfCode.Start, "REGION"), 5)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "OR>"), 6)
        TVs.SetValue(New TypedValue(DxfCode.LayerName, "1"), 7)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 8)
        Dim acSelFtr As New SelectionFilter(TVs)
        Dim acSSPrompt As PromptSelectionResult
        acSSPrompt = ed.SelectAll(acSelFtr)
        Dim acSSet As SelectionSet
        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    Dim ZYEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)

                    ' Tests against the union box first; only entities inside it go through the
                    ' per-block tests.
                    If EntitySelecWindow(ZYEnt, SumBox.MinPoint, SumBox.MaxPoint) Then
                        For i = 0 To BrList.Count - 1
                            If EntitySelecWindow(ZYEnt, VZYBox(i).MinPoint, VZYBox(i).MaxPoint) Then

                                ALLCheckEnt(i).Add(ZYEnt)
                                ' ALLCheckEnt gets every layer-1 shape in the frame, while
                                ' CheckEnt keeps only those that CAD_Entity_Type accepts.
                                If CAD_Entity_Type(ZYEnt) Then
                                    CheckEnt(i).Add(ZYEnt)
                                End If
                                Exit For
                            End If
                        Next
                    End If

                Next
            End Using
        End If


        ' The *TEXT wildcard matches any entity type whose name ends in TEXT, such as TEXT and
        ' MTEXT; all of them go to TextEnt with no layer filter.
        TVs = New TypedValue(0) {}
        TVs.SetValue(New TypedValue(DxfCode.Start, "*TEXT"), 0)
        acSelFtr = New SelectionFilter(TVs)
        acSSPrompt = ed.SelectAll(acSelFtr)
        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    Dim ZYEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                    If EntitySelecWindow(ZYEnt, SumBox.MinPoint, SumBox.MaxPoint) Then
                        For i = 0 To BrList.Count - 1
                            If EntitySelecWindow(ZYEnt, VZYBox(i).MinPoint, VZYBox(i).MaxPoint) Then

                                TextEnt(i).Add(ZYEnt)

                                Exit For
                            End If
                        Next
                    End If

                Next
            End Using
        End If


        ' Dimensions on any layer go to DimEnt by the same first-containing-frame rule.
        TVs = New TypedValue(0) {}
        TVs.SetValue(New TypedValue(DxfCode.Start, "DIMENSION"), 0)
        acSelFtr = New SelectionFilter(TVs)
        acSSPrompt = ed.SelectAll(acSelFtr)
        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    Dim ZYEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                    If EntitySelecWindow(ZYEnt, SumBox.MinPoint, SumBox.MaxPoint) Then
                        For i = 0 To BrList.Count - 1
                            If EntitySelecWindow(ZYEnt, VZYBox(i).MinPoint, VZYBox(i).MaxPoint) Then

                                DimEnt(i).Add(ZYEnt)

                                Exit For
                            End If
                        Next
                    End If

                Next
            End Using
        End If


        ' Layer-4 pass: the type check runs before the block loop, so a rejected shape is stored
        ' nowhere, and there is no all-entities list for this layer.
        TVs = New TypedValue(8) {}
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<OR"), 1)
        TVs.SetValue(New TypedValue(DxfCode.Start, "CIRCLE"), 2)
        TVs.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 3)
        TVs.SetValue(New TypedValue(DxfCode.Start, "ELLIPSE"), 4)
        TVs.SetValue(New TypedValue(DxfCode.Start, "REGION"), 5)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "OR>"), 6)
        TVs.SetValue(New TypedValue(DxfCode.LayerName, "4"), 7)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 8)
        acSelFtr = New SelectionFilter(TVs)
        acSSPrompt = ed.SelectAll(acSelFtr)

        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    Dim ZYEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                    If EntitySelecWindow(ZYEnt, SumBox.MinPoint, SumBox.MaxPoint) AndAlso CAD_Entity_Type(ZYEnt) Then
                        For i = 0 To BrList.Count - 1
                            If EntitySelecWindow(ZYEnt, VZYBox(i).MinPoint, VZYBox(i).MaxPoint) Then

                                CheckFourEnt(i).Add(ZYEnt)

                                Exit For
                            End If
                        Next
                    End If

                Next
            End Using
        End If


        ' Layer-7 pass: open curve types (SPLINE, LINE, ARC) are admitted and no type check is
        ' applied, unlike the layer-1 and layer-4 passes.
        TVs = New TypedValue(9) {}
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<OR"), 1)
        TVs.SetValue(New TypedValue(DxfCode.Start, "CIRCLE"), 2)
        TVs.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 3)
        TVs.SetValue(New TypedValue(DxfCode.Start, "SPLINE"), 4)
        TVs.SetValue(New TypedValue(DxfCode.Start, "LINE"), 5)
        TVs.SetValue(New TypedValue(DxfCode.Start, "ARC"), 6)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "OR>"), 7)
        TVs.SetValue(New TypedValue(DxfCode.LayerName, "7"), 8)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 9)
        acSelFtr = New SelectionFilter(TVs)
        acSSPrompt = ed.SelectAll(acSelFtr)

        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    Dim ZYEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                    If EntitySelecWindow(ZYEnt, SumBox.MinPoint, SumBox.MaxPoint) Then
                        For i = 0 To BrList.Count - 1
                            If EntitySelecWindow(ZYEnt, VZYBox(i).MinPoint, VZYBox(i).MaxPoint) Then

                                CheckSevenEnt(i).Add(ZYEnt)

                                Exit For
                            End If
                        Next
                    End If

                Next
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Single-block form of the layer-1 pass in GetZYEntity. It returns only shapes that
    ''' CAD_Entity_Type accepts and that lie strictly inside the block's GetBox frame, or an empty
    ''' list when the selection finds nothing.
    ''' </summary>
    Public Function GetCheckEnt(Br As BlockReference) As List(Of Entity)
        GetCheckEnt = New List(Of Entity)

        Dim acCurDb As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim TVs(8) As TypedValue
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<AND"), 0)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "<OR"), 1)
        TVs.SetValue(New TypedValue(DxfCode.Start, "CIRCLE"), 2)
        TVs.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 3)
        TVs.SetValue(New TypedValue(DxfCode.Start, "ELLIPSE"), 4)
        TVs.SetValue(New TypedValue(DxfCode.Start, "REGION"), 5)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "OR>"), 6)
        TVs.SetValue(New TypedValue(DxfCode.LayerName, "1"), 7)
        TVs.SetValue(New TypedValue(DxfCode.Operator, "AND>"), 8)
        Dim acSelFtr As New SelectionFilter(TVs)
        Dim acSSPrompt As PromptSelectionResult
        acSSPrompt = ed.SelectAll(acSelFtr)
        Dim acSSet As SelectionSet
        If acSSPrompt.Status = PromptStatus.OK Then
            acSSet = acSSPrompt.Value
            Dim minpnt, maxpnt As Point3d
            GetBox(Br, minpnt, maxpnt)
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

                For Each acSSObj As SelectedObject In acSSet
                    Dim acEnt As Entity = acTrans.GetObject(acSSObj.ObjectId, OpenMode.ForRead)
                    If EntitySelecWindow(acEnt, minpnt, maxpnt) Then
                        If CAD_Entity_Type(acEnt) Then
                            GetCheckEnt.Add(acEnt)
                        End If
                    End If

                Next
            End Using

        End If
    End Function
    ''' <summary>
    ''' The frame is anchored at the top-right corner of the block's extents. It is 282 × 200, or
    ''' 570 × 404 when the extents height is strictly between 400 and 410. MaxPt remains the extents
    ''' maximum, and MinPt gets Z = 0. Example: max (1000,500) with height 100 gives MinPt
    ''' (718,300); with height 405 it gives (430,96).
    ''' </summary>
    Public Sub GetBox(Br As BlockReference, ByRef MinPt As Point3d, ByRef MaxPt As Point3d)
        MinPt = MinPoint(Br)
        MaxPt = MaxPoint(Br)
        Dim BrHeight As Double = Math.Abs(MaxPt.Y - MinPt.Y)
        MinPt = New Point3d(MaxPt.X - 282, MaxPt.Y - 200, 0)
        If BrHeight > 400 AndAlso BrHeight < 410 Then
            MinPt = New Point3d(MaxPt.X - 570, MaxPt.Y - 404, 0)
        End If
    End Sub
    ''' <summary>
    ''' Returns the executing assembly's folder, with its trailing separator, by removing the module
    ''' file name from the full location.
    ''' </summary>
    Public Function GetMyDllPath() As String
        Return Replace(Reflection.Assembly.GetExecutingAssembly.Location, Reflection.Assembly.GetExecutingAssembly.ManifestModule.Name, "")
    End Function
    ''' <summary>
    ''' Returns an empty dictionary unless the block name contains ZALRIZA and the block has
    ''' attributes. Keys are attribute tags. A block with two attributes of the same tag makes
    ''' Dictionary.Add throw.
    ''' </summary>
    Public Function ReadBlock(Br As BlockReference) As Dictionary(Of String, String)
        ReadBlock = New Dictionary(Of String, String)
        If Br.Name.Contains("ZALRIZA") Then
            If Br.AttributeCollection.Count > 0 Then
                Using trans As Transaction = Br.ObjectId.Database.TransactionManager.StartTransaction
                    ' AttributeCollection yields ObjectIds; each one is opened through GetObject
                    ' under the transaction started just above.
                    For Each item In Br.AttributeCollection

                        Dim attid As ObjectId
                        attid = CType(item, ObjectId)
                        ' 遍历出附着属性，名称
                        Dim acAttRef As AttributeReference = attid.GetObject(OpenMode.ForRead)

                        ' Every value has its asterisks and spaces removed before the tag-specific
                        ' rules below run.
                        Dim Re As String = Replace(acAttRef.TextString, "*", "")
                        Re = Replace(Re, " ", "")
                        If acAttRef.Tag.ToString = "WD" Then
                            If Re <> "" Then
                                ' WD: a value containing %%C or %%c keeps only the characters from
                                ' the fourth one on, which drops a three-character prefix.
                                ' Example: "%%C200" becomes "200". An empty WD value becomes "0".
                                If Re.Contains("%%C") OrElse Re.Contains("%%c") Then
                                    Re = Mid(Re, 4, Len(Re) - 3)
                                End If
                            Else
                                Re = "0"
                            End If
                        ElseIf acAttRef.Tag.ToString = "BL" Then
                            ' BL is read from the raw text with only spaces removed. It must be
                            ' exactly three characters, with the first and third convertible to
                            ' numbers, and the stored value is third divided by first. Example:
                            ' "1:2" gives "2" and "2:1" gives "0.5". Any other length gives "1".
                            If Len(Replace(acAttRef.TextString, " ", "")) = 3 Then
                                Dim BL1 As Double = Mid(Replace(acAttRef.TextString, " ", ""), 1, 1)
                                Dim BL2 As Double = Mid(Replace(acAttRef.TextString, " ", ""), 3, 1)
                                Re = BL2 / BL1
                            Else
                                Re = "1"
                            End If
                        ElseIf acAttRef.Tag.ToString = "MJ" OrElse acAttRef.Tag.ToString = "ZC" OrElse acAttRef.Tag.ToString = "ZL" Then

                            ' An empty MJ, ZC or ZL value is stored as "0" so that later numeric
                            ' parsing has a value.
                            If Re = "" Then
                                Re = "0"
                            End If
                        End If
                        ReadBlock.Add(acAttRef.Tag.ToString, Re)
                    Next
                End Using
            End If
        End If

    End Function
    Public Function ReadBlock(Id As ObjectId) As Dictionary(Of String, String)
        Using trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim br As BlockReference = trans.GetObject(Id, OpenMode.ForRead)
            ReadBlock = ReadBlock(br)

        End Using
    End Function
    ''' <summary>
    ''' Only blocks whose name contains ZALRIZA are changed. For each attribute, every dictionary is
    ''' checked in order and a matching tag is written, so when several dictionaries share a tag the
    ''' last one wins. Attributes whose tag is in no dictionary stay as they are, and keys that
    ''' match no attribute are ignored.
    ''' </summary>
    Public Sub UpdateBlock(Br As BlockReference, ParamArray AttrNameVaLues As Dictionary(Of String, String)())
        If Br.Name.Contains("ZALRIZA") Then
            Using trans As Transaction = Br.ObjectId.Database.TransactionManager.StartTransaction
                For Each item In Br.AttributeCollection

                    Dim attid As ObjectId
                    attid = CType(item, ObjectId)

                    ' 遍历出附着属性，名称
                    Dim acAttRef As AttributeReference = attid.GetObject(OpenMode.ForRead)
                    For i = 0 To AttrNameVaLues.Length - 1

                        If AttrNameVaLues(i).ContainsKey(acAttRef.Tag.ToString) Then
                            ' Each attribute is opened for write only while its text is set, then
                            ' returned to read mode.
                            acAttRef.UpgradeOpen()
                            acAttRef.TextString = AttrNameVaLues(i).Item(acAttRef.Tag.ToString)
                            acAttRef.DowngradeOpen()

                        End If
                    Next

                Next
                trans.Commit()
            End Using

        End If

    End Sub
    ''' <summary>
    ''' Checks the name before delegating, so a non-matching block is opened and its transaction
    ''' committed with no change.
    ''' </summary>
    Public Sub UpdateBlock(Id As ObjectId, ParamArray AttrNameVaLues As Dictionary(Of String, String)())
        Using trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim br As BlockReference = trans.GetObject(Id, OpenMode.ForRead)
            If br.Name.Contains("ZALRIZA") Then
                UpdateBlock(br, AttrNameVaLues)
            End If
            trans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Current document's file name without folder or extension.
    ''' </summary>
    Public Function GetCurrentDocumentName() As String
        Return IO.Path.GetFileNameWithoutExtension(Application.DocumentManager.CurrentDocument.Name)

    End Function
    ''' <summary>
    ''' Removes the file-name part from the document's full name, leaving the folder with its
    ''' trailing separator.
    ''' </summary>
    Public Function GetCurrentDocumentPath() As String
        Dim Name As String = Application.DocumentManager.CurrentDocument.Name

        Return Replace(Name, IO.Path.GetFileName(Name), "")

    End Function
    ''' <summary>
    ''' Returns the names, without extension, of the .dwg files directly in the folder, excluding
    ''' subfolders; an empty path gives an empty collection.
    ''' </summary>
    Public Function GetCADFileName(path As String) As Collection
        GetCADFileName = New Collection
        If path <> "" Then
            For Each Name As String In My.Computer.FileSystem.GetFiles(path, FileIO.SearchOption.SearchTopLevelOnly, "*.dwg")
                GetCADFileName.Add(IO.Path.GetFileNameWithoutExtension(Name))
            Next

        End If

    End Function
    ''' <summary>
    ''' Spins without sleeping until 常用未封装函数.Esc becomes True, which blocks the calling thread. The
    ''' high bit &amp;H8000 of GetAsyncKeyState means the Escape key is currently down.
    ''' </summary>
    Public Sub CheckESC()
        Do Until 常用未封装函数.Esc
            If (常用未封装函数.GetAsyncKeyState(Keys.Escape) And &H8000) = &H8000 Then
                常用未封装函数.Esc = True
            Else
                常用未封装函数.Esc = False
            End If
        Loop
    End Sub
    ''' <summary>
    ''' A valid name has 4 to 22 characters, each an ASCII digit (48–57), uppercase letter (65–90),
    ''' lowercase letter (97–122), hyphen (45) or dot (46). Example: "AB-12.3" is True, "AB_12" is
    ''' False because of the underscore, and "A-1" is False because it is only three characters.
    ''' </summary>
    Public Function IsZYDrawingName(DrawingName As String) As Boolean
        If Len(DrawingName) <= 3 OrElse Len(DrawingName) > 22 Then
            Return False
        Else
            For Each C As String In DrawingName
                Select Case Asc(C)
                    Case 48 To 57
                    Case 65 To 90
                    Case 97 To 122
                    Case 45
                    Case 46
                    Case Else
                        Return False
                End Select
            Next
            Return True
        End If

    End Function
    ''' <summary>
    ''' When both corners are the origin, the drawing extents are used instead. Paper-space extents
    ''' apply when TileMode is off and CVPORT is 1; in every other case the model-space extents
    ''' apply.
    ''' </summary>
    Public Sub Zoom(pMin As Point3d, pMax As Point3d, pCenter As Point3d, dFactor As Double, Update As Boolean)
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim iCvport As Short = Application.GetSystemVariable("CVPORT")
        ' If we are in Paperspace and Pspace is active 
        If acCurDb.TileMode = True Then
            ' If we dont have an Extents use Limits 
            If pMin.Equals(New Point3d()) = True AndAlso pMax.Equals(New Point3d()) = True Then
                pMin = acCurDb.Extmin

                pMax = acCurDb.Extmax
            End If
        Else
            ' If we are in Paperspace and Mspace is active 
            If iCvport = 1 Then
                ' If we dont have an Extents use Limits 
                If pMin.Equals(New Point3d()) = True AndAlso pMax.Equals(New Point3d()) = True Then
                    pMin = acCurDb.Pextmin

                    pMax = acCurDb.Pextmax
                End If
            Else
                ' If we are in Modelspace or Model Tilemode=0 and float 
                ' If we dont have an Extents use Limits 
                If pMin.Equals(New Point3d()) = True AndAlso pMax.Equals(New Point3d()) = True Then
                    pMin = acCurDb.Extmin

                    pMax = acCurDb.Extmax
                End If
            End If
        End If

        ' Start a transaction 
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            ' Get the current view 
            Using acView As ViewTableRecord = acDoc.Editor.GetCurrentView()
                Dim acUCS As Matrix3d


                ' Builds the matrix from view coordinates to WCS: the plane of the view direction,
                ' moved to the target and twisted by −ViewTwist. It is inverted further down so
                ' that WCS extents can be brought into view coordinates.
                acUCS = Matrix3d.PlaneToWorld(acView.ViewDirection)

                acUCS = Matrix3d.Displacement(acView.Target - Point3d.Origin) * acUCS
                acUCS = Matrix3d.Rotation(-acView.ViewTwist, acView.ViewDirection, acView.Target) * acUCS

                Dim acExtents As Extents3d
                ' If a center point is specified then shift the midpoint 
                If pCenter.DistanceTo(Point3d.Origin) <> 0.0 Then
                    pMin = New Point3d(pCenter.X - (acView.Width / 2), pCenter.Y - (acView.Height / 2), 0)

                    pMax = New Point3d((acView.Width / 2) + pCenter.X, (acView.Height / 2) + pCenter.Y, 0)
                End If

                ' Create an extents object using a line 
                Using acLine As New Line(pMin, pMax)
                    ' Taking a temporary line's bounds orders the two corners, so MinPoint ≤
                    ' MaxPoint on each axis whatever order pMin and pMax came in.
                    acExtents = New Extents3d(acLine.Bounds.Value.MinPoint, acLine.Bounds.Value.MaxPoint)
                End Using


                Dim dViewRatio As Double
                dViewRatio = (acView.Width / acView.Height)
                acUCS = acUCS.Inverse()
                acExtents.TransformBy(acUCS)

                Dim dWidth As Double
                Dim dHeight As Double
                Dim pNewCentPt As Point2d

                ' If a Center Point and Magnify factor has been specified 
                If pCenter.DistanceTo(Point3d.Origin) <> 0.0 Then
                    dWidth = acView.Width
                    dHeight = acView.Height


                    ' With a centre given, a zero factor transforms the centre into view
                    ' coordinates; a nonzero factor uses it as given.
                    If dFactor = 0 Then
                        pCenter = pCenter.TransformBy(acUCS)
                    End If

                    pNewCentPt = New Point2d(pCenter.X, pCenter.Y)
                Else

                    dWidth = acExtents.MaxPoint.X - acExtents.MinPoint.X
                    dHeight = acExtents.MaxPoint.Y - acExtents.MinPoint.Y

                    ' Without a centre, the view is centred on the middle of the transformed
                    ' extents. The height is then raised when needed to match the view's
                    ' width/height ratio. Example: extents 100 × 20 in a view with ratio 2 give
                    ' 100 > 40, so the height becomes 50.
                    pNewCentPt = New Point2d(((acExtents.MaxPoint.X + acExtents.MinPoint.X) * 0.5), ((acExtents.MaxPoint.Y + acExtents.MinPoint.Y) * 0.5))
                End If

                ' Check to see if the new width fits in current window 
                If dWidth > (dHeight * dViewRatio) Then dHeight = dWidth / dViewRatio

                ' Resize and redraw the current view 
                If dFactor <> 0.0 Then
                    ' A zero factor leaves the size unchanged and only moves the centre; factor
                    ' 1.1 turns the example above into 110 × 55.
                    acView.Height = dHeight * dFactor
                    acView.Width = dWidth * dFactor
                End If

                ' Set the center of the view 
                acView.CenterPoint = pNewCentPt

                acDoc.Editor.SetCurrentView(acView)
            End Using

            ' Commit the changes 
            acTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' 将对象加入到模型空间
    ''' </summary>
    ''' <param name="ent">实体对象</param>
    ''' <returns></returns>
    Public Function AddEntityToModelspace(ByVal ent As Autodesk.AutoCAD.DatabaseServices.Entity) As ObjectId
        ' Appends the entity to model space of the working database, registers it with the
        ' transaction and commits, so the entity is database-resident afterwards. The new ObjectId
        ' is returned. The entity must not already belong to a database.
        Dim id As ObjectId = ObjectId.Null
        ' 获得当前数据库
        Dim acCurDb As Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            ' 以读的方式打开块表
            Dim acBlkTbl As BlockTable = acTrans.GetObject(acCurDb.BlockTableId, _
                                                           OpenMode.ForRead)

            ' 以写的方式打开块表记录模型空间
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), _
                                                                    OpenMode.ForWrite)

            ' 添加新对象到块表记录和事务
            id = acBlkTblRec.AppendEntity(ent)
            acTrans.AddNewlyCreatedDBObject(ent, True)

            acTrans.Commit()

        End Using
        Return id
    End Function
    ''' <summary>
    ''' 添加圆到模型空间
    ''' </summary>
    ''' <param name="center">圆心坐标</param>
    ''' <param name="radius">半径</param>
    ''' <returns></returns>
    Public Function AddCircleToModelspace(ByVal center As Point3d, ByVal radius As Double) As ObjectId
        ' The Using block disposes the circle wrapper once AddEntityToModelspace has placed it in
        ' the database.
        Using acCirc As New Circle()
            acCirc.Center = center
            acCirc.Radius = radius
            Return AddEntityToModelspace(acCirc)
        End Using


    End Function
    ''' <summary>
    ''' 添加圆弧到模型空间
    ''' </summary>
    ''' <param name="center">圆心坐标</param>
    ''' <param name="radius">半径</param>
    ''' <returns></returns>
    Public Function AddarcToModelSpace(ByVal center As Point3d, ByVal radius As Double, ByVal starDegree As Double, ByVal endDegree As Double) As ObjectId

        ' The angles are given in degrees and converted to radians, and the arc runs
        ' counterclockwise from start to end. Example: 0 to 90 draws the quarter in the first
        ' quadrant around the centre.
        Dim arc As New Arc(center, radius, DegreeToAngle(starDegree), DegreeToAngle(endDegree))
        Return AddEntityToModelspace(arc)
    End Function
    ''' <summary>
    ''' 添加文字到模型空间
    ''' </summary>
    ''' <param name="textstring">输入文字</param>
    ''' <param name="InPt">基点坐标</param>
    ''' <param name="height">文字高度</param>
    ''' <param name="WidthFactor">文字宽度因子。默认为1</param>
    ''' <returns></returns>
    Public Function AddTextToModelspace(ByVal textstring As String, ByVal InPt As Point3d, _
                ByVal height As Double, Optional ByVal WidthFactor As Double = 1) As ObjectId
        ' Sets the position, content, height and width factor before appending, because the entity
        ' is committed in the same call.
        Using myText As New DBText()
            ' 设置文字对象的位置、内容和高度
            myText.Position = InPt
            myText.TextString = textstring
            myText.Height = height
            ' 设置宽度因子(如果需要)
            myText.WidthFactor = WidthFactor
            Return AddEntityToModelspace(myText)

        End Using
    End Function
    ''' <summary>
    ''' 获取实体
    ''' </summary>
    ''' <param name="entId">实体的ObjectId</param>
    ''' <returns>实体的DBObject</returns>
    Public Function GetEntity(entId As ObjectId) As Entity
        ' Opens the entity read-only in a transaction on the id's database and returns the object
        ' obtained inside it.
        Using trans As Transaction = entId.Database.TransactionManager.StartTransaction
            Return entId.GetObject(OpenMode.ForRead)
        End Using
    End Function


    ''' <summary>
    ''' 镜像实体
    ''' </summary>
    ''' <param name="entId">镜像实体ObjectId</param>
    ''' <param name="point1">第一个点</param>
    ''' <param name="point2">第二个点</param>
    ''' <param name="isEraseSource">是否删除原本实体</param>
    ''' <returns>镜像后实体的DBObject</returns>
    Public Function MirrorEntity(entId As ObjectId, point1 As Point3d, point2 As Point3d, isEraseSource As Boolean) As Entity
        ' Mirrors across the 3D line through point1 and point2. When isEraseSource is True, the
        ' stored entity is opened for write and mirrored in place, so it becomes the returned
        ' result. Otherwise a mirrored copy that is in no database is returned and the original is
        ' untouched; the caller must add the copy to keep it.
        Dim oMirror As Entity
        '获取镜像矩阵
        Dim oMat As Matrix3d = Matrix3d.Mirroring(New Line3d(point1, point2))
        '得到事物处理句柄
        Using trans As Transaction = entId.Database.TransactionManager.StartTransaction
            If isEraseSource Then   '如果是删除原始实体以读写方式打开
                Dim ent As Entity = trans.GetObject(entId, OpenMode.ForWrite)
                '镜像
                ent.TransformBy(oMat)

                oMirror = ent
            Else '不删除则以只读方式打开
                Dim ent As Entity = trans.GetObject(entId, OpenMode.ForRead)
                '获取镜像后实体
                oMirror = ent.GetTransformedCopy(oMat)

            End If
            trans.Commit()
            Return oMirror
        End Using
    End Function

    ''' <summary>
    ''' An object not yet in a database always gets a mirrored copy, whatever isEraseSource says;
    ''' any other object goes through the ObjectId overload.
    ''' </summary>
    Public Function MirrorEntity(ent As Entity, point1 As Point3d, point2 As Point3d, isEraseSource As Boolean) As Entity
        If ent.IsNewObject Then
            Dim oMat As Matrix3d = Matrix3d.Mirroring(New Line3d(point1, point2))
            MirrorEntity = ent.GetTransformedCopy(oMat)


        Else
            MirrorEntity = MirrorEntity(ent.ObjectId, point1, point2, isEraseSource)

        End If
    End Function


    ''' <summary>
    ''' A new object is only cloned, while a database-resident one is cloned and the clone is added
    ''' to model space.
    ''' </summary>
    Public Function CopyEnt(Ent As Entity) As Entity
        If Ent.IsNewObject Then
            CopyEnt = Ent.Clone
        Else
            CopyEnt = CopyEnt(Ent.ObjectId)
        End If

    End Function


    ''' <summary>
    ''' The clone is appended to the working database's model space by AddEntityToModelspace inside
    ''' this transaction, so the returned entity is database-resident.
    ''' </summary>
    Public Function CopyEnt(Id As ObjectId) As Entity
        Using Trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim Ent As Entity = Id.GetObject(OpenMode.ForRead)
            CopyEnt = Ent.Clone
            AddEntityToModelspace(CopyEnt)
            Trans.Commit()

        End Using
    End Function

    ''' <summary>
    ''' Moves by the vector from sPt to ePt, so (0,0) to (5,2) shifts the entity by (5,2). A new
    ''' object is changed in memory; a stored one is reopened for write through its ObjectId and
    ''' committed.
    ''' </summary>
    Public Sub MoveEntity(ByRef Ent As Entity, sPt As Point3d, ePt As Point3d)
        If Ent.IsNewObject Then
            '获取位移向量
            Dim oVec As Vector3d = sPt.GetVectorTo(ePt)
            Ent.TransformBy(Matrix3d.Displacement(oVec))
        Else
            MoveEntity(Ent.ObjectId, sPt, ePt)
        End If

    End Sub
    Public Sub MoveEntity(Id As ObjectId, sPt As Point3d, ePt As Point3d)
        Using trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim ent As Entity = Id.GetObject(OpenMode.ForWrite)
            '获取位移向量
            Dim oVec As Vector3d = sPt.GetVectorTo(ePt)
            ent.TransformBy(Matrix3d.Displacement(oVec))
            trans.Commit()
        End Using
    End Sub


    ''' <summary>
    ''' Scales uniformly about BasePt. Example: factor 2 about the origin maps (3,4) to (6,8). The
    ''' in-memory or ObjectId route follows the same IsNewObject rule as MoveEntity.
    ''' </summary>
    Public Sub SalceEntity(ByRef Ent As Entity, BasePt As Point3d, SalceNum As Double)
        If Ent.IsNewObject Then
            Ent.TransformBy(Autodesk.AutoCAD.Geometry.Matrix3d.Scaling(SalceNum, BasePt))
        Else
            SalceEntity(Ent.ObjectId, BasePt, SalceNum)
        End If

    End Sub
    Public Sub SalceEntity(Id As ObjectId, BasePt As Point3d, SalceNum As Double)
        Using trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim ent As Entity = Id.GetObject(OpenMode.ForWrite)
            ent.TransformBy(Autodesk.AutoCAD.Geometry.Matrix3d.Scaling(SalceNum, BasePt))
            trans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' RotaAngle is in degrees and converted to radians, so 45 becomes π/4. The rotation is about
    ''' BasePt, around the current UCS Z axis, counterclockwise when looking down that axis.
    ''' </summary>
    Public Sub RotaEntity(ByRef Ent As Entity, BasePt As Point3d, RotaAngle As Double)
        If Ent.IsNewObject Then
            Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim UCS As Matrix3d = acDoc.Editor.CurrentUserCoordinateSystem
            Dim CCS As CoordinateSystem3d = UCS.CoordinateSystem3d
            Ent.TransformBy(Autodesk.AutoCAD.Geometry.Matrix3d.Rotation(RotaAngle / 180 * Math.PI, CCS.Zaxis, BasePt))
        Else
            RotaEntity(Ent.ObjectId, BasePt, RotaAngle)
        End If
    End Sub
    Public Sub RotaEntity(Id As ObjectId, BasePt As Point3d, RotaAngle As Double)
        Using trans As Transaction = Id.Database.TransactionManager.StartTransaction
            Dim ent As Entity = Id.GetObject(OpenMode.ForWrite)
            Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim UCS As Matrix3d = acDoc.Editor.CurrentUserCoordinateSystem
            Dim CCS As CoordinateSystem3d = UCS.CoordinateSystem3d
            ent.TransformBy(Autodesk.AutoCAD.Geometry.Matrix3d.Rotation(RotaAngle / 180 * Math.PI, CCS.Zaxis(), BasePt))
            trans.Commit()

        End Using
    End Sub
    ''' <summary>
    ''' On a new object the layer is set without checking the layer table. Colour index 256
    ''' (ByLayer), ByLayer linetype and ByLayer lineweight are applied so the layer's settings show
    ''' through.
    ''' </summary>
    Public Sub ChangeLayer(Ent As Entity, LayerName As String)


        If Ent.IsNewObject Then
            Ent.Layer = LayerName
            Ent.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 256)
            Ent.Linetype = "ByLayer"
            Ent.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLayer
        Else
            ChangeLayer(Ent.ObjectId, LayerName)
        End If

    End Sub

    Public Sub ChangeLayer(Id As ObjectId, LayerName As String)


        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Start a transaction
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction

            ' Open the Layer table for write
            Dim acLayerTbl As LayerTable
            acLayerTbl = acTrans.GetObject(acCurDb.LayerTableId, OpenMode.ForWrite)

            ' Through the database route nothing changes when the layer name does not exist; the
            ' transaction is still committed.
            If acLayerTbl.Has(LayerName) Then

                Dim acEnt As Entity = acTrans.GetObject(Id, OpenMode.ForWrite)
                acEnt.Layer = LayerName

                acEnt.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 256)
                acEnt.Linetype = "ByLayer"
                acEnt.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLayer
            End If
            ' Commit the changes and dispose of the transaction
            acTrans.Commit()

        End Using
    End Sub
    ''' <summary>
    ''' 创建一个Vector3d对象
    ''' </summary>
    ''' <param name="x">向量的x坐标</param>
    ''' <param name="y">向量的y坐标</param>
    ''' <returns>Vector3d对象</returns>
    Public Function Vector3(ByVal x As Double, ByVal y As Double) As Autodesk.AutoCAD.Geometry.Vector3d
        Return New Autodesk.AutoCAD.Geometry.Vector3d(x, y, 0)
    End Function

    ''' <summary>
    ''' 创建Z轴
    ''' </summary>
    ''' <returns>Vector3d对象</returns>
    Public Function Normal() As Autodesk.AutoCAD.Geometry.Vector3d
        Return New Autodesk.AutoCAD.Geometry.Vector3d(0, 0, 1)
    End Function

    ''' <summary>
    ''' 把角度转换为弧度
    ''' </summary>
    ''' <param name="degree">角度</param>
    ''' <returns>弧度</returns>
    Public Function DegreeToAngle(ByVal degree As Double) As Double
        Return degree * Math.PI / 180
    End Function

    ''' <summary>
    ''' 把弧度转换为角度
    ''' </summary>
    ''' <param name="angle">弧度</param>
    ''' <returns>角度</returns>
    Public Function AngleToDegree(ByVal angle As Double) As Double
        Return angle * 180 / Math.PI
    End Function


    ''' <summary>
    ''' 判断三个点是否在一条线上
    ''' </summary>
    ''' <param name="firstPoint">第一个点</param>
    ''' <param name="secondPoint">第二个点(顶点)</param>
    ''' <param name="thirdPoint">第三个点</param>
    ''' <returns>True:在一条线上 False：不在一条线上</returns>
    Public Function IsOnOneLine(ByVal firstPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal secondPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal thirdPoint As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        ' Builds vectors from the middle point to the two outer points. The points count as
        ' collinear when the angle between the vectors, rounded to 8 decimals, is 0 or π. Example:
        ' (0,0), (1,1), (2,2) gives π; (1,1), (0,0), (2,2) gives 0; both return True.
        Dim vec1 As Autodesk.AutoCAD.Geometry.Vector3d = secondPoint.GetVectorTo(firstPoint)
        Dim vec2 As Autodesk.AutoCAD.Geometry.Vector3d = secondPoint.GetVectorTo(thirdPoint)

        If Math.Round(Math.Abs(vec1.GetAngleTo(vec2)), 8) <= 0.00000001 OrElse Math.Round(Math.Abs(vec1.GetAngleTo(vec2)), 8) = Math.Round(Math.PI, 8) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same test with exact equality and no rounding, so a tiny floating-point deviation gives
    ''' False.
    ''' </summary>
    Public Function IsOnOneLineHight(ByVal firstPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal secondPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal thirdPoint As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        Dim vec1 As Autodesk.AutoCAD.Geometry.Vector3d = secondPoint.GetVectorTo(firstPoint)
        Dim vec2 As Autodesk.AutoCAD.Geometry.Vector3d = secondPoint.GetVectorTo(thirdPoint)

        If Math.Abs(vec1.GetAngleTo(vec2)) = 0 OrElse Math.Abs(vec1.GetAngleTo(vec2)) = Math.PI Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' 计算两点连线与X轴的夹角
    ''' </summary>
    ''' <param name="startPoint">起始点</param>
    ''' <param name="endPoint">终止点</param>
    ''' <returns>夹角度数</returns>
    Public Function GetAngleToXAxis(ByVal startPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal endPoint As Autodesk.AutoCAD.Geometry.Point3d) As Double
        ' GetAngleTo returns 0 to π, and multiplying by the sign of Y gives −180 to 180 degrees.
        ' Example: (1,1) gives 45 and (1,−1) gives −45. When Y is 0 the sign is 0, so both +X and
        ' −X directions give 0.
        Dim vec_x As Autodesk.AutoCAD.Geometry.Vector3d = New Autodesk.AutoCAD.Geometry.Vector3d(1, 0, 0)
        Dim vec As Autodesk.AutoCAD.Geometry.Vector3d = startPoint.GetVectorTo(endPoint)
        Return Math.Sign(vec.Y) * vec_x.GetAngleTo(vec) * 180 / Math.PI
    End Function


    ''' <summary>
    ''' 根据两个点获取两点所在直线的相对于X轴的正角度
    ''' </summary>
    ''' <param name="startPoint"></param>
    ''' <param name="endPoint"></param>
    ''' <returns></returns>
    Public Function GetRealAngle(ByVal startPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal endPoint As Autodesk.AutoCAD.Geometry.Point3d) As Double
        ' Line.Angle is measured in the XY plane from +X, from 0 up to 2π, and is converted to
        ' degrees. Example: (0,0) to (0,−1) gives 270.
        Using Ln As New Line(startPoint, endPoint)
            GetRealAngle = Ln.Angle * 180 / Math.PI
        End Using
    End Function
    ''' <summary>
    ''' 计算两点之间的距离
    ''' </summary>
    ''' <param name="Point1"></param>
    ''' <param name="Point2"></param>
    Public Function GetDistance(Point1 As Point3d, Point2 As Point3d) As Double
        ' Planar distance that ignores Z: (0,0,5) and (3,4,0) are 5 apart.
        Return Math.Sqrt(Math.Pow(Point1.X - Point2.X, 2) + Math.Pow(Point1.Y - Point2.Y, 2))
    End Function
    ''' <summary>
    ''' 获取两点的中点
    ''' </summary>
    ''' <param name="point1"></param>
    ''' <param name="point2"></param>
    ''' <returns>中点的Point3d对象</returns>
    Public Function GetCenter(ByVal point1 As Autodesk.AutoCAD.Geometry.Point3d, ByVal point2 As Autodesk.AutoCAD.Geometry.Point3d) As Autodesk.AutoCAD.Geometry.Point3d
        ' Midpoint of all three coordinates, Z included.
        Return New Autodesk.AutoCAD.Geometry.Point3d((point1.X + point2.X) / 2, (point1.Y + point2.Y) / 2, (point1.Z + point2.Z) / 2)
    End Function

    ''' <summary>
    ''' Adds the listed keywords, makes FirstKey the default, and allows both an empty reply and
    ''' free text. The reply's StringResult is returned only when the status is OK; any other status
    ''' returns an empty string.
    ''' </summary>
    Public Function CAD_GetKeyWords(Message As String, FirstKey As String, ParamArray Key() As String) As String
        CAD_GetKeyWords = ""
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim keyOptions As PromptKeywordOptions = New PromptKeywordOptions("")

        keyOptions.Message = Message

        For i = 0 To Key.Length - 1


            keyOptions.Keywords.Add(Key(i))

        Next

        keyOptions.Keywords.Default = FirstKey
        keyOptions.AllowNone = True
        keyOptions.AllowArbitraryInput = True
        Dim keyResult As PromptResult = acDoc.Editor.GetKeywords(keyOptions)
        If keyResult.Status = PromptStatus.OK Then
            CAD_GetKeyWords = keyResult.StringResult

        End If

    End Function
    Public Sub CAD_MSG(Msg As String)
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        ed.WriteMessage(Msg)

    End Sub

    ''' <summary>
    ''' Returns ObjectId.Null unless the pick finishes with OK, such as when it is cancelled.
    ''' </summary>
    Public Function SelectEnt(PromptText As String) As ObjectId
        SelectEnt = ObjectId.Null
        Dim aced As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Dim entRes As PromptEntityResult = aced.GetEntity(New PromptEntityOptions(PromptText))
        If entRes.Status = PromptStatus.OK Then
            SelectEnt = entRes.ObjectId
        End If
    End Function

    ''' <summary>
    ''' Rounds half up by scaling by 10^Num, adding 0.5 and applying Int, which floors. Example:
    ''' 1.25 to 1 place gives 12.5 + 0.5 = 13, so 1.3. Because Int floors, −1.25 gives −12, so −1.2.
    ''' A Num of 0 or less rounds to a whole number.
    ''' </summary>
    Public Function ZY_Round(Data As Double, Num As Integer) As Double

        Dim data1 As Double = 1
        For i = 0 To Num - 1
            data1 = data1 * 10

        Next
        Return Int(Data * data1 + 0.5) / data1


    End Function
    ''' <summary>
    ''' Keeps the digits and dots in order and drops everything else, then parses the result.
    ''' Example: "R12.5mm" gives 12.5 and "1:2" gives 12. A string with no digits, or a malformed
    ''' result such as two dots, gives 0.
    ''' </summary>
    Public Function GetNumber(TextString As String) As Double
        Dim a As String
        For Each C As String In TextString
            If IsNumeric(C) Then
                a = a & C
            Else
                Select Case Asc(C)

                    Case 46
                        a = a & C


                End Select
            End If
        Next
        If IsNumeric(a) Then
            Return CDbl(a)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Checks only the X axis of the active viewport's UCS. If it is not exactly (1,0,0), the
    ''' target is reset to the origin, the view direction to +Z and the UCS to identity, and True is
    ''' returned. The transaction is committed either way.
    ''' </summary>
    Public Function CADWCS(acDoc As Document) As Boolean
        CADWCS = False
        Dim acCurDb As Database = acDoc.Database
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction
            Dim VPTR As ViewportTableRecord = acTrans.GetObject(acDoc.Editor.ActiveViewportId, OpenMode.ForWrite)
            If VPTR.Ucs.Xaxis.X <> 1 OrElse VPTR.Ucs.Xaxis.Y <> 0 OrElse VPTR.Ucs.Xaxis.Z <> 0 Then
                VPTR.Target = New Point3d(0, 0, 0)
                VPTR.ViewDirection = New Vector3d(0, 0, 1)
                acDoc.Editor.CurrentUserCoordinateSystem = Matrix3d.Identity
                CADWCS = True
            End If
            acTrans.Commit()
        End Using
    End Function

    ''' <summary>
    ''' Builds the view rectangle from the active viewport record's centre, width and height, with Z
    ''' set to 0.
    ''' </summary>
    Public Sub GetCurrentViewBox(acDoc As Document, ByRef MinPt As Point3d, ByRef MaxPt As Point3d)
        Dim acCurDb As Database = acDoc.Database
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction
            Using acViewtr As ViewportTableRecord = acTrans.GetObject(acDoc.Editor.ActiveViewportId, OpenMode.ForRead)
                Dim acctPoint As Point2d = acViewtr.CenterPoint
                Dim viewwidth As Double = acViewtr.Width
                Dim viewheight As Double = acViewtr.Height

                MinPt = New Point3d(acctPoint.X - viewwidth / 2, acctPoint.Y - viewheight / 2, 0)
                MaxPt = New Point3d(acctPoint.X + viewwidth / 2, acctPoint.Y + viewheight / 2, 0)
            End Using
        End Using
    End Sub
    Public Function Count(acDoc As Document) As Integer
        Dim Return_Integer As Integer = 0
        Dim acCurDb As Database = acDoc.Database
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction
            Dim acBlkTbl As BlockTable

            acBlkTbl = acTrans.GetObject(acDoc.Database.BlockTableId, OpenMode.ForRead)

            Using acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)

                For Each acObjID As ObjectId In acBlkTblRec
                    Return_Integer = Return_Integer + 1
                Next
            End Using
        End Using
        Return Return_Integer
    End Function
    ''' <summary>
    ''' Counts the model-space entries, then walks them again and returns the entity at the last
    ''' position; an empty model space returns Nothing.
    ''' </summary>
    Public Function LastEntity(acDoc As Document) As Entity
        Dim acCurDb As Database = acDoc.Database
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction
            Dim acBlkTbl As BlockTable

            acBlkTbl = acTrans.GetObject(acDoc.Database.BlockTableId, OpenMode.ForRead)
            Dim Count As Integer = 0
            Dim Index As Integer = 0

            Using acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)

                For Each acObjID As ObjectId In acBlkTblRec
                    Count = Count + 1
                Next

                For Each acObjID As ObjectId In acBlkTblRec
                    Index = Index + 1
                    If Index = Count Then

                        LastEntity = acTrans.GetObject(acObjID, OpenMode.ForRead)
                    End If
                Next
            End Using
        End Using
    End Function
End Module
