' Stand-in for IronRuby's hosting entry point (IronRuby.Ruby): builds a DLR ScriptRuntime whose
' Ruby language is the small statement language of RubyContext, not a Ruby interpreter.
Imports Microsoft.Scripting.Hosting

Namespace IronRuby

    Public NotInheritable Class Ruby

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Registers RubyContext as "IronRuby"/"Ruby"/"rb" for ".rb" files, lets the caller set its
        ''' options, then starts a runtime with it and returns its engine.
        ''' </summary>
        Public Shared Function CreateEngine(setupInitializer As Action(Of LanguageSetup)) As ScriptEngine
            Dim setup As New LanguageSetup(GetType(Runtime.RubyContext).AssemblyQualifiedName, "IronRuby",
                                           {"IronRuby", "Ruby", "rb"}, {".rb"})
            setupInitializer(setup)
            Dim runtimeSetup As New ScriptRuntimeSetup()
            runtimeSetup.LanguageSetups.Add(setup)
            Return New ScriptRuntime(runtimeSetup).GetEngine("Ruby")
        End Function

    End Class

End Namespace
