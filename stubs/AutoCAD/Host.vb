' 这是 AutoCAD 宿主程序(acad.exe)的替身：主线程上的 WinForms 消息循环（有一个不显示的主窗体）充当 AutoCAD 的界面线程；
' 读取线程从标准输入取行。一行是一个命令：插件的 CommandMethod 名（不分大小写），或宿主自己的 NETLOAD、QSAVE、
' SAVEAS 路径、CLOSE、QUIT；其余名称回显并答复未知命令。命令运行时的提示读取后续各行（规则见 Editor.vb）。
'   用法：mono acad.exe [图形.dwg]
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Module Host
        Private Lines As BlockingCollection(Of String)
        Private Output As TextWriter
        Friend ReadOnly Pending As New List(Of String)
        Private ReadOnly Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Instances As New Dictionary(Of String, Object)
        Private Busy As Boolean
        Private Running As Boolean
        Private PromptedIdle As Boolean

        ''' <summary>宿主的安装目录：acad.exe 所在目录（其中有 acad.lin、acad.dwt、Plotters、PrinterStyleSheets）。</summary>
        Public ReadOnly Property InstallFolder As String
            Get
                Return Path.GetDirectoryName(GetType(Host).Assembly.Location)
            End Get
        End Property
        ''' <summary>支持文件：给出完整路径的直接用，否则在安装目录中找。</summary>
        Friend Function FindFile(name As String) As String
            If File.Exists(name) Then Return Path.GetFullPath(name)
            Dim p = Path.Combine(InstallFolder, Path.GetFileName(name))
            Return If(File.Exists(p), p, Nothing)
        End Function

        Public Sub Main(args As String())
            Run(args, Console.In, Console.Out)
        End Sub

        ''' <summary>打开图形（没有就以 acad.dwt 新建），逐行执行 input，直到 QUIT 或输入结束。</summary>
        Public Sub Run(args As String(), input As TextReader, out As TextWriter)
            Output = out
            Dim queue As New BlockingCollection(Of String)
            Lines = queue
            Pending.Clear() : Commands.Clear() : Instances.Clear() : CoreApp.Docs.List.Clear() : CoreApp.SystemVariables.Clear()
            CoreApp.SystemVariables("CVPORT") = 2S
            CoreApp.Docs.Reset()
            Directory.CreateDirectory(CType(Application.Preferences, Preferences).Files.PrinterConfigPath)
            Directory.CreateDirectory(CType(Application.Preferences, Preferences).Files.PrinterDescPath)
            ' AutoCAD 2018 装在系统盘的 Program Files 下（插件的日志 ZALRIZA.txt 写在那里）
            Directory.CreateDirectory(Environ("SystemDrive") & "\Program Files\Autodesk\AutoCAD 2018")
            Dim reader As New Thread(Sub()
                                         Do
                                             Dim l = input.ReadLine
                                             If l Is Nothing Then Exit Do
                                             queue.Add(l)
                                         Loop
                                         queue.CompleteAdding()
                                     End Sub) With {.IsBackground = True}
            reader.Start()
            CoreApp.Window.Form = New Form With {.ShowInTaskbar = False, .Text = "AutoCAD"}
            Dim unused = CoreApp.Window.Form.Handle
            Try
                If args.Length > 0 Then
                    OpenDrawing(args(0))
                Else
                    CoreApp.Docs.Add("acad.dwt")
                End If
            Catch ex As System.Exception
                Write("无法打开图形: " & ex.Message & vbLf)
                Return
            End Try
            Running = True
            Write("命令: ")
            While Running
                System.Windows.Forms.Application.DoEvents()
                Tick()
                Thread.Sleep(10)
            End While
            CoreApp.Window.Form.Dispose()
        End Sub

        Private Sub OpenDrawing(file As String)
            Dim db As New Database(False, True)
            If IO.File.Exists(file) Then
                db.ReadDwgFile(file, FileShare.ReadWrite, True, "")
            Else
                db.ReadDwgFile(FindFile("acad.dwt"), FileShare.Read, True, "")
            End If
            CoreApp.Docs.Open(db, Path.GetFullPath(file))
        End Sub

        Private AtLineStart As Boolean = True
        Friend Sub Write(s As String)
            If s = "" Then Return
            SyncLock Output
                s = s.Replace(vbCr, vbLf)
                If AtLineStart AndAlso s.StartsWith(vbLf) Then s = s.Substring(1)
                AtLineStart = s.EndsWith(vbLf)
                Output.Write(s)
                Output.Flush()
            End SyncLock
        End Sub

        ''' <summary>提示：显示后等下一行，等待时照常处理窗口消息（非模态窗体仍可操作）。ESC 或输入结束返回 Nothing。</summary>
        Friend Function ReadInput(prompt As String) As String
            If Not Busy Then PromptedIdle = True   ' 没有命令在运行时（非模态窗体提示），之后再显示“命令: ”
            Write(vbLf & prompt.TrimStart(ChrW(10), ChrW(13)))   ' 提示总从新的一行开始（同 AutoCAD）
            Dim l As String = Nothing
            Do
                If Lines.TryTake(l, 20) Then Exit Do
                If Lines.IsCompleted Then
                    Write("*取消*" & vbLf)
                    Return Nothing
                End If
                System.Windows.Forms.Application.DoEvents()
            Loop
            Write(l & vbLf)
            If l.Trim.ToUpper = "ESC" Then
                Write("*取消*" & vbLf)
                Return Nothing
            End If
            Return l.Trim
        End Function

        ''' <summary>消息循环每轮取一行命令执行（SendStringToExecute 排的命令优先）。</summary>
        Private Sub Tick()
            If Busy OrElse Not Running Then Return
            If PromptedIdle Then PromptedIdle = False : Write(If(AtLineStart, "", vbLf) & "命令: ")
            Busy = True
            Try
                Dim l As String = Nothing
                If Pending.Count > 0 Then
                    l = Pending(0) : Pending.RemoveAt(0)
                    Write(l & vbLf)
                ElseIf Lines.TryTake(l) Then
                    Write(l & vbLf)
                ElseIf Lines.IsCompleted Then
                    Quit(True)
                    Return
                Else
                    Return
                End If
                If l.Trim <> "" Then RunCommand(l.Trim)
                If Running Then Write(If(AtLineStart, "", vbLf) & "命令: ")
            Finally
                Busy = False
            End Try
        End Sub

        ''' <summary>执行一个命令名；插件命令出错时把异常显示在命令行上。</summary>
        Friend Sub RunCommand(name As String)
            Dim doc = CoreApp.Docs.MdiActiveDocument
            Select Case name.ToUpper
                Case "NETLOAD"
                    ' The assembly path is read from the next input line, whereas AutoCAD with
                    ' FILEDIA on shows a file dialog.
                    Dim p = ReadInput("选择 .NET 程序集: ")
                    If p IsNot Nothing Then NetLoad(p)
                Case "QSAVE"
                    doc.Database.SaveAs(doc.Path, DwgVersion.Current)
                    Write("已保存 " & doc.Path & vbLf)
                Case "CLOSE"
                    CloseDocument(doc, False)
                Case "QUIT"
                    Quit(False)
                Case Else
                    If name.ToUpper.StartsWith("SAVEAS") Then
                        Dim p = name.Substring(6).Trim
                        If p = "" Then p = ReadInput("文件名: ")
                        If p Is Nothing Then Return
                        doc.Database.SaveAs(p, DwgVersion.Current)
                        doc.Path = Path.GetFullPath(p)
                        Write("已保存 " & doc.Path & vbLf)
                    ElseIf Commands.ContainsKey(name) Then
                        Invoke(Commands(name), doc)
                    Else
                        Write("未知命令""" & name.ToUpper & """。按 F1 查看帮助。" & vbLf)
                    End If
            End Select
        End Sub

        Private Sub Invoke(m As MethodInfo, doc As Document)
            Try
                Dim target As Object = Nothing
                If Not m.IsStatic Then
                    Dim key = m.DeclaringType.FullName & "|" & If(doc?.Path, "")
                    ' Instances are cached by declaring type and document path. Two documents
                    ' under the same path therefore share one object, and a SAVEAS to a new path
                    ' gets a fresh one. AutoCAD instead creates one instance per open document.
                    If Not Instances.ContainsKey(key) Then Instances(key) = Activator.CreateInstance(m.DeclaringType)
                    target = Instances(key)
                End If
                m.Invoke(target, Nothing)
            Catch ex As TargetInvocationException
                ' A failing plugin command is reported on the command line and the loop goes on.
                ' AutoCAD shows an unhandled-exception dialog instead.
                Write(vbLf & "命令出错: " & ex.InnerException.GetType.Name & ": " & ex.InnerException.Message & vbLf) : If Environ("ACAD_TRACE") <> "" Then Write(ex.InnerException.StackTrace & vbLf)
            End Try
        End Sub

        ''' <summary>载入插件：登记其中所有 CommandMethod，创建其 IExtensionApplication 并调用 Initialize。</summary>
        Private Sub NetLoad(p As String)
            Dim asm As Assembly
            Try
                asm = Assembly.LoadFrom(Path.GetFullPath(p.Trim(""""c)))
            Catch ex As System.Exception
                Write("无法载入程序集: " & ex.Message & vbLf)
                Return
            End Try
            For Each t In asm.GetTypes
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
                    For Each a In m.GetCustomAttributes(GetType(CommandMethodAttribute), False).Cast(Of CommandMethodAttribute)
                        Commands(a.GlobalName) = m
                    Next
                Next
            Next
            For Each t In asm.GetTypes.Where(Function(x) GetType(IExtensionApplication).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
                Try
                    CType(Activator.CreateInstance(t), IExtensionApplication).Initialize()
                Catch ex As System.Exception
                    Write("Initialize 出错: " & ex.Message & vbLf)
                End Try
            Next
        End Sub

        ''' <summary>关闭文档：先发关闭事件，被否决则保留；force 时（输入结束）不理会否决。</summary>
        Private Function CloseDocument(doc As Document, force As Boolean) As Boolean
            If doc Is Nothing Then Return True
            CoreApp.Docs.MdiActiveDocument = doc   ' 关闭的文档先成为当前文档（同 AutoCAD）
            If Not doc.FireBeginClose() AndAlso Not force Then
                Write("关闭已取消。" & vbLf)
                Return False
            End If
            CoreApp.Docs.Close(doc)
            Write("已关闭 " & doc.Path & vbLf)
            Return True
        End Function

        Private Sub Quit(force As Boolean)
            For Each d In CoreApp.Docs.ToList
                If Not CloseDocument(d, force) Then Return
            Next
            Running = False
        End Sub
    End Module
End Namespace
