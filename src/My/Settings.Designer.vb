Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8085/zportal/servlet/usws_fwbkeepalive")> _
        Public ReadOnly Property Z_PORTAL_keepalive_usws_fwbkeepaliveWSService() As String
            Get
                Return CType(Me("Z_PORTAL_keepalive_usws_fwbkeepaliveWSService"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8085/zportal/servlet/usws_fwbgettable")> _
        Public ReadOnly Property Z_PORTAL_gettable_usws_fwbgettableWSService() As String
            Get
                Return CType(Me("Z_PORTAL_gettable_usws_fwbgettableWSService"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8085/zportal/gaw/servlet/gaws_fgetconf")> _
        Public ReadOnly Property Z_PORTAL_getconfGAW_gaws_fgetconfWSService() As String
            Get
                Return CType(Me("Z_PORTAL_getconfGAW_gaws_fgetconfWSService"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8085/zportal/servlet/usws_fwbgetfederatedapplicationinfo")> _
        Public ReadOnly Property Z_PORTAL_getfederatedapplication_usws_fwbgetfederatedapplicationinfoWSService() As String
            Get
                Return CType(Me("Z_PORTAL_getfederatedapplication_usws_fwbgetfederatedapplicationinfoWSService"), String)
            End Get
        End Property
    End Class
End Namespace
