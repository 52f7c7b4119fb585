Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"), _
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
        Public Property CommPortNumber() As String
            Get
                Return CType(Me("CommPortNumber"), String)
            End Get
            Set(ByVal value As String)
                Me("CommPortNumber") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property CustomeProtocol_JumpToBootloader() As String
            Get
                Return CType(Me("CustomeProtocol_JumpToBootloader"), String)
            End Get
            Set(ByVal value As String)
                Me("CustomeProtocol_JumpToBootloader") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property CustomeProtocol_Serach() As String
            Get
                Return CType(Me("CustomeProtocol_Serach"), String)
            End Get
            Set(ByVal value As String)
                Me("CustomeProtocol_Serach") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property HexFilePatch() As String
            Get
                Return CType(Me("HexFilePatch"), String)
            End Get
            Set(ByVal value As String)
                Me("HexFilePatch") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property SerachAddStart() As Integer
            Get
                Return CType(Me("SerachAddStart"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("SerachAddStart") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("31")> _
        Public Property SerachAddEnd() As Integer
            Get
                Return CType(Me("SerachAddEnd"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("SerachAddEnd") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("NANO 485")> _
        Public Property BusType() As String
            Get
                Return CType(Me("BusType"), String)
            End Get
            Set(ByVal value As String)
                Me("BusType") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("720")> _
        Public Property Windows_High() As Integer
            Get
                Return CType(Me("Windows_High"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Windows_High") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("100")> _
        Public Property SerachTimeout() As Integer
            Get
                Return CType(Me("SerachTimeout"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("SerachTimeout") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("500")> _
        Public Property UpgradeTimeout() As Integer
            Get
                Return CType(Me("UpgradeTimeout"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("UpgradeTimeout") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("3000")> _
        Public Property BootloaderTimeout() As Integer
            Get
                Return CType(Me("BootloaderTimeout"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("BootloaderTimeout") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("115200")> _
        Public Property CommBaudRate() As Integer
            Get
                Return CType(Me("CommBaudRate"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("CommBaudRate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property chk_UpgradeAllSelect() As Boolean
            Get
                Return CType(Me("chk_UpgradeAllSelect"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("chk_UpgradeAllSelect") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1")> _
        Public Property Opt_ProtocolMode() As Integer
            Get
                Return CType(Me("Opt_ProtocolMode"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Opt_ProtocolMode") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.RS485Loader.My.MySettings
            Get
                Return Global.RS485Loader.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
