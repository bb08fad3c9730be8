Option Strict On
Option Explicit On


<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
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
     Global.System.Configuration.DefaultSettingValueAttribute("http://test.test2.com")> _
    Public ReadOnly Property FASTSearchTool_SearchService_QueryService() As String
        Get
            Return CType(Me("FASTSearchTool_SearchService_QueryService"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Username() As String
        Get
            Return CType(Me("Username"), String)
        End Get
        Set(ByVal value As String)
            Me("Username") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Domain() As String
        Get
            Return CType(Me("Domain"), String)
        End Get
        Set(ByVal value As String)
            Me("Domain") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Url() As String
        Get
            Return CType(Me("Url"), String)
        End Get
        Set(ByVal value As String)
            Me("Url") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("FQL")> _
    Public Property QueryLanguage() As String
        Get
            Return CType(Me("QueryLanguage"), String)
        End Get
        Set(ByVal value As String)
            Me("QueryLanguage") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("FAST")> _
    Public Property ResultsProvider() As String
        Get
            Return CType(Me("ResultsProvider"), String)
        End Get
        Set(ByVal value As String)
            Me("ResultsProvider") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Suggest")> _
    Public Property EnableSpellcheck() As String
        Get
            Return CType(Me("EnableSpellcheck"), String)
        End Get
        Set(ByVal value As String)
            Me("EnableSpellcheck") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property EnableStemming() As Boolean
        Get
            Return CType(Me("EnableStemming"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("EnableStemming") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property TrimDuplicates() As Boolean
        Get
            Return CType(Me("TrimDuplicates"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("TrimDuplicates") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property ImplicitAndBehavior() As Boolean
        Get
            Return CType(Me("ImplicitAndBehavior"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("ImplicitAndBehavior") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property IncludeRelevantResults() As Boolean
        Get
            Return CType(Me("IncludeRelevantResults"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("IncludeRelevantResults") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property IncludeSpecialTermsResults() As Boolean
        Get
            Return CType(Me("IncludeSpecialTermsResults"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("IncludeSpecialTermsResults") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("20")> _
    Public Property ResultsReturned() As String
        Get
            Return CType(Me("ResultsReturned"), String)
        End Get
        Set(ByVal value As String)
            Me("ResultsReturned") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Rank,Title,Author,Size,Path,Write,SiteName,HitHighlightedSummary,HitHighlightedP" & _
            "roperties,ContentClass,IsDocument,Url,FileExtension,SpSiteUrl,docvector,fcocount" & _
            ",fcoid")> _
    Public Property DefaultPropertiesFAST() As String
        Get
            Return CType(Me("DefaultPropertiesFAST"), String)
        End Get
        Set(ByVal value As String)
            Me("DefaultPropertiesFAST") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Rank,Title,Author,Size,Path,Write,HitHighlightedSummary,HitHighlightedProperties")> _
    Public Property DefaultPropertiesMOSS() As String
        Get
            Return CType(Me("DefaultPropertiesMOSS"), String)
        End Get
        Set(ByVal value As String)
            Me("DefaultPropertiesMOSS") = value
        End Set
    End Property
End Class

Namespace My
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
