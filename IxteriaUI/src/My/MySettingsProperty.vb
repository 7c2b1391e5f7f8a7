' Exposes the shared MySettings.Default instance. HideModuleName lets callers reach it as
' My.Settings, without naming the module.
Option Strict On
Option Explicit On

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.Ixteria.UI.My.MySettings
            Get
                Return Global.Ixteria.UI.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
