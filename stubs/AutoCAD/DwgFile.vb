' 这是 AutoCAD 图形文件的替身格式：纯文本，一行一条记录，只由本替身读写，可以手写。
'
'   第一行    AUTOCAD-STAND-IN DRAWING 1
'   文件头    HEADER<Tab>CLAYER=1<Tab>INSBASE=0,0,0
'   对象      类名<Tab>句柄(十六进制)<Tab>字段=值<Tab>字段=值 …
'
' 类名是 Autodesk.AutoCAD.DatabaseServices 中的类（Line、Polyline、BlockReference、LayerTableRecord …），字段是该类的
' Friend 字段（如 Line 的 P1、P2，Entity 的 LayerName、ColorIdx，Polyline 的 Verts、Bulges、IsClosed，符号表记录的
' RecordName，块参照的 Block(块表记录句柄)、Pos，属性的 AttTag、Text，标注的 StyleH(标注样式句柄)，标注样式的 Dimlfac，
' Owner 为拥有者句柄）。值：数字照写；点写 x,y,z；
' 列表用 ; 分隔；字符串中 \ Tab 换行 ; 写作 \\ \t \n \s。没写的字段取默认值。Owner 不写时，图元归模型空间，
' 符号表记录归其表；缺少的符号表、模型空间、图层 0、线型 Continuous 和样式 Standard 读入时补上。
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Module DwgFile
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Const Magic As String = "AUTOCAD-STAND-IN DRAWING 1"

        Private Function Esc(s As String) As String
            Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n").Replace(";", "\s")
        End Function
        Private Function Unesc(s As String) As String
            Dim sb As New Text.StringBuilder
            Dim i = 0
            While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    i += 1
                    sb.Append(Select_(s(i)))
                Else
                    sb.Append(s(i))
                End If
                i += 1
            End While
            Return sb.ToString
        End Function
        Private Function Select_(c As Char) As String
            Select Case c
                Case "t"c : Return vbTab
                Case "n"c : Return vbLf
                Case "s"c : Return ";"
                Case Else : Return c
            End Select
        End Function

        Friend Function Encode(v As Object) As String
            If v Is Nothing Then Return ""
            Select Case True
                Case TypeOf v Is String : Return Esc(CStr(v))
                Case TypeOf v Is Double : Return CDbl(v).ToString("R", Inv)
                Case TypeOf v Is Point3d : Dim p = CType(v, Point3d) : Return Encode(p.X) & "," & Encode(p.Y) & "," & Encode(p.Z)
                Case TypeOf v Is Vector3d : Dim p = CType(v, Vector3d) : Return Encode(p.X) & "," & Encode(p.Y) & "," & Encode(p.Z)
                Case TypeOf v Is Scale3d : Dim p = CType(v, Scale3d) : Return Encode(p.X) & "," & Encode(p.Y) & "," & Encode(p.Z)
                Case TypeOf v Is Point2d : Dim p = CType(v, Point2d) : Return Encode(p.X) & "," & Encode(p.Y)
                Case TypeOf v Is Long : Return CLng(v).ToString("X")
                Case TypeOf v Is IList : Return String.Join(";", CType(v, IEnumerable).Cast(Of Object).Select(Function(x) Encode(x)))
                Case Else : Return Convert.ToString(v, Inv)
            End Select
        End Function
        Private Function Nums(s As String) As Double()
            Return s.Split(","c).Select(Function(x) Double.Parse(x, Inv)).ToArray
        End Function
        Friend Function ParsePoint(s As String) As Point3d
            Return New Point3d(Nums(s))
        End Function
        Private Function Decode(t As Type, s As String) As Object
            If t Is GetType(String) Then Return Unesc(s)
            If t Is GetType(Double) Then Return Double.Parse(s, Inv)
            If t Is GetType(Point3d) Then Return ParsePoint(s)
            If t Is GetType(Vector3d) Then Dim a = Nums(s) : Return New Vector3d(a(0), a(1), If(a.Length > 2, a(2), 0))
            If t Is GetType(Scale3d) Then Dim a = Nums(s) : Return If(a.Length = 1, New Scale3d(a(0)), New Scale3d(a(0), a(1), a(2)))
            If t Is GetType(Point2d) Then Dim a = Nums(s) : Return New Point2d(a(0), a(1))
            If t Is GetType(Long) Then Return Convert.ToInt64(s, 16)
            If t Is GetType(Boolean) Then Return Boolean.Parse(s)
            If t.IsEnum Then Return [Enum].Parse(t, s, True)
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition Is GetType(List(Of )) Then
                Dim l = CType(Activator.CreateInstance(t), IList)
                If s <> "" Then
                    For Each x In s.Split(";"c)
                        l.Add(Decode(t.GetGenericArguments(0), x))
                    Next
                End If
                Return l
            End If
            Return Convert.ChangeType(s, t, Inv)
        End Function
        Private Function Stored(t As Type) As IEnumerable(Of FieldInfo)
            Return DBObject.AllFields(t).Where(Function(f) f.GetCustomAttributes(GetType(TransientAttribute), False).Length = 0 AndAlso Not f.IsInitOnly AndAlso Not f.Name.StartsWith("_"))
        End Function

        Friend Sub Write(db As Database, path As String)
            Dim sb As New Text.StringBuilder
            sb.AppendLine(Magic)
            sb.AppendLine("HEADER" & String.Concat(db.Header.Select(Function(kv) vbTab & kv.Key & "=" & Esc(kv.Value))))
            Dim done As New HashSet(Of Long)
            Dim visit As Action(Of DBObject) =
                Sub(o)
                    If Not done.Add(o.H) Then Return
                    If Not o.Erased Then
                        sb.Append(o.GetType.Name & vbTab & o.H.ToString("X"))
                        Dim blank = Activator.CreateInstance(o.GetType, True)
                        For Each f In Stored(o.GetType)
                            Dim v = Encode(f.GetValue(o))
                            If v <> Encode(f.GetValue(blank)) Then sb.Append(vbTab & f.Name & "=" & v)
                        Next
                        sb.AppendLine()
                    End If
                    For Each k In o.Kids.ToList
                        If db.Objects.ContainsKey(k) Then visit(db.Objects(k))
                    Next
                End Sub
            For Each o In db.Objects.Values.OrderBy(Function(x) x.H).ToList
                If o.Owner = 0 OrElse Not db.Objects.ContainsKey(o.Owner) Then visit(o)
            Next
            Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
            Directory.CreateDirectory(dir)
            ' The file written here is plain text with one record per line, whereas AutoCAD's own
            ' DWG files are binary, so files from either side cannot be opened by the other.
            File.WriteAllText(path, sb.ToString)
        End Sub

        Friend Sub Read(db As Database, path As String)
            Dim lines = File.ReadAllLines(path)
            If lines.Length = 0 OrElse lines(0) <> Magic Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidDwgVersion, "eBadDwgHeader")
            Dim order As New List(Of DBObject)
            For Each line In lines.Skip(1)
                If line.Trim = "" Then Continue For
                Dim parts = line.Split(ChrW(9))
                If parts(0) = "HEADER" Then
                    For Each p In parts.Skip(1)
                        Dim k = p.IndexOf("="c)
                        db.Header(p.Substring(0, k)) = Unesc(p.Substring(k + 1))
                    Next
                    Continue For
                End If
                Dim t = GetType(DBObject).Assembly.GetType("Autodesk.AutoCAD.DatabaseServices." & parts(0), True, True)
                Dim o = CType(Activator.CreateInstance(t, True), DBObject)
                o.H = Convert.ToInt64(parts(1), 16)
                Dim fields = Stored(t).ToDictionary(Function(f) f.Name, StringComparer.OrdinalIgnoreCase)
                For Each p In parts.Skip(2)
                    Dim k = p.IndexOf("="c)
                    fields(p.Substring(0, k)).SetValue(o, Decode(fields(p.Substring(0, k)).FieldType, p.Substring(k + 1)))
                Next
                o.Db = db
                db.Objects.Add(o.H, o)
                db.NextHandle = Math.Max(db.NextHandle, o.H + 1)
                order.Add(o)
            Next
            For Each o In order
                If o.Owner <> 0 Then db.Objects(o.Owner).Kids.Add(o.H)
            Next
            db.AddDefaults()
            For Each o In order.Where(Function(x) x.Owner = 0)
                If TypeOf o Is SymbolTableRecord AndAlso Not TypeOf o Is ViewportTableRecord Then o.Owner = TableOf(db, o).H
                If TypeOf o Is Entity Then o.Owner = db.ModelSpaceRecord.H
                If o.Owner <> 0 Then db.Objects(o.Owner).Kids.Add(o.H)
            Next
        End Sub
        Friend Function TableOf(db As Database, r As DBObject) As SymbolTable
            Select Case True
                Case TypeOf r Is BlockTableRecord : Return db.Table(Of BlockTable)()
                Case TypeOf r Is LayerTableRecord : Return db.Table(Of LayerTable)()
                Case TypeOf r Is LinetypeTableRecord : Return db.Table(Of LinetypeTable)()
                Case TypeOf r Is TextStyleTableRecord : Return db.Table(Of TextStyleTable)()
                Case Else : Return db.Table(Of DimStyleTable)()
            End Select
        End Function

        ''' <summary>同名记录在目标库中的句柄；没有就复制过去（块定义连同其内容，图层连同其线型）。</summary>
        Friend Function MapRecord(src As Database, dst As Database, h As Long) As Long
            If h = 0 OrElse src Is Nothing OrElse src Is dst OrElse Not src.Objects.ContainsKey(h) Then Return h
            Dim r = CType(src.Objects(h), SymbolTableRecord)
            Dim table = TableOf(dst, r)
            Dim found = table.Find(r.Name)
            If found IsNot Nothing Then Return found.H
            Dim c = CType(Fresh(r), SymbolTableRecord)
            If TypeOf c Is LayerTableRecord Then CType(c, LayerTableRecord).Ltype = MapRecord(src, dst, CType(r, LayerTableRecord).Ltype)
            dst.TransactionManager.Track(table)
            dst.AddObject(c, table)
            If TypeOf r Is BlockTableRecord Then
                For Each k In r.KidIds
                    CloneInto(k.Target, dst, c)
                Next
            End If
            Return c.H
        End Function
        Private Function Fresh(o As DBObject) As DBObject
            Dim c = o.CopyState
            c.Db = Nothing : c.H = 0 : c.Owner = 0 : c.Kids = New List(Of Long)
            Return c
        End Function

        ''' <summary>把图元（连同其属性和用到的图层、线型、样式、块）复制到另一个库的 owner 中。</summary>
        Friend Function CloneInto(o As DBObject, dst As Database, owner As DBObject) As DBObject
            Dim src = o.Db, c = Fresh(o)
            If TypeOf c Is Entity Then
                Dim e = CType(c, Entity)
                Dim lt = src.Table(Of LayerTable).Find(e.LayerName)
                If lt IsNot Nothing Then MapRecord(src, dst, lt.H)
                Dim ln = src.Table(Of LinetypeTable).Find(e.LinetypeName)
                If ln IsNot Nothing Then MapRecord(src, dst, ln.H)
            End If
            If TypeOf c Is DBText Then CType(c, DBText).Style = MapRecord(src, dst, CType(c, DBText).Style)
            If TypeOf c Is Dimension Then CType(c, Dimension).StyleH = MapRecord(src, dst, CType(c, Dimension).StyleH)
            If TypeOf c Is BlockReference Then CType(c, BlockReference).Block = MapRecord(src, dst, CType(c, BlockReference).Block)
            dst.AddObject(c, owner)
            For Each k In o.KidIds
                CloneInto(k.Target, dst, c)
            Next
            Return c
        End Function
    End Module
End Namespace
