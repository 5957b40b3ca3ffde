' 测试辅助：在本进程中启动宿主替身（与 acad.exe 同一代码），逐行输入命令和应答，读取命令行输出，
' 并像用户一样操作弹出的窗体（找到窗体，按其按钮或填其控件）。
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices

' 宿主是进程内唯一的一个（同 AutoCAD），测试不能并行。
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class HostSession
    Implements IDisposable

    ''' <summary>测试可以逐行喂入的输入。</summary>
    Private Class LineReader
        Inherits TextReader
        ''' <summary>
        ''' ReadLine blocks with no timeout (-1) until a line is added. Once CompleteAdding has been
        ''' called and the queue is empty, it returns Nothing, which tells the host that input has
        ''' ended.
        ''' </summary>
        Public ReadOnly Lines As New BlockingCollection(Of String)
        Public Overrides Function ReadLine() As String
            Dim l As String = Nothing
            Return If(Lines.TryTake(l, -1), l, Nothing)
        End Function
    End Class

    Private ReadOnly Input As New LineReader
    Private ReadOnly Output As New StringWriter
    Private ReadOnly Worker As Thread
    ''' <summary>
    ''' ZALRIZA.dll is loaded from the directory of the test assembly.
    ''' </summary>
    Public Shared ReadOnly Property PluginFolder As String = Path.GetDirectoryName(GetType(HostSession).Assembly.Location)

    ''' <summary>以图形 drawing 启动宿主并 NETLOAD 插件。</summary>
    Public Sub New(drawing As String)
        ' The host thread writes to Output through this synchronized wrapper while the test thread
        ' reads Text.
        Dim w = TextWriter.Synchronized(Output)
        ' Making the host a background thread means a host that never ends cannot keep the test
        ' process alive.
        Worker = New Thread(Sub() Host.Run({drawing}, Input, w)) With {.IsBackground = True}
        ' The host thread is made STA because Windows Forms needs it for dialogs such as the Open
        ' file dialog.
        Worker.SetApartmentState(ApartmentState.STA)
        Worker.Start()
        ' NETLOAD is queued ahead of any test input, so the plugin's commands are registered
        ' before the first command runs.
        Send("NETLOAD", Path.Combine(PluginFolder, "ZALRIZA.dll"))
    End Sub

    ''' <summary>
    ''' Send only queues the lines and returns at once. The host reads them one at a time as it asks
    ''' for input.
    ''' </summary>
    Public Sub Send(ParamArray lines As String())
        For Each l In lines
            Input.Lines.Add(l)
        Next
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return Output.ToString
        End Get
    End Property

    ''' <summary>等命令行上出现 s。</summary>
    Public Function WaitFor(s As String, Optional seconds As Integer = 30) As Boolean
        ' This polls every 50 ms. On timeout it returns False instead of throwing, so the caller
        ' can assert with the output.
        Dim t = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < t
            If Text.Contains(s) Then Return True
            Thread.Sleep(50)
        End While
        Return False
    End Function

    ''' <summary>等标题以 title 开头的窗体出现。</summary>
    Public Function WaitForForm(title As String, Optional seconds As Integer = 30) As Form
        Dim t = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < t
            Try
                ' InvokeRequired is true only for forms whose window belongs to another thread,
                ' that is, the host's UI thread.
                Dim f = System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible AndAlso x.InvokeRequired AndAlso x.Text.StartsWith(title))
                ' Mono 先置 Visible、建好窗口（此后 InvokeRequired）再运行 Load：等界面线程处理完 Load，窗体才算显示好。
                If f IsNot Nothing Then f.Invoke(New MethodInvoker(Sub() Exit Sub)) : Return f
            Catch ex As InvalidOperationException
            End Try
            Thread.Sleep(50)
        End While
        ' The message lists every open form with its message text, followed by the whole
        ' command-line output.
        Throw New TimeoutException("窗体未出现: " & title & "，已打开: " & String.Join("、", System.Windows.Forms.Application.OpenForms.Cast(Of Form).Select(Function(x) x.Text & "(" & MessageText(x) & ")")) & vbLf & Text)
    End Function

    ''' <summary>Mono 消息框显示的文字（画在窗体上，不在控件里）；别的窗体为 Nothing。</summary>
    Public Shared Function MessageText(f As Form) As String
        ' This reads the private field msgbox_text by reflection. The ?. gives Nothing for forms
        ' that do not have that field.
        Return f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
    End Function

    ''' <summary>在窗体的界面线程上操作它。</summary>
    Public Sub OnForm(f As Form, action As Action(Of Form))
        ' Invoke blocks until the action has finished on the UI thread, and exceptions thrown by
        ' the action are raised on the calling thread.
        f.Invoke(Sub() action(f))
    End Sub

    ''' <summary>按下窗体上文字为 caption 的按钮（消息框的“是/否/确定”也一样）。</summary>
    Public Sub Press(f As Form, caption As String)
        ' When no button matches, FindButton returns Nothing and the click throws inside Invoke.
        OnForm(f, Sub(x) FindButton(x, caption).PerformClick())
    End Sub
    ''' <summary>按下按钮而不等其处理完（按钮的处理在命令行上提示时用，随后 Send 应答）。</summary>
    Public Sub PressLater(f As Form, caption As String)
        ' BeginInvoke returns at once, so the test can go on sending lines while the handler waits
        ' for input.
        f.BeginInvoke(New Action(Sub() FindButton(f, caption).PerformClick()))
    End Sub
    ''' <summary>
    ''' This searches depth-first through nested containers and returns the first match. Spaces and
    ''' "&amp;" mnemonics are removed first, so a caption such as "&amp;Yes" matches "Yes".
    ''' </summary>
    Private Shared Function FindButton(c As Control, caption As String) As Button
        For Each k As Control In c.Controls
            If TypeOf k Is Button AndAlso k.Text.Replace(" ", "").Replace("&", "") = caption Then Return k
            Dim b = FindButton(k, caption)
            If b IsNot Nothing Then Return b
        Next
        Return Nothing
    End Function

    ''' <summary>存盘、退出并等宿主结束；返回全部命令行输出。</summary>
    ''' <summary>closeAnyway：关闭时图纸检测问“请确认是否关闭?”，一律答“是”。</summary>
    Public Function Finish(Optional save As Boolean = True, Optional closeAnyway As Boolean = False) As String
        If save Then Send("QSAVE")
        Send("QUIT")
        ' Completing the queue makes ReadLine return Nothing after QUIT, so the host reaches the
        ' end of its input even if QUIT does not end it.
        Input.Lines.CompleteAdding()
        Dim t = DateTime.Now.AddSeconds(60)
        ' Joining in 100 ms steps lets the loop keep answering close-confirmation boxes, for up to
        ' 60 seconds.
        While Not Worker.Join(100) AndAlso DateTime.Now < t
            If closeAnyway Then
                Dim box = System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible AndAlso x.InvokeRequired AndAlso x.Text.StartsWith("请确认是否关闭?"))
                If box IsNot Nothing Then Press(box, "Yes")
            End If
        End While
        If Worker.IsAlive Then Throw New TimeoutException("宿主未结束:" & vbLf & Text)
        Return Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' CompleteAdding is called only when Finish has not already called it, because a second
        ' call would throw. The wait is limited to 10 seconds.
        If Not Input.Lines.IsAddingCompleted Then Input.Lines.CompleteAdding()
        Worker.Join(10000)
    End Sub
End Class
