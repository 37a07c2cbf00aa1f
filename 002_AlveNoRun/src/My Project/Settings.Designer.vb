Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property DoNotShowAgain() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("DoNotShowAgain"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set(value As Global.System.Collections.Specialized.StringCollection)
                Me("DoNotShowAgain") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("methodToBeDetermined")>
        Public Property ExcelStartupMethod() As Global.AlveNo.Run.c_WMExcel.eStartupMethod
            Get
                Return CType(Me("ExcelStartupMethod"), Global.AlveNo.Run.c_WMExcel.eStartupMethod)
            End Get
            Set(value As Global.AlveNo.Run.c_WMExcel.eStartupMethod)
                Me("ExcelStartupMethod") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.AlveNo.Run.My.MySettings
            Get
                Return Global.AlveNo.Run.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
