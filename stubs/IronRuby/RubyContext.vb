' Stand-in for IronRuby's language context: a DLR LanguageContext for a small statement language,
' one statement a line. It defines script classes (their bodies are skipped, no method body runs),
' assigns locals, reads locals and runtime globals, and creates objects with Name.new(args).
Imports System.Reflection
Imports System.Reflection.Emit
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Runtime

Namespace IronRuby.Runtime

    Public NotInheritable Class RubyContext
        Inherits LanguageContext

        Private ReadOnly m_options As IDictionary(Of String, Object)
        Private ReadOnly m_classes As New Dictionary(Of String, Type)
        Private m_module As ModuleBuilder
        Private m_emitted As Integer

        Public Sub New(manager As ScriptDomainManager, options As IDictionary(Of String, Object))
            MyBase.New(manager)
            m_options = options
        End Sub

        Public Overrides ReadOnly Property DefaultEncoding As System.Text.Encoding
            Get
                Dim encoding As Object = Nothing
                If m_options.TryGetValue("DefaultEncoding", encoding) AndAlso TypeOf encoding Is Builtins.RubyEncoding Then
                    Return DirectCast(encoding, Builtins.RubyEncoding).Encoding
                End If
                Return MyBase.DefaultEncoding
            End Get
        End Property

        ''' <summary>
        ''' Parses every line; each line that doesn't parse goes to the error sink with its span, and
        ''' then no code is returned.
        ''' </summary>
        Public Overrides Function CompileSourceCode(sourceUnit As SourceUnit, options As CompilerOptions, errorSink As ErrorSink) As ScriptCode
            Dim parser As New RubyParser(sourceUnit.GetCode())
            Dim statements = parser.Parse()
            For Each e In parser.Errors
                errorSink.Add(sourceUnit, e.Item1, e.Item2, 0, Severity.Error)
            Next
            If parser.Errors.Count > 0 Then Return Nothing
            Return New RubyScriptCode(sourceUnit, statements)
        End Function

        Friend Function GetGlobal(name As String, ByRef value As Object) As Boolean
            Return ScopeTryGetVariable(DomainManager.Globals, name, value)
        End Function

        ''' <summary>
        ''' A script class, else a CLR type from the assemblies loaded into the runtime, by its full
        ''' name (A::B::C) or its simple name.
        ''' </summary>
        Friend Function ResolveClass(name As String) As Type
            Dim scriptClass As Type = Nothing
            If m_classes.TryGetValue(name, scriptClass) Then Return scriptClass
            Dim fullName = name.Replace("::", ".")
            For Each asm In DomainManager.GetLoadedAssemblyList()
                Dim t = If(name.Contains("::"), asm.GetType(fullName),
                           asm.GetExportedTypes().FirstOrDefault(Function(x) x.Name = name))
                If t IsNot Nothing Then Return t
            Next
            Throw New MissingMemberException(String.Format("uninitialized constant {0}", name))
        End Function

        ''' <summary>
        ''' Defines the script class as a CLR subclass of its base, emitted now, with the base's
        ''' constructors and empty overrides of its abstract members. Defining it again with the same
        ''' base keeps the class.
        ''' </summary>
        Friend Sub DefineClass(name As String, baseName As String)
            Dim baseType = ResolveClass(baseName)
            Dim existing As Type = Nothing
            If m_classes.TryGetValue(name, existing) AndAlso existing.BaseType Is baseType Then Return
            If m_module Is Nothing Then
                m_module = AssemblyBuilder.DefineDynamicAssembly(New AssemblyName("IronRuby.ScriptClasses"),
                    AssemblyBuilderAccess.Run).DefineDynamicModule("IronRuby.ScriptClasses")
            End If
            m_emitted += 1
            Dim tb = m_module.DefineType(name & "$" & m_emitted, TypeAttributes.Public Or TypeAttributes.Class, baseType)
            Const instanceMembers = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            For Each ctor In baseType.GetConstructors(instanceMembers).Where(Function(c) Not c.IsPrivate AndAlso Not c.IsAssembly)
                Dim types = ctor.GetParameters().Select(Function(p) p.ParameterType).ToArray()
                Dim il = tb.DefineConstructor(MethodAttributes.Public, CallingConventions.Standard, types).GetILGenerator()
                For i = 0 To types.Length
                    il.Emit(OpCodes.Ldarg, CShort(i))
                Next
                il.Emit(OpCodes.Call, ctor)
                il.Emit(OpCodes.Ret)
            Next
            For Each m In baseType.GetMethods(instanceMembers).Where(Function(x) x.IsAbstract)
                Dim types = m.GetParameters().Select(Function(p) p.ParameterType).ToArray()
                Dim attributes = (m.Attributes And MethodAttributes.MemberAccessMask) Or MethodAttributes.Virtual Or MethodAttributes.HideBySig
                Dim il = tb.DefineMethod(m.Name, attributes, m.ReturnType, types).GetILGenerator()
                If m.ReturnType IsNot GetType(Void) Then il.Emit(OpCodes.Ldloc, il.DeclareLocal(m.ReturnType))
                il.Emit(OpCodes.Ret)
            Next
            m_classes(name) = tb.CreateType()
        End Sub

    End Class

End Namespace
