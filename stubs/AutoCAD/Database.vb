' 这是 AutoCAD 数据库(Autodesk.AutoCAD.DatabaseServices)的替身之一：句柄与 ObjectId、对象、事务（可嵌套、不提交即回滚）、
' 符号表与记录、数据库本身（侧数据库、Wblock、Insert、线型文件）。图形文件的读写在 DwgFile.vb。
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    ''' <summary>标记不写入图形文件的字段。</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Friend Class TransientAttribute
        Inherits Attribute
    End Class

    Public Enum DuplicateRecordCloning
        Ignore = 1
        Replace = 2
    End Enum

    Public Enum DwgVersion
        Current = 33
        AC1032 = 33
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(v As Long)
            Value = v
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Db As Database, H As Long
        Public Shared ReadOnly Null As ObjectId
        Friend Sub New(db As Database, h As Long)
            Me.Db = db : Me.H = h
        End Sub
        Public ReadOnly Property IsNull As Boolean
            Get
                Return H = 0 OrElse Db Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not IsNull AndAlso Db.Objects.ContainsKey(H)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Not IsValid OrElse Db.Objects(H).Erased
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(H)
            End Get
        End Property
        Friend ReadOnly Property Target As DBObject
            Get
                If Not IsValid Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "eInvalidObjectId")
                Return Db.Objects(H)
            End Get
        End Property
        ''' <summary>类名取 AcDb 加类型名（DBText 为 AcDbText），DXF 名取自图元。</summary>
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Dim o = Target, n = o.GetType.Name
                Return New RXClass("AcDb" & If(n.StartsWith("DB"), n.Substring(2), n), If(TypeOf o Is Entity, CType(o, Entity).DxfName, n.ToUpper))
            End Get
        End Property
        ''' <summary>
        ''' Without a running transaction this returns the object itself, whereas AutoCAD throws
        ''' eNoActiveTransactions; the mode is not enforced on either path.
        ''' </summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Dim tr = If(Db Is Nothing, Nothing, Db.TransactionManager.TopTransaction)
            If tr IsNot Nothing Then Return tr.GetObject(Me, mode)
            Return Target
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.IsNull AndAlso b.IsNull OrElse a.Db Is b.Db AndAlso a.H = b.H
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso Me = CType(o, ObjectId)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return H.GetHashCode
        End Function
        Public Overrides Function ToString() As String
            Return "(" & H & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(ids As IEnumerable(Of ObjectId))
            MyBase.New(ids)
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
        Implements IDisposable
        ''' <summary>按下标遍历，遍历中删去元素不出错（被删元素之后的一个被跳过）。</summary>
        Public Shadows Function GetEnumerator() As IEnumerator(Of DBObject)
            Return ByIndex.GetEnumerator
        End Function
        Private Iterator Function ByIndex() As IEnumerable(Of DBObject)
            Dim i = 0
            While i < Count
                Yield Me(i)
                i += 1
            End While
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>数据库对象。Db、H、Kids 不写入文件：Kids（所拥有对象的句柄，按次序）在读入时由各对象的 Owner 重建。</summary>
    Public MustInherit Class DBObject
        Implements IDisposable
        <Transient> Friend Db As Database
        <Transient> Friend H As Long
        <Transient> Friend Kids As New List(Of Long)
        Friend Owner As Long
        Friend Erased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Db, H)
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(H)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property
        Public ReadOnly Property IsNewObject As Boolean
            Get
                Return Db Is Nothing
            End Get
        End Property
        Public Sub [Erase]()
            [Erase](True)
        End Sub
        ''' <summary>
        ''' No open-for-write check is made here, whereas AutoCAD throws eNotOpenForWrite when
        ''' erasing an object opened only for read.
        ''' </summary>
        Public Sub [Erase](doErase As Boolean)
            If Db IsNot Nothing Then Db.TransactionManager.Track(Me)
            Erased = doErase
        End Sub
        ''' <summary>
        ''' UpgradeOpen and DowngradeOpen do nothing, since this stub never enforces open modes; in
        ''' AutoCAD they switch the object between read and write access.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub
        Public Sub DowngradeOpen()
        End Sub
        ''' <summary>
        ''' Empty here, whereas AutoCAD closes or releases the underlying native object on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Friend ReadOnly Property KidIds As IEnumerable(Of ObjectId)
            Get
                Return Kids.Where(Function(k) Db.Objects.ContainsKey(k) AndAlso Not Db.Objects(k).Erased).Select(Function(k) New ObjectId(Db, k)).ToList
            End Get
        End Property

        ''' <summary>对象状态的副本（列表另复制一份），供事务回滚和 Clone 使用。</summary>
        Friend Function CopyState() As DBObject
            Dim c = CType(MemberwiseClone(), DBObject)
            For Each f In AllFields(Me.GetType)
                Dim v = f.GetValue(c)
                If TypeOf v Is IList AndAlso v.GetType.IsGenericType Then f.SetValue(c, Activator.CreateInstance(v.GetType, v))
            Next
            Return c
        End Function
        Friend Sub RestoreState(s As DBObject)
            For Each f In AllFields(Me.GetType)
                f.SetValue(Me, f.GetValue(s))
            Next
        End Sub
        Friend Shared Function AllFields(t As Type) As List(Of FieldInfo)
            Dim r As New List(Of FieldInfo)
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                r.InsertRange(0, t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                t = t.BaseType
            End While
            Return r
        End Function
    End Class

    Public Class TransactionManager
        Friend ReadOnly Db As Database
        Friend ReadOnly Stack As New List(Of Transaction)
        Friend Sub New(db As Database)
            Me.Db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Stack.Add(t)
            Return t
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Stack.LastOrDefault
            End Get
        End Property
        ''' <summary>
        ''' Unlike AutoCAD, this works with no active transaction, because ObjectId.GetObject falls
        ''' back to the object itself.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.GetObject(mode)
        End Function
        ''' <summary>对象改动前记下原状，供最内层事务回滚。</summary>
        Friend Sub Track(o As DBObject)
            If Stack.Count > 0 Then Stack.Last.Track(o)
        End Sub
        Friend Sub Created(o As DBObject)
            If Stack.Count > 0 Then Stack.Last.Created.Add(o)
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly Manager As TransactionManager
        Friend ReadOnly Saved As New Dictionary(Of DBObject, DBObject)
        Friend ReadOnly Created As New List(Of DBObject)
        Private Done As Boolean
        Friend Sub New(m As TransactionManager)
            Manager = m
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Manager
            End Get
        End Property
        Friend Sub Track(o As DBObject)
            If Not Saved.ContainsKey(o) AndAlso Not Created.Contains(o) Then Saved(o) = o.CopyState
        End Sub
        ''' <summary>
        ''' The mode argument is ignored, so an object fetched ForRead can still be changed or
        ''' erased, whereas AutoCAD raises eNotOpenForWrite.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Dim o = id.Target
            If o.Erased Then Throw New Runtime.Exception(ErrorStatus.WasErased, "eWasErased")
            If id.Db IsNot Manager.Db Then
                id.Db.TransactionManager.Track(o)
            Else
                Track(o)
            End If
            Return o
        End Function
        Public Sub AddNewlyCreatedDBObject(o As DBObject, add As Boolean)
            If add AndAlso Not Created.Contains(o) Then Created.Add(o)
        End Sub
        Public Sub Commit()
            Done = True
            Manager.Stack.Remove(Me)
            Dim outer = Manager.TopTransaction
            If outer Is Nothing Then Return
            For Each kv In Saved
                If Not outer.Saved.ContainsKey(kv.Key) AndAlso Not outer.Created.Contains(kv.Key) Then outer.Saved(kv.Key) = kv.Value
            Next
            outer.Created.AddRange(Created)
        End Sub
        Public Sub Abort()
            If Done Then Return
            Done = True
            Manager.Stack.Remove(Me)
            For Each kv In Saved
                kv.Key.RestoreState(kv.Value)
            Next
            For Each o In Created
                Manager.Db.Remove(o)
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    ' ---------------- 符号表 ----------------

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Friend Function Find(name As String) As SymbolTableRecord
            For Each k In Kids
                Dim r = CType(Db.Objects(k), SymbolTableRecord)
                If Not r.Erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Return Nothing
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Find(name)
                If r Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound")
                Return r.ObjectId
            End Get
        End Property
        ''' <summary>
        ''' No check that the table is open for write, which AutoCAD requires before a record is
        ''' added.
        ''' </summary>
        Public Function Add(r As SymbolTableRecord) As ObjectId
            If Has(r.Name) Then Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName, "eDuplicateRecordName")
            Db.TransactionManager.Track(Me)
            Db.AddObject(r, Me)
            Return r.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return KidIds.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Friend RecordName As String = ""
        Public Property Name As String
            Get
                Return RecordName
            End Get
            Set(value As String)
                If Db IsNot Nothing Then Db.TransactionManager.Track(Me)
                RecordName = value
            End Set
        End Property
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class
    Public Class LayerTable
        Inherits SymbolTable
    End Class
    Public Class LinetypeTable
        Inherits SymbolTable
    End Class
    Public Class TextStyleTable
        Inherits SymbolTable
    End Class
    Public Class DimStyleTable
        Inherits SymbolTable
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend BaseOrigin As Point3d
        Public Property Origin As Point3d
            Get
                Return BaseOrigin
            End Get
            Set(value As Point3d)
                BaseOrigin = value
            End Set
        End Property
        Public Function AppendEntity(e As Entity) As ObjectId
            Db.TransactionManager.Track(Me)
            Db.AddObject(e, Me)
            Return e.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return KidIds.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Friend ColorIdx As Short = 7
        Friend Weight As LineWeight = LineWeight.ByLineWeightDefault
        Friend Ltype As Long
        Friend Off As Boolean
        Public Property Color As Colors.Color
            Get
                Return Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, ColorIdx)
            End Get
            Set(value As Colors.Color)
                ColorIdx = value.ColorIndex
            End Set
        End Property
        Public Property LineWeight As LineWeight
            Get
                Return Weight
            End Get
            Set(value As LineWeight)
                Weight = value
            End Set
        End Property
        Public Property LinetypeObjectId As ObjectId
            Get
                Return New ObjectId(Db, Ltype)
            End Get
            Set(value As ObjectId)
                Ltype = value.H
            End Set
        End Property
        Public Property IsOff As Boolean
            Get
                Return Off
            End Get
            Set(value As Boolean)
                Off = value
            End Set
        End Property
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Friend Description As String = ""
        Friend Pattern As New List(Of Double)
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Friend Font As String = "txt"
        Friend WidthFactor As Double = 1
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
        Friend Dimlfac As Double = 1
    End Class

    ' ---------------- 数据库 ----------------

    Partial Public Class Database
        Implements IDisposable
        Friend ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Friend NextHandle As Long = 1
        Friend ReadOnly Header As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Manager As TransactionManager
        Friend FilePath As String = ""

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Manager = New TransactionManager(Me)
            If buildDefaultDrawing Then AddDefaults()
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Manager
            End Get
        End Property
        Public ReadOnly Property Filename As String
            Get
                Return FilePath
            End Get
        End Property

        Friend Sub AddObject(o As DBObject, owner As DBObject)
            o.Db = Me
            If o.H = 0 OrElse Objects.ContainsKey(o.H) Then o.H = NextHandle
            NextHandle = Math.Max(NextHandle, o.H + 1)
            Objects(o.H) = o
            If owner IsNot Nothing Then
                o.Owner = owner.H
                owner.Kids.Add(o.H)
            End If
            Manager.Created(o)
            If TypeOf o Is BlockReference Then
                Dim br = CType(o, BlockReference)
                br.Block = DwgFile.MapRecord(br.BlockDb, Me, br.Block)
                For Each a In br.Carried
                    AddObject(a, br)
                Next
                br.Carried.Clear()
            End If
        End Sub
        ''' <summary>撤销新建对象：从库和其拥有者中去掉。</summary>
        Friend Sub Remove(o As DBObject)
            Objects.Remove(o.H)
            If Objects.ContainsKey(o.Owner) Then Objects(o.Owner).Kids.Remove(o.H)
        End Sub
        Friend Function Table(Of T As SymbolTable)() As T
            Return Objects.Values.OfType(Of T).First
        End Function
        Friend Function TableId(Of T As SymbolTable)() As ObjectId
            Dim tb = Objects.Values.OfType(Of T).FirstOrDefault
            Return If(tb Is Nothing, ObjectId.Null, tb.ObjectId)
        End Function
        Friend Function ModelSpaceRecord() As BlockTableRecord
            Return CType(Table(Of BlockTable)().Find(BlockTableRecord.ModelSpace), BlockTableRecord)
        End Function

        ''' <summary>新图的默认内容：各符号表、模型空间、图层 0、线型、文字样式和标注样式 Standard。</summary>
        Friend Sub AddDefaults()
            For Each t In New SymbolTable() {New BlockTable, New LayerTable, New LinetypeTable, New TextStyleTable, New DimStyleTable}
                If Not Objects.Values.Any(Function(o) o.GetType Is t.GetType) Then AddObject(t, Nothing)
            Next
            For Each n In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                If Not Table(Of BlockTable).Has(n) Then Table(Of BlockTable).Add(New BlockTableRecord With {.Name = n})
            Next
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                If Not Table(Of LinetypeTable).Has(n) Then Table(Of LinetypeTable).Add(New LinetypeTableRecord With {.Name = n})
            Next
            If Not Table(Of LayerTable).Has("0") Then Table(Of LayerTable).Add(New LayerTableRecord With {.Name = "0", .Ltype = Table(Of LinetypeTable).Find("Continuous").H})
            If Not Table(Of TextStyleTable).Has("Standard") Then Table(Of TextStyleTable).Add(New TextStyleTableRecord With {.Name = "Standard"})
            If Not Table(Of DimStyleTable).Has("Standard") Then Table(Of DimStyleTable).Add(New DimStyleTableRecord With {.Name = "Standard"})
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return TableId(Of BlockTable)()
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return TableId(Of LayerTable)()
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return TableId(Of LinetypeTable)()
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return TableId(Of TextStyleTable)()
            End Get
        End Property
        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return TableId(Of DimStyleTable)()
            End Get
        End Property

        ''' <summary>当前图层（CLAYER），文件头里存图层名。</summary>
        Public Property Clayer As ObjectId
            Get
                Dim lt = Table(Of LayerTable)()
                Dim r = lt.Find(If(Header.ContainsKey("CLAYER"), Header("CLAYER"), "0"))
                Return If(r Is Nothing, lt("0"), r.ObjectId)
            End Get
            Set(value As ObjectId)
                Header("CLAYER") = CType(value.Target, LayerTableRecord).Name
            End Set
        End Property
        Public ReadOnly Property TileMode As Boolean
            Get
                ' Always True here; in AutoCAD this follows the TILEMODE system variable and is
                ' False while a paper space layout is current.
                Return True
            End Get
        End Property
        ''' <summary>模型空间全部图元的范围。</summary>
        Public ReadOnly Property Extmin As Point3d
            Get
                ' Recomputed from the model space entities on every read, whereas AutoCAD returns
                ' the stored EXTMIN and EXTMAX values, which change only when extents are
                ' recalculated.
                Return ModelExtents.MinPoint
            End Get
        End Property
        Public ReadOnly Property Extmax As Point3d
            Get
                Return ModelExtents.MaxPoint
            End Get
        End Property
        ''' <summary>
        ''' Pextmin and Pextmax give the model space extents here, whereas AutoCAD gives the paper
        ''' space extents.
        ''' </summary>
        Public ReadOnly Property Pextmin As Point3d
            Get
                Return Extmin
            End Get
        End Property
        Public ReadOnly Property Pextmax As Point3d
            Get
                Return Extmax
            End Get
        End Property
        Friend ReadOnly Property ModelExtents As Extents3d
            Get
                Dim ex As New Extents3d(New Point3d(1.0E+20, 1.0E+20, 1.0E+20), New Point3d(-1.0E+20, -1.0E+20, -1.0E+20))
                For Each id In ModelSpaceRecord.KidIds
                    Try
                        ex.AddExtents(CType(id.Target, Entity).GeometricExtents)
                    Catch e As Runtime.Exception
                    End Try
                Next
                Return ex
            End Get
        End Property
        Public Property Insbase As Point3d
            Get
                Return If(Header.ContainsKey("INSBASE"), DwgFile.ParsePoint(Header("INSBASE")), Point3d.Origin)
            End Get
            Set(value As Point3d)
                Header("INSBASE") = DwgFile.Encode(value)
            End Set
        End Property

        ''' <summary>
        ''' The share, allowCPConversion and password arguments are ignored, whereas AutoCAD uses
        ''' the password to open encrypted drawings.
        ''' </summary>
        Public Sub ReadDwgFile(path As String, share As IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(path) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, "eFileNotFound")
            Objects.Clear() : Header.Clear() : NextHandle = 1
            DwgFile.Read(Me, path)
            FilePath = IO.Path.GetFullPath(path)
        End Sub
        ''' <summary>
        ''' Empty here; in AutoCAD this loads the rest of the drawing and then releases the file.
        ''' </summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub
        ''' <summary>
        ''' The version argument is ignored, whereas AutoCAD writes the drawing in the requested DWG
        ''' format.
        ''' </summary>
        Public Sub SaveAs(path As String, version As DwgVersion)
            DwgFile.Write(Me, path)
            FilePath = IO.Path.GetFullPath(path)
        End Sub

        ''' <summary>
        ''' Complex linetype elements in brackets (text or shapes) are not understood: each
        ''' comma-separated piece of them becomes 0 through Val, whereas AutoCAD loads them as part
        ''' of the pattern.
        ''' </summary>
        Public Sub LoadLineTypeFile(name As String, file As String)
            Dim path = ApplicationServices.Host.FindFile(file)
            If path Is Nothing Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, "eFileNotFound " & file)
            Dim lines = IO.File.ReadAllLines(path)
            For i = 0 To lines.Length - 2
                If lines(i).StartsWith("*" & name & ",", StringComparison.OrdinalIgnoreCase) Then
                    Dim rec As New LinetypeTableRecord With {.Name = name, .Description = lines(i).Substring(name.Length + 2)}
                    For Each p In lines(i + 1).Split(","c).Skip(1)
                        rec.Pattern.Add(Val(p))
                    Next
                    Table(Of LinetypeTable).Add(rec)
                    Return
                End If
            Next
            Throw New Runtime.Exception(ErrorStatus.InvalidInput, "eUndefinedLineType " & name)
        End Sub

        ''' <summary>把 ids 所指图元连同它们用到的图层、样式和块写进 outDb 的模型空间；basePoint 成为插入基点。</summary>
        Public Sub Wblock(outDb As Database, ids As ObjectIdCollection, basePoint As Point3d, cloning As DuplicateRecordCloning)
            ' The cloning argument is ignored, whereas in AutoCAD it decides whether records
            ' already named in outDb are kept or replaced.
            If outDb.Objects.Count = 0 Then outDb.AddDefaults()
            Dim ms = outDb.ModelSpaceRecord
            For Each id In ids
                DwgFile.CloneInto(id.Target, outDb, ms)
            Next
            outDb.Insbase = basePoint
        End Sub

        ''' <summary>以 source 的模型空间建一个块定义（基点为其插入基点），返回块表记录。</summary>
        Public Function Insert(blockName As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is ignored: source is only copied from and stays intact,
            ' whereas AutoCAD may take objects out of it when the flag is False.
            Dim bt = Table(Of BlockTable)()
            Dim btr As New BlockTableRecord With {.Name = blockName, .BaseOrigin = source.Insbase}
            Dim n = 1
            While bt.Has(btr.Name)
                btr.Name = blockName & "$" & n : n += 1
            End While
            bt.Add(btr)
            For Each id In source.ModelSpaceRecord.KidIds
                DwgFile.CloneInto(id.Target, Me, btr)
            Next
            Return btr.ObjectId
        End Function

        ''' <summary>
        ''' Empty here, whereas AutoCAD frees the native database on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class HostApplicationServices
        ''' <summary>
        ''' Stays Nothing until code sets it, whereas AutoCAD fills it with the active document's
        ''' database.
        ''' </summary>
        Public Shared Property WorkingDatabase As Database
    End Class
End Namespace
