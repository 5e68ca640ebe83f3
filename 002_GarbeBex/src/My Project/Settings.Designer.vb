Namespace My

    'My.Settings: the user-scoped values of My Project\Settings.settings.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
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
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastCLIN() As Integer
            Get
                Return CType(Me("LastCLIN"), Integer)
            End Get
            Set
                Me("LastCLIN") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property AddItemFormLocationX() As Integer
            Get
                Return CType(Me("AddItemFormLocationX"), Integer)
            End Get
            Set
                Me("AddItemFormLocationX") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property AddItemFormLocationY() As Integer
            Get
                Return CType(Me("AddItemFormLocationY"), Integer)
            End Get
            Set
                Me("AddItemFormLocationY") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property ItemAddFormLocationX() As Integer
            Get
                Return CType(Me("ItemAddFormLocationX"), Integer)
            End Get
            Set
                Me("ItemAddFormLocationX") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property ItemAddFormLocationY() As Integer
            Get
                Return CType(Me("ItemAddFormLocationY"), Integer)
            End Get
            Set
                Me("ItemAddFormLocationY") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property TSFormLocationX() As Integer
            Get
                Return CType(Me("TSFormLocationX"), Integer)
            End Get
            Set
                Me("TSFormLocationX") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property TSFormLocationY() As Integer
            Get
                Return CType(Me("TSFormLocationY"), Integer)
            End Get
            Set
                Me("TSFormLocationY") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property ItemTypeFormLocationX() As Integer
            Get
                Return CType(Me("ItemTypeFormLocationX"), Integer)
            End Get
            Set
                Me("ItemTypeFormLocationX") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property ItemTypeFormLocationY() As Integer
            Get
                Return CType(Me("ItemTypeFormLocationY"), Integer)
            End Get
            Set
                Me("ItemTypeFormLocationY") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CSEFormLocationX() As Integer
            Get
                Return CType(Me("CSEFormLocationX"), Integer)
            End Get
            Set
                Me("CSEFormLocationX") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CSEFormLocationY() As Integer
            Get
                Return CType(Me("CSEFormLocationY"), Integer)
            End Get
            Set
                Me("CSEFormLocationY") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SPU() As String
            Get
                Return CType(Me("SPU"), String)
            End Get
            Set
                Me("SPU") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SPP() As String
            Get
                Return CType(Me("SPP"), String)
            End Get
            Set
                Me("SPP") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastServerUrl() As String
            Get
                Return CType(Me("LastServerUrl"), String)
            End Get
            Set
                Me("LastServerUrl") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://graph.microsoft.com/v1.0/")>
        Public Property GraphBaseUrl() As String
            Get
                Return CType(Me("GraphBaseUrl"), String)
            End Get
            Set
                Me("GraphBaseUrl") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.GarbeBex.My.MySettings
            Get
                Return Global.GarbeBex.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
