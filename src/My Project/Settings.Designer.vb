' The program's settings: read from TurboTaxExport.exe.config (applicationSettings), with these defaults.
Namespace My
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("Data Source=localhost;Initial Catalog=M3;Integrated Security=SSPI")>
        Public ReadOnly Property M3DSN() As String
            Get
                Return CType(Me("M3DSN"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property M3UserName() As String
            Get
                Return CType(Me("M3UserName"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property M3Password() As String
            Get
                Return CType(Me("M3Password"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("W2Export")>
        Public ReadOnly Property ServiceName() As String
            Get
                Return CType(Me("ServiceName"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("900")>
        Public ReadOnly Property SpecRunnerTimeOut() As Integer
            Get
                Return CType(Me("SpecRunnerTimeOut"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("M3")>
        Public ReadOnly Property M3Database() As String
            Get
                Return CType(Me("M3Database"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("localhost")>
        Public ReadOnly Property M3SQLServer() As String
            Get
                Return CType(Me("M3SQLServer"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property EmailServerName() As String
            Get
                Return CType(Me("EmailServerName"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public ReadOnly Property EmailServerPort() As Integer
            Get
                Return CType(Me("EmailServerPort"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public ReadOnly Property EmailUseSSL() As Boolean
            Get
                Return CType(Me("EmailUseSSL"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property EmailUserName() As String
            Get
                Return CType(Me("EmailUserName"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property EmailPassword() As String
            Get
                Return CType(Me("EmailPassword"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property RootPath() As String
            Get
                Return CType(Me("RootPath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("60")>
        Public ReadOnly Property MaxProcessTime() As Integer
            Get
                Return CType(Me("MaxProcessTime"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property IntuitUser() As String
            Get
                Return CType(Me("IntuitUser"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property IntuitPassword() As String
            Get
                Return CType(Me("IntuitPassword"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public ReadOnly Property TestMode() As Boolean
            Get
                Return CType(Me("TestMode"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property CompanyName() As String
            Get
                Return CType(Me("CompanyName"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("https://oauth-e2e.platform.intuit.com")>
        Public ReadOnly Property TestOAuthURL() As String
            Get
                Return CType(Me("TestOAuthURL"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("https://processbulkimport-e2e.api.intuit.com")>
        Public ReadOnly Property TestUploadURL() As String
            Get
                Return CType(Me("TestUploadURL"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
