Imports Ixteria.Scripting.ScriptingHost
Imports Microsoft.Xna.Framework

Namespace Metadata
''' <summary>
''' Passes property text through a shared script, and the script's evaluation decides the final
''' string.
''' </summary>
Public Class RubyStringConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' Places the text in double quotes as the value of var, then ends the script with var so
        ' that the result is that value. For Hello, the script is var = "Hello" followed by var on
        ' a new line.
        m_scriptConverter.Script = "var = """ + text + """" + vbCrLf + "var"
        m_scriptConverter.Execute()
        Return m_scriptConverter.Result.ToString
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        '简单的脚本系统...
        Return Me.ConvertFromInvariantString(text)
    End Function

    ''' <summary>
    ''' One ScriptTask is shared by every instance. Each call overwrites its Script before
    ''' executing, so calls must not overlap.
    ''' </summary>
    Private Shared m_scriptConverter As New ScriptTask("ConvertString.rb")
End Class
End Namespace
