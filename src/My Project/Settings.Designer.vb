Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("常规")>
        Public Property 报价类别() As String
            Get
                Return CType(Me("报价类别"), String)
            End Get
            Set
                Me("报价类别") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property SQL服务器() As String
            Get
                Return CType(Me("SQL服务器"), String)
            End Get
            Set
                Me("SQL服务器") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property 报价模式() As Integer
            Get
                Return CType(Me("报价模式"), Integer)
            End Get
            Set
                Me("报价模式") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("5")>
        Public Property 报价字体高度() As Double
            Get
                Return CType(Me("报价字体高度"), Double)
            End Get
            Set
                Me("报价字体高度") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property 智能开模() As Boolean
            Get
                Return CType(Me("智能开模"), Boolean)
            End Get
            Set
                Me("智能开模") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property 重量选择模式() As Integer
            Get
                Return CType(Me("重量选择模式"), Integer)
            End Get
            Set
                Me("重量选择模式") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2")>
        Public Property 面积精度() As Integer
            Get
                Return CType(Me("面积精度"), Integer)
            End Get
            Set
                Me("面积精度") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2")>
        Public Property 周长精度() As Integer
            Get
                Return CType(Me("周长精度"), Integer)
            End Get
            Set
                Me("周长精度") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2")>
        Public Property 直径精度() As Integer
            Get
                Return CType(Me("直径精度"), Integer)
            End Get
            Set
                Me("直径精度") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("3")>
        Public Property 重量精度() As Integer
            Get
                Return CType(Me("重量精度"), Integer)
            End Get
            Set
                Me("重量精度") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2.71")>
        Public Property 密度() As String
            Get
                Return CType(Me("密度"), String)
            End Get
            Set
                Me("密度") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property 壁厚公差标准() As Integer
            Get
                Return CType(Me("壁厚公差标准"), Integer)
            End Get
            Set
                Me("壁厚公差标准") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property PDF服务器() As String
            Get
                Return CType(Me("PDF服务器"), String)
            End Get
            Set
                Me("PDF服务器") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property 更新服务器() As String
            Get
                Return CType(Me("更新服务器"), String)
            End Get
            Set
                Me("更新服务器") = Value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ZALRIZA.My.MySettings
            Get
                Return Global.ZALRIZA.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
