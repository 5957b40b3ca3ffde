' 测试辅助：按替身图形格式写出图形文件（记录里用 | 代替 Tab），读回各记录的字段。
Public Class Drawing
    ''' <summary>
    ''' This is the full path of the written file. Run and every reader work on this file.
    ''' </summary>
    Public ReadOnly Path As String

    ''' <summary>在新的临时目录中写出 name，内容为各条记录。</summary>
    Public Sub New(name As String, ParamArray records As String())
        ' Each Drawing gets a directory of its own, named "zalriza-" plus 8 hex digits from a new
        ' GUID. That way, tests reusing a name such as "a.dwg" never clash.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath, "zalriza-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(dir)
        Path = IO.Path.Combine(dir, name)
        File.WriteAllLines(Path, {"AUTOCAD-STAND-IN DRAWING 1"}.Concat(records.Select(Function(r) r.Replace("|", vbTab))))
    End Sub

    ''' <summary>文件中的全部记录：类型、句柄及写出的字段。</summary>
    Public Function Records() As List(Of Dictionary(Of String, String))
        ' Only the format line is skipped. Field 0 is the type and field 1 the handle, or "" if
        ' there is none. Every later field must contain "=", and is split at its first "=" so a
        ' value may itself contain "=". If a key repeats, the last value is kept.
        Return File.ReadAllLines(Path).Skip(1).Select(Function(l)
                                                           Dim p = l.Split(ChrW(9))
                                                           Dim d As New Dictionary(Of String, String) From {{"Type", p(0)}, {"Handle", If(p.Length > 1, p(1), "")}}
                                                           For Each kv In p.Skip(2)
                                                               d(kv.Substring(0, kv.IndexOf("="c))) = kv.Substring(kv.IndexOf("="c) + 1)
                                                           Next
                                                           Return d
                                                       End Function).ToList
    End Function

    ''' <summary>
    ''' Each call reads the file again, so the results reflect the file as it is after Run.
    ''' </summary>
    Public Function OfType(type As String) As List(Of Dictionary(Of String, String))
        Return Records().Where(Function(r) r("Type") = type).ToList
    End Function

    Public Function Record(handle As String) As Dictionary(Of String, String)
        ' First throws when no record has that handle.
        Return Records().First(Function(r) r("Handle") = handle)
    End Function

    Public Function Layer(name As String) As Dictionary(Of String, String)
        ' This returns Nothing when no layer has that name. The tests rely on this to show that a
        ' layer was not created.
        Return OfType("LayerTableRecord").FirstOrDefault(Function(r) r.ContainsKey("RecordName") AndAlso r("RecordName") = name)
    End Function

    ''' <summary>在宿主中打开本图，输入各行，存盘退出，返回命令行输出。</summary>
    Public Function Run(ParamArray lines As String()) As String
        Using s As New HostSession(Path)
            s.Send(lines)
            ' Finish() with its default save sends QSAVE, so the file on disk holds the command's
            ' result.
            Return s.Finish()
        End Using
    End Function
End Class
