Option Strict On
Option Explicit On

Namespace My

    ' Checked in because dotnet build runs no settings designer; kept as that designer writes it.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property FileDirectory() As String
            Get
                Return CType(Me("FileDirectory"), String)
            End Get
            Set(ByVal value As String)
                Me("FileDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property FirstRun() As Boolean
            Get
                Return CType(Me("FirstRun"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("FirstRun") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property AA() As Boolean
            Get
                Return CType(Me("AA"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AA") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("High")> _
        Public Property EventSense() As String
            Get
                Return CType(Me("EventSense"), String)
            End Get
            Set(ByVal value As String)
                Me("EventSense") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Km")> _
        Public Property Units() As String
            Get
                Return CType(Me("Units"), String)
            End Get
            Set(ByVal value As String)
                Me("Units") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Splice")> _
        Public Property LossMode() As String
            Get
                Return CType(Me("LossMode"), String)
            End Get
            Set(ByVal value As String)
                Me("LossMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1.468")> _
        Public Property IORSave() As String
            Get
                Return CType(Me("IORSave"), String)
            End Get
            Set(ByVal value As String)
                Me("IORSave") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0.5")> _
        Public Property PassFailThreshSplice() As Double
            Get
                Return CType(Me("PassFailThreshSplice"), Double)
            End Get
            Set(ByVal value As Double)
                Me("PassFailThreshSplice") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("-40")> _
        Public Property PassFailThreshORL() As Integer
            Get
                Return CType(Me("PassFailThreshORL"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("PassFailThreshORL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("10")> _
        Public Property PassFailThreshLink() As Integer
            Get
                Return CType(Me("PassFailThreshLink"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("PassFailThreshLink") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("3")> _
        Public Property PassFailThreshEnd() As Double
            Get
                Return CType(Me("PassFailThreshEnd"), Double)
            End Get
            Set(ByVal value As Double)
                Me("PassFailThreshEnd") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0.5")> _
        Public Property PassFailThreshMacro() As Double
            Get
                Return CType(Me("PassFailThreshMacro"), Double)
            End Get
            Set(ByVal value As Double)
                Me("PassFailThreshMacro") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Km")> _
        Public Property DistanceUnit() As String
            Get
                Return CType(Me("DistanceUnit"), String)
            End Get
            Set(ByVal value As String)
                Me("DistanceUnit") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.PriteNor.My.MySettings
            Get
                Return Global.PriteNor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
