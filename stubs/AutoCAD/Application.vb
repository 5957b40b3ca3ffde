' 这是 AutoCAD 应用程序(Autodesk.AutoCAD.ApplicationServices，以及 .Core、.Internal、.Windows)的替身：文档集合、文档、
' 文档锁、关闭事件、对话框显示、系统变量、选项中的打印机路径。宿主程序本身在 Host.vb。
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.Windows
    Public Class Window
        Friend Form As Form
        Public ReadOnly Property Handle As IntPtr
            Get
                Return Form.Handle
            End Get
        End Property
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Internal
    Public Class Utils
        ''' <summary>
        ''' Does nothing in this stub; in AutoCAD it moves keyboard focus to the drawing view.
        ''' </summary>
        Public Shared Sub SetFocusToDwgView()
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public Class Application
        Friend Shared ReadOnly Docs As New DocumentCollection
        Friend Shared ReadOnly Window As New Windows.Window
        Friend Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Docs
            End Get
        End Property
        Public Shared ReadOnly Property MainWindow As Windows.Window
            Get
                Return Window
            End Get
        End Property
        Public Shared Function GetSystemVariable(name As String) As Object
            ' An unknown name, or one never set, gives Nothing here; AutoCAD returns the
            ' variable's current value and throws for a name it does not know.
            Return If(SystemVariables.ContainsKey(name), SystemVariables(name), Nothing)
        End Function
        ''' <summary>设 DIMBLK1/DIMBLK2 时，和 AutoCAD 一样在当前图中建好该箭头块。</summary>
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            SystemVariables(name) = value
            Dim db = HostApplicationServices.WorkingDatabase
            If name.ToUpper.StartsWith("DIMBLK") AndAlso CStr(value) <> "" AndAlso CStr(value) <> "." AndAlso Not db.Table(Of BlockTable).Has(CStr(value)) Then
                db.Table(Of BlockTable).Add(New BlockTableRecord With {.Name = CStr(value)})
            End If
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Application
        Inherits Core.Application
        Public Shared Sub ShowModalDialog(owner As IntPtr, form As Form, persist As Boolean)
            ' The owner handle and persist flag are ignored: AutoCAD parents the dialog to the
            ' given window and, with persist, restores its saved size and position.
            form.ShowDialog()
        End Sub
        Public Shared Sub ShowModelessDialog(owner As IntPtr, form As Form, persist As Boolean)
            form.Show()
        End Sub
        Public Shared ReadOnly Property Preferences As Object = New Preferences
    End Class

    ''' <summary>选项中的文件路径：打印机配置和打印样式放在宿主安装目录下。</summary>
    Public Class Preferences
        Public ReadOnly Property Files As New PreferencesFiles
    End Class
    Public Class PreferencesFiles
        Public ReadOnly Property PrinterConfigPath As String = IO.Path.Combine(Host.InstallFolder, "Plotters")
        Public ReadOnly Property PrinterDescPath As String = IO.Path.Combine(Host.InstallFolder, "PrinterStyleSheets")
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DocumentBeginCloseEventArgs
        Inherits EventArgs
        Friend Vetoed As Boolean
        Public Sub Veto()
            Vetoed = True
        End Sub
    End Class
    Public Delegate Sub DocumentBeginCloseEventHandler(sender As Object, e As DocumentBeginCloseEventArgs)

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Friend Sub New(d As Document)
            Document = d
        End Sub
    End Class
    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Friend Path As String
        Public Event BeginDocumentClose As DocumentBeginCloseEventHandler
        Friend Sub New(db As Database, path As String)
            Database = db : Me.Path = path : Editor = New Editor(Me)
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Path
            End Get
        End Property
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
        Public Function LockDocument() As DocumentLock
            ' The lock returned locks nothing and its Dispose is empty, whereas AutoCAD's lock
            ' holds the document until it is disposed.
            Return New DocumentLock
        End Function
        ''' <summary>字符串在当前命令结束后由宿主执行（回车分隔多个命令）。</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            ' The activate, wrapUpInactiveDoc and echoCommand flags are ignored here.
            Host.Pending.AddRange(command.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        End Sub
        ''' <summary>关闭前的事件；有处理程序否决时返回 False。</summary>
        Friend Function FireBeginClose() As Boolean
            Dim e As New DocumentBeginCloseEventArgs
            RaiseEvent BeginDocumentClose(Me, e)
            Return Not e.Vetoed
        End Function
    End Class

    Public Class DocumentCollection
        Implements IEnumerable(Of Document)
        Friend ReadOnly List As New List(Of Document)
        Private Active As Document
        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public ReadOnly Property CurrentDocument As Document
            Get
                Return Active
            End Get
        End Property
        Public Property MdiActiveDocument As Document
            Get
                Return Active
            End Get
            Set(value As Document)
                Active = value
                HostApplicationServices.WorkingDatabase = value?.Database
            End Set
        End Property
        ''' <summary>以模板（宿主目录下的 .dwt）新建文档并使之成为当前文档。</summary>
        Public Function Add(templateFileName As String) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(Host.FindFile(templateFileName), IO.FileShare.Read, True, "")
            Dim n = 1
            While List.Any(Function(d) IO.Path.GetFileName(d.Path) = "Drawing" & n & ".dwg")
                n += 1
            End While
            Return Open(db, "Drawing" & n & ".dwg")
        End Function
        Friend Function Open(db As Database, path As String) As Document
            Dim d As New Document(db, path)
            List.Add(d)
            MdiActiveDocument = d
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(d))
            Return d
        End Function
        ''' <summary>宿主重新启动（新的 AutoCAD 进程）：没有文档，也没有插件挂上的事件处理程序。</summary>
        Friend Sub Reset()
            List.Clear() : DocumentCreatedEvent = Nothing
        End Sub
        Friend Sub Close(d As Document)
            List.Remove(d)
            If Active Is d Then MdiActiveDocument = List.LastOrDefault
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return List.ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Module DocumentCollectionExtension
        <System.Runtime.CompilerServices.Extension>
        Public Function Add(docs As DocumentCollection, templateFileName As String) As Document
            Return docs.Add(templateFileName)
        End Function
    End Module
End Namespace
