Option Strict On
Option Explicit On


Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend NotInheritable Class ProjectSettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As ProjectSettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New ProjectSettings), ProjectSettings)

        Public Shared ReadOnly Property [Default]() As ProjectSettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module SettingsModule

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.My.ProjectSettings
            Get
                Return Global.My.ProjectSettings.Default
            End Get
        End Property
    End Module
End Namespace
