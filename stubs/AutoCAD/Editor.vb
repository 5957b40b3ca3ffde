' 这是 AutoCAD 命令行输入(Autodesk.AutoCAD.EditorInput)的替身：提示从宿主读取下一行输入（点 x,y[,z]；图元句柄；
' 选择集为空格分隔的句柄，或 W/C 两角点，或 ALL，都经过过滤器；关键字；字符串和数字；空行为回车，ESC 为取消），
' 窗口/交叉选择按图元几何真实计算，过滤器支持类型、图层、块名、文字（含通配符）及 <OR/<AND/<NOT。
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        None = 5000
        [Error] = -5001
        Cancel = -5002
        Keyword = -5005
        OK = 5100
    End Enum

    Public Class Keyword
        Public Property GlobalName As String
        Public Property LocalName As String
        Friend Property DisplayName As String
    End Class

    Public Class KeywordCollection
        Inherits List(Of Keyword)
        Public Property [Default] As String
        Public Overloads Sub Add(globalName As String)
            MyBase.Add(New Keyword With {.GlobalName = globalName, .LocalName = globalName})
        End Sub
        Public Overloads Sub Add(globalName As String, localName As String, displayName As String)
            MyBase.Add(New Keyword With {.GlobalName = globalName, .LocalName = localName, .DisplayName = displayName})
        End Sub
        ''' <summary>按全局名或本地名找关键字：先全名，再唯一的前缀；不分大小写。</summary>
        Friend Function Match(s As String) As String
            Dim k = Find(Function(x) String.Equals(x.GlobalName, s, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.LocalName, s, StringComparison.OrdinalIgnoreCase))
            If k Is Nothing AndAlso s <> "" Then
                Dim ks = FindAll(Function(x) x.GlobalName.StartsWith(s, StringComparison.OrdinalIgnoreCase) OrElse x.LocalName.StartsWith(s, StringComparison.OrdinalIgnoreCase))
                If ks.Count = 1 Then k = ks(0)
            End If
            Return k?.GlobalName
        End Function
        Friend ReadOnly Property Display As String
            Get
                Return If(Count = 0, "", " [" & String.Join("/", Me.Select(Function(x) If(x.DisplayName, x.LocalName))) & "]" & If([Default] Is Nothing, "", " <" & [Default] & ">"))
            End Get
        End Property
    End Class

    Public MustInherit Class PromptOptions
        Public Property Message As String = ""
        Public Property AllowNone As Boolean
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Public Class PromptEntityOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Property AllowSpaces As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Public Class PromptKeywordOptions
        Inherits PromptOptions
        Public Property AllowArbitraryInput As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = "选择对象:"
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String = ""
    End Class
    Public Class PromptPointResult
        Inherits PromptResult
        Public Property Value As Point3d
    End Class
    Public Class PromptEntityResult
        Inherits PromptResult
        Public Property ObjectId As ObjectId
    End Class
    Public Class PromptSelectionResult
        Public Property Status As PromptStatus
        Public Property Value As SelectionSet
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Inherits List(Of SelectedObject)
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly Doc As Document
        Friend Sub New(d As Document)
            Doc = d
        End Sub
        Public ReadOnly Property Document As Document
            Get
                Return Doc
            End Get
        End Property
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Host.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub
        ''' <summary>AutoCAD 自己的命令：宿主回显并答复没有这个命令。</summary>
        Public Sub Command(ParamArray parameter As Object())
            For Each p In parameter
                Host.Write(vbLf & "命令: " & CStr(p) & vbLf)
                Host.RunCommand(CStr(p))
            Next
        End Sub
        ''' <summary>
        ''' Only stored here: no prompt or selection in this class reads it, so typed points come
        ''' back unchanged, whereas AutoCAD's GetPoint returns points in the current UCS.
        ''' </summary>
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity
        Public ReadOnly Property ActiveViewportId As ObjectId
            Get
                Return Doc.Database.ActiveViewport.ObjectId
            End Get
        End Property
        Public Function GetCurrentView() As ViewTableRecord
            Dim v = Doc.Database.ActiveViewport
            Return New ViewTableRecord With {.CenterPoint = v.CenterPoint, .Width = v.Width, .Height = v.Height}
        End Function
        Public Sub SetCurrentView(v As ViewTableRecord)
            Doc.Database.ActiveViewport.SetView(v.CenterPoint, v.Width, v.Height)
        End Sub

        ' ---------- 提示 ----------

        ''' <summary>显示提示并读下一行；ESC 或输入结束时返回 Nothing。</summary>
        Private Function Ask(message As String, Optional keywords As KeywordCollection = Nothing) As String
            Return Host.ReadInput(message & If(keywords Is Nothing, "", keywords.Display) & If(message.TrimEnd.EndsWith(":") OrElse message.TrimEnd.EndsWith("："), "", ": "))
        End Function

        Public Function GetPoint(o As PromptPointOptions) As PromptPointResult
            Do
                Dim s = Ask(o.Message, o.Keywords)
                If s Is Nothing Then Return New PromptPointResult With {.Status = PromptStatus.Cancel}
                If s = "" Then Return New PromptPointResult With {.Status = PromptStatus.None}
                Dim k = o.Keywords.Match(s)
                If k IsNot Nothing Then Return New PromptPointResult With {.Status = PromptStatus.Keyword, .StringResult = k}
                Dim p = ParsePoint(s)
                If p.HasValue Then Return New PromptPointResult With {.Status = PromptStatus.OK, .Value = p.Value}
                WriteMessage(vbLf & "需要点或选项关键字。" & vbLf)
            Loop
        End Function
        Friend Shared Function ParsePoint(s As String) As Point3d?
            Dim a = s.Split(","c)
            If a.Length < 2 OrElse a.Length > 3 OrElse Not a.All(Function(x) IsNumeric(x)) Then Return Nothing
            Return New Point3d(Val(a(0)), Val(a(1)), If(a.Length = 3, Val(a(2)), 0))
        End Function

        Public Function GetEntity(o As PromptEntityOptions) As PromptEntityResult
            Do
                Dim s = Ask(o.Message, o.Keywords)
                If s Is Nothing Then Return New PromptEntityResult With {.Status = PromptStatus.Cancel}
                If s = "" Then Return New PromptEntityResult With {.Status = If(o.AllowNone, PromptStatus.None, PromptStatus.Error)}
                Dim k = o.Keywords.Match(s)
                If k IsNot Nothing Then Return New PromptEntityResult With {.Status = PromptStatus.Keyword, .StringResult = k}
                Dim id = FindEntity(s)
                If Not id.IsNull Then Return New PromptEntityResult With {.Status = PromptStatus.OK, .ObjectId = id}
                WriteMessage(vbLf & "未选择对象。" & vbLf)
            Loop
        End Function
        ''' <summary>当前空间中按句柄找到的未删除图元。</summary>
        Private Function FindEntity(handle As String) As ObjectId
            Dim h As Long
            If Not Long.TryParse(handle, Globalization.NumberStyles.HexNumber, Nothing, h) Then Return ObjectId.Null
            Return Space.FirstOrDefault(Function(i) i.H = h)
        End Function
        Private ReadOnly Property Space As IEnumerable(Of ObjectId)
            Get
                Return Doc.Database.ModelSpaceRecord.KidIds
            End Get
        End Property

        Public Function GetString(o As PromptStringOptions) As PromptResult
            Dim s = Ask(o.Message)
            If s Is Nothing Then Return New PromptResult With {.Status = PromptStatus.Cancel}
            If Not o.AllowSpaces AndAlso s.Contains(" ") Then s = s.Substring(0, s.IndexOf(" "c))
            Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = s}
        End Function

        Public Function GetKeywords(o As PromptKeywordOptions) As PromptResult
            Do
                Dim s = Ask(o.Message, o.Keywords)
                If s Is Nothing Then Return New PromptResult With {.Status = PromptStatus.Cancel}
                If s = "" AndAlso o.Keywords.Default IsNot Nothing Then Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = o.Keywords.Default}
                If s = "" AndAlso o.AllowNone Then Return New PromptResult With {.Status = PromptStatus.None}
                Dim k = o.Keywords.Match(s)
                If k IsNot Nothing Then Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = k}
                If o.AllowArbitraryInput AndAlso s <> "" Then Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = s}
                WriteMessage(vbLf & "输入无效。" & vbLf)
            Loop
        End Function

        ' ---------- 选择 ----------

        Private Function Result(ids As IEnumerable(Of ObjectId)) As PromptSelectionResult
            Dim ss As New SelectionSet
            ss.AddRange(ids.Distinct.Select(Function(i) New SelectedObject(i)))
            If ss.Count = 0 Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
            Return New PromptSelectionResult With {.Status = PromptStatus.OK, .Value = ss}
        End Function
        Private Function Filtered(ids As IEnumerable(Of ObjectId), f As SelectionFilter) As IEnumerable(Of ObjectId)
            Return ids.Where(Function(i) f Is Nothing OrElse Filter.Matches(CType(i.Target, Entity), f.Values))
        End Function

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions, Nothing)
        End Function
        Public Function GetSelection(f As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions, f)
        End Function
        Public Function GetSelection(o As PromptSelectionOptions, f As SelectionFilter) As PromptSelectionResult
            Do
                Dim s = Ask(o.MessageForAdding)
                If s Is Nothing Then Return New PromptSelectionResult With {.Status = PromptStatus.Cancel}
                If s = "" Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
                Dim w = s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim ids As IEnumerable(Of ObjectId) = Nothing
                If w.Length = 3 AndAlso (w(0).ToUpper = "W" OrElse w(0).ToUpper = "C") AndAlso ParsePoint(w(1)).HasValue AndAlso ParsePoint(w(2)).HasValue Then
                    ids = Picked(ParsePoint(w(1)).Value, ParsePoint(w(2)).Value, w(0).ToUpper = "C")
                ElseIf w.Length = 1 AndAlso w(0).ToUpper = "ALL" Then
                    ids = Space
                Else
                    Dim found = w.Select(Function(x) FindEntity(x)).ToList
                    If found.All(Function(i) Not i.IsNull) Then ids = found
                End If
                If ids IsNot Nothing Then
                    Dim r = Result(Filtered(ids, f))
                    WriteMessage("找到 " & If(r.Value Is Nothing, 0, r.Value.Count) & " 个" & vbLf)
                    Return r
                End If
                WriteMessage(vbLf & "需要点或窗口(W)/交叉(C)/全部(ALL)，或图元句柄。" & vbLf)
            Loop
        End Function
        ''' <summary>宿主没有预选集。</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Return New PromptSelectionResult With {.Status = PromptStatus.Error}
        End Function
        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function
        Public Function SelectAll(f As SelectionFilter) As PromptSelectionResult
            ' Only model space is searched here, whereas AutoCAD's SelectAll also takes entities
            ' in paper space layouts.
            Return Result(Filtered(Space, f))
        End Function
        Public Function SelectWindow(p1 As Point3d, p2 As Point3d) As PromptSelectionResult
            Return SelectWindow(p1, p2, Nothing)
        End Function
        Public Function SelectWindow(p1 As Point3d, p2 As Point3d, f As SelectionFilter) As PromptSelectionResult
            Return Result(Filtered(Picked(p1, p2, False), f))
        End Function
        Public Function SelectCrossingWindow(p1 As Point3d, p2 As Point3d, f As SelectionFilter) As PromptSelectionResult
            Return Result(Filtered(Picked(p1, p2, True), f))
        End Function
        ''' <summary>同 AutoCAD：窗口只看屏幕上的部分，即与当前视口的视图相交的部分。</summary>
        Private Function Picked(p1 As Point3d, p2 As Point3d, crossing As Boolean) As IEnumerable(Of ObjectId)
            Dim v = Doc.Database.ActiveViewport
            Dim w As New Extents3d(New Point3d(Math.Max(Math.Min(p1.X, p2.X), v.CenterPoint.X - v.Width / 2), Math.Max(Math.Min(p1.Y, p2.Y), v.CenterPoint.Y - v.Height / 2), 0),
                                   New Point3d(Math.Min(Math.Max(p1.X, p2.X), v.CenterPoint.X + v.Width / 2), Math.Min(Math.Max(p1.Y, p2.Y), v.CenterPoint.Y + v.Height / 2), 0))
            If w.MinPoint.X > w.MaxPoint.X OrElse w.MinPoint.Y > w.MaxPoint.Y Then Return New List(Of ObjectId)
            Return Space.Where(Function(i) Window.Hits(CType(i.Target, Entity), w, crossing)).ToList
        End Function
    End Class

    ''' <summary>窗口选择：图元范围全在窗口内；交叉选择：另有曲线穿过窗口（曲线按折线逼近），其他图元按范围相交。</summary>
    Friend Module Window
        Function Hits(e As Entity, w As Extents3d, crossing As Boolean) As Boolean
            Dim b = e.Extents
            If b.MinPoint.X > b.MaxPoint.X Then Return False
            If b.MinPoint.X >= w.MinPoint.X AndAlso b.MaxPoint.X <= w.MaxPoint.X AndAlso b.MinPoint.Y >= w.MinPoint.Y AndAlso b.MaxPoint.Y <= w.MaxPoint.Y Then Return True
            If Not crossing Then Return False
            If b.MaxPoint.X < w.MinPoint.X OrElse b.MinPoint.X > w.MaxPoint.X OrElse b.MaxPoint.Y < w.MinPoint.Y OrElse b.MinPoint.Y > w.MaxPoint.Y Then Return False
            Dim pts = Samples(e)
            If pts Is Nothing Then Return True
            For i = 0 To pts.Count - 2
                If SegmentHits(pts(i), pts(i + 1), w) Then Return True
            Next
            Return False
        End Function
        Private Function Samples(e As Entity) As List(Of Point3d)
            Dim r As New List(Of Point3d)
            Select Case True
                Case TypeOf e Is Line
                    r.Add(CType(e, Line).P1) : r.Add(CType(e, Line).P2)
                Case TypeOf e Is Arc
                    Dim a = CType(e, Arc)
                    For k = 0 To 128
                        r.Add(a.PointAt(a.A1 + a.TotalAngle * k / 128))
                    Next
                Case TypeOf e Is Circle
                    Dim c = CType(e, Circle)
                    For k = 0 To 128
                        r.Add(New Point3d(c.C.X + c.R * Math.Cos(k * Math.PI / 64), c.C.Y + c.R * Math.Sin(k * Math.PI / 64), 0))
                    Next
                Case TypeOf e Is Ellipse
                    Dim el = CType(e, Ellipse)
                    For k = 0 To 128
                        r.Add(el.PointAt(el.P1 + el.Sweep * k / 128))
                    Next
                Case TypeOf e Is Polyline
                    For Each s In CType(e, Polyline).Segs
                        If s.IsArc Then
                            Dim c = CType(s.ToCurve, Arc)
                            Dim pts = Enumerable.Range(0, 33).Select(Function(k) c.PointAt(c.A1 + c.TotalAngle * k / 32)).ToList
                            If Not pts(0).IsEqualTo(s.P1) Then pts.Reverse()
                            r.AddRange(pts)
                        Else
                            r.Add(s.P1) : r.Add(s.P2)
                        End If
                    Next
                Case Else
                    Return Nothing
            End Select
            Return r
        End Function
        Private Function Inside(p As Point3d, w As Extents3d) As Boolean
            Return p.X >= w.MinPoint.X AndAlso p.X <= w.MaxPoint.X AndAlso p.Y >= w.MinPoint.Y AndAlso p.Y <= w.MaxPoint.Y
        End Function
        Private Function SegmentHits(a As Point3d, b As Point3d, w As Extents3d) As Boolean
            If Inside(a, w) OrElse Inside(b, w) Then Return True
            Dim c = {New Point3d(w.MinPoint.X, w.MinPoint.Y, 0), New Point3d(w.MaxPoint.X, w.MinPoint.Y, 0), New Point3d(w.MaxPoint.X, w.MaxPoint.Y, 0), New Point3d(w.MinPoint.X, w.MaxPoint.Y, 0)}
            For k = 0 To 3
                If Cross(a, b, c(k), c((k + 1) Mod 4)) Then Return True
            Next
            Return False
        End Function
        Private Function Side(a As Point3d, b As Point3d, p As Point3d) As Double
            Return (b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X)
        End Function
        Private Function Cross(a As Point3d, b As Point3d, c As Point3d, d As Point3d) As Boolean
            Return Side(a, b, c) * Side(a, b, d) <= 0 AndAlso Side(c, d, a) * Side(c, d, b) <= 0
        End Function
    End Module

    ''' <summary>选择过滤器：组码 0 类型、8 图层、2 块名、1 文字，值可带通配符和逗号；-4 的 &lt;OR、&lt;AND、&lt;NOT 组合。</summary>
    Friend Module Filter
        Function Matches(e As Entity, values As TypedValue()) As Boolean
            Dim i = 0
            Return AllOf(e, values, i, "")
        End Function
        Private Function AllOf(e As Entity, v As TypedValue(), ByRef i As Integer, closing As String) As Boolean
            Dim results As New List(Of Boolean)
            While i < v.Length
                Dim t = v(i) : i += 1
                If t.TypeCode = -4 Then
                    Dim op = CStr(t.Value).ToUpper
                    If op.EndsWith(">") Then Exit While
                    Dim r = AllOf(e, v, i, op)
                    results.Add(r)
                Else
                    results.Add(Test(e, t))
                End If
            End While
            ' Only <OR and <NOT change the combination here, and any other -4 operator, including
            ' AutoCAD's <XOR (true when exactly one of its two operands holds), is combined as
            ' AND.
            Select Case closing
                Case "<OR" : Return results.Any(Function(x) x)
                Case "<NOT" : Return Not results.All(Function(x) x)
                Case Else : Return results.All(Function(x) x)
            End Select
        End Function
        Private Function Test(e As Entity, t As TypedValue) As Boolean
            Dim pattern = CStr(t.Value)
            Select Case t.TypeCode
                Case 0 : Return WcMatch(e.DxfName, pattern)
                Case 8 : Return WcMatch(e.LayerName, pattern)
                Case 2 : Return TypeOf e Is BlockReference AndAlso WcMatch(CType(e, BlockReference).Name, pattern)
                Case 1
                    If TypeOf e Is DBText Then Return WcMatch(CType(e, DBText).Text, pattern)
                    If TypeOf e Is MText Then Return WcMatch(CType(e, MText).Raw, pattern)
                    Return False
                ' Any other group code passes every entity here, whereas AutoCAD tests it against
                ' the entity's DXF data, for example 62 for colour.
                Case Else : Return True
            End Select
        End Function
        ''' <summary>AutoCAD 的通配符：* ? # @ [..] ~，逗号分隔多个模式，不分大小写。</summary>
        Friend Function WcMatch(s As String, pattern As String) As Boolean
            For Each p In pattern.Split(","c)
                Dim neg = p.StartsWith("~")
                If neg Then p = p.Substring(1)
                ' AutoCAD's . (any non-alphanumeric character), the ` escape and [~...] set
                ' negation get no special handling here, so they reach VB Like, where . and `
                ' match only themselves and only [!...] negates a set.
                Dim likePattern = p.ToUpper.Replace("@", "[A-Z]")
                If (s.ToUpper Like likePattern) <> neg Then Return True
            Next
            Return False
        End Function
    End Module
End Namespace
