' 这是 AutoCAD 运行时(Autodesk.AutoCAD.Runtime)的替身：命令特性、插件入口接口和异常，只有插件用到的部分。
Namespace Autodesk.AutoCAD.Runtime

    <Flags>
    Public Enum CommandFlags
        Redraw = 4
        Session = &H200000
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
        ''' <summary>
        ''' Only two constructors here; AutoCAD's attribute also has overloads taking a group name
        ''' and a localized name id.
        ''' </summary>
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName : Me.Flags = flags
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    Public Enum ErrorStatus
        InvalidInput = 5
        KeyNotFound = 54
        DuplicateRecordName = 79
        WasErased = 89
        FileNotFound = 97
        NotApplicable = 104
        InvalidDwgVersion = 136
    End Enum

    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus, Optional message As String = Nothing)
            MyBase.New(If(message, status.ToString))
            ErrorStatus = status
        End Sub
    End Class
End Namespace
