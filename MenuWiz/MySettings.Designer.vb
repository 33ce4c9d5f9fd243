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
     Global.System.Configuration.DefaultSettingValueAttribute("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=""\\SERVER 2008\\Public\Access\MenuWi" & _
            "z.accdb"""), _
     Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString)> _
    Public ReadOnly Property MenuWizConnectionString() As String
        Get
            Return CType(Me("MenuWizConnectionString"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("60")> _
    Public Property mwposx() As Integer
        Get
            Return CType(Me("mwposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("mwposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("150")> _
    Public Property mwposy() As Integer
        Get
            Return CType(Me("mwposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("mwposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("975")> _
    Public Property mwwidth() As Integer
        Get
            Return CType(Me("mwwidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("mwwidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("865")> _
    Public Property mwheight() As Integer
        Get
            Return CType(Me("mwheight"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("mwheight") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property inposx() As Integer
        Get
            Return CType(Me("inposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("inposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property inposy() As Integer
        Get
            Return CType(Me("inposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("inposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("675")> _
    Public Property inwidth() As Integer
        Get
            Return CType(Me("inwidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("inwidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("610")> _
    Public Property inheight() As Integer
        Get
            Return CType(Me("inheight"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("inheight") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("2")> _
    Public Property defpeopleserved() As Integer
        Get
            Return CType(Me("defpeopleserved"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("defpeopleserved") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("28")> _
    Public Property shoplistkeepdays() As String
        Get
            Return CType(Me("shoplistkeepdays"), String)
        End Get
        Set(ByVal value As String)
            Me("shoplistkeepdays") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("28")> _
    Public Property menukeepdays() As String
        Get
            Return CType(Me("menukeepdays"), String)
        End Get
        Set(ByVal value As String)
            Me("menukeepdays") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property muposx() As Integer
        Get
            Return CType(Me("muposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("muposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property muposy() As Integer
        Get
            Return CType(Me("muposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("muposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("400")> _
    Public Property muwidth() As Integer
        Get
            Return CType(Me("muwidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("muwidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("200")> _
    Public Property muheight() As Integer
        Get
            Return CType(Me("muheight"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("muheight") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property caposx() As Integer
        Get
            Return CType(Me("caposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("caposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property caposy() As Integer
        Get
            Return CType(Me("caposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("caposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("580")> _
    Public Property cawidth() As Integer
        Get
            Return CType(Me("cawidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("cawidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("430")> _
    Public Property caheight() As Integer
        Get
            Return CType(Me("caheight"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("caheight") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property stposx() As Integer
        Get
            Return CType(Me("stposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("stposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property stposy() As Integer
        Get
            Return CType(Me("stposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("stposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("380")> _
    Public Property stwidth() As Integer
        Get
            Return CType(Me("stwidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("stwidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("440")> _
    Public Property stheight() As Integer
        Get
            Return CType(Me("stheight"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("stheight") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property fnposx() As Integer
        Get
            Return CType(Me("fnposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("fnposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property fnposy() As Integer
        Get
            Return CType(Me("fnposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("fnposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property imposx() As Integer
        Get
            Return CType(Me("imposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("imposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property imposy() As Integer
        Get
            Return CType(Me("imposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("imposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property drposx() As Integer
        Get
            Return CType(Me("drposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("drposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property drposy() As Integer
        Get
            Return CType(Me("drposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("drposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property prposx() As Integer
        Get
            Return CType(Me("prposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("prposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property prposy() As Integer
        Get
            Return CType(Me("prposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("prposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property dmposx() As Integer
        Get
            Return CType(Me("dmposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("dmposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property dmposy() As Integer
        Get
            Return CType(Me("dmposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("dmposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property miposx() As Integer
        Get
            Return CType(Me("miposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("miposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property miposy() As Integer
        Get
            Return CType(Me("miposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("miposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property seposx() As Integer
        Get
            Return CType(Me("seposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("seposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property seposy() As Integer
        Get
            Return CType(Me("seposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("seposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0.2")> _
    Public Property bgimageopacity() As Single
        Get
            Return CType(Me("bgimageopacity"), Single)
        End Get
        Set(ByVal value As Single)
            Me("bgimageopacity") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("4")> _
    Public Property homestoreid() As Integer
        Get
            Return CType(Me("homestoreid"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("homestoreid") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property printimages() As Boolean
        Get
            Return CType(Me("printimages"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("printimages") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property ioposx() As Integer
        Get
            Return CType(Me("ioposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ioposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property ioposy() As Integer
        Get
            Return CType(Me("ioposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ioposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property bulkrposx() As Integer
        Get
            Return CType(Me("bulkrposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("bulkrposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property bulkrposy() As Integer
        Get
            Return CType(Me("bulkrposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("bulkrposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property transposx() As Integer
        Get
            Return CType(Me("transposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("transposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property transposy() As Integer
        Get
            Return CType(Me("transposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("transposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property repingposx() As Integer
        Get
            Return CType(Me("repingposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("repingposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property repingposy() As Integer
        Get
            Return CType(Me("repingposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("repingposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property menuposx() As Integer
        Get
            Return CType(Me("menuposx"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("menuposx") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("90")> _
    Public Property menuposy() As Integer
        Get
            Return CType(Me("menuposy"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("menuposy") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("200")> _
    Public Property menuwidth() As Integer
        Get
            Return CType(Me("menuwidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("menuwidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("150")> _
    Public Property menuheight() As Integer
        Get
            Return CType(Me("menuheight"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("menuheight") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property expandgeneral() As Boolean
        Get
            Return CType(Me("expandgeneral"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("expandgeneral") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property expandcategories() As Boolean
        Get
            Return CType(Me("expandcategories"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("expandcategories") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property expandingredients() As Boolean
        Get
            Return CType(Me("expandingredients"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("expandingredients") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property expandmethods() As Boolean
        Get
            Return CType(Me("expandmethods"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("expandmethods") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property citunenumber() As Integer
        Get
            Return CType(Me("citunenumber"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("citunenumber") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0.5")> _
    Public Property civolume() As Single
        Get
            Return CType(Me("civolume"), Single)
        End Get
        Set(ByVal value As Single)
            Me("civolume") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("08/01/2012 19:30:00")> _
    Public Property servetime() As Date
        Get
            Return CType(Me("servetime"), Date)
        End Get
        Set(ByVal value As Date)
            Me("servetime") = value
        End Set
    End Property
End Class

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.MenuWiz.MySettings
            Get
                Return Global.MenuWiz.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
