' Stand-in for IronRuby's language context: a DLR LanguageContext for a small statement language,
' one statement a line (RubyParser). It defines script classes as CLR subclasses whose overrides
' run their Ruby method bodies, and reaches CLR members through VB's late binder.
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.CompilerServices
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Runtime
Imports Microsoft.VisualBasic.CompilerServices

Namespace IronRuby.Runtime

    Public NotInheritable Class RubyContext
        Inherits LanguageContext

        Private ReadOnly m_options As IDictionary(Of String, Object)
        Private ReadOnly m_classes As New Dictionary(Of String, Type)
        Private ReadOnly m_methods As New Dictionary(Of Type, Dictionary(Of String, RubyMethod))
        ''' <summary>The Ruby methods behind the emitted overrides, by the number each override passes to Dispatch, with its return type.</summary>
        Private Shared ReadOnly s_overrides As New List(Of Tuple(Of RubyMethod, Type))
        Private Shared ReadOnly s_instanceVariables As New ConditionalWeakTable(Of Object, Dictionary(Of String, Object))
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
        ''' constructors. A def whose name and parameter count match an overridable method of the base
        ''' overrides it, and the base method is kept as name$baseN (N the class's number) for super; other
        ''' abstract members get empty overrides.
        ''' </summary>
        Friend Sub DefineClass(name As String, baseName As String, methods As List(Of RubyMethod))
            Dim baseType = ResolveClass(baseName)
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
            Dim bound As New Dictionary(Of String, RubyMethod)
            For Each method In methods
                bound(method.Name) = method.Bind(Me)
            Next
            For Each m In baseType.GetMethods(instanceMembers).Where(Function(x) x.IsVirtual AndAlso Not x.IsFinal AndAlso (x.IsAbstract OrElse x.IsPublic OrElse x.IsFamily OrElse x.IsFamilyOrAssembly))
                Dim types = m.GetParameters().Select(Function(p) p.ParameterType).ToArray()
                Dim method As RubyMethod = Nothing
                If Not bound.TryGetValue(m.Name, method) OrElse method.Parameters.Length <> types.Length Then
                    If Not m.IsAbstract Then Continue For
                    method = Nothing
                End If
                Dim attributes = (m.Attributes And MethodAttributes.MemberAccessMask) Or MethodAttributes.Virtual Or MethodAttributes.HideBySig
                Dim il = tb.DefineMethod(m.Name, attributes, m.ReturnType, types).GetILGenerator()
                If method Is Nothing Then
                    If m.ReturnType IsNot GetType(Void) Then il.Emit(OpCodes.Ldloc, il.DeclareLocal(m.ReturnType))
                    il.Emit(OpCodes.Ret)
                    Continue For
                End If
                If Not m.IsAbstract Then
                    method.BaseCaller = m.Name & "$base" & m_emitted
                    Dim baseIl = tb.DefineMethod(method.BaseCaller, MethodAttributes.Public Or MethodAttributes.HideBySig, m.ReturnType, types).GetILGenerator()
                    For i = 0 To types.Length
                        baseIl.Emit(OpCodes.Ldarg, CShort(i))
                    Next
                    baseIl.Emit(OpCodes.Call, m)
                    baseIl.Emit(OpCodes.Ret)
                End If
                ' Dispatch(number, Me, {arguments boxed}), its value unboxed to the return type.
                s_overrides.Add(Tuple.Create(method, m.ReturnType))
                il.Emit(OpCodes.Ldc_I4, s_overrides.Count - 1)
                il.Emit(OpCodes.Ldarg_0)
                il.Emit(OpCodes.Ldc_I4, types.Length)
                il.Emit(OpCodes.Newarr, GetType(Object))
                For i = 0 To types.Length - 1
                    il.Emit(OpCodes.Dup)
                    il.Emit(OpCodes.Ldc_I4, i)
                    il.Emit(OpCodes.Ldarg, CShort(i + 1))
                    Dim t = types(i)
                    If t.IsByRef Then
                        t = t.GetElementType()
                        il.Emit(OpCodes.Ldobj, t)
                    End If
                    If t.IsValueType Then il.Emit(OpCodes.Box, t)
                    il.Emit(OpCodes.Stelem_Ref)
                Next
                il.Emit(OpCodes.Call, GetType(RubyContext).GetMethod("Dispatch"))
                If m.ReturnType Is GetType(Void) Then il.Emit(OpCodes.Pop) Else il.Emit(OpCodes.Unbox_Any, m.ReturnType)
                il.Emit(OpCodes.Ret)
            Next
            Dim created = tb.CreateType()
            m_classes(name) = created
            m_methods(created) = bound
        End Sub

        ''' <summary>
        ''' The body of every emitted override: runs the Ruby method registered under number, with the
        ''' object as self, and converts its value to the overridden method's return type.
        ''' </summary>
        Public Shared Function Dispatch(number As Integer, self As Object, args As Object()) As Object
            Dim entry = s_overrides(number)
            Dim value = entry.Item1.Invoke(self, args)
            Dim type = entry.Item2
            If type Is GetType(Void) OrElse type.IsInstanceOfType(value) Then Return value
            If value Is Nothing Then Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
            Return Conversions.ChangeType(value, type)
        End Function

        ''' <summary>The script method of that name on the type or the nearest base that has one.</summary>
        Private Function FindMethod(type As Type, name As String) As RubyMethod
            Dim methods As Dictionary(Of String, RubyMethod) = Nothing, method As RubyMethod = Nothing
            Do Until type Is Nothing
                If m_methods.TryGetValue(type, methods) AndAlso methods.TryGetValue(name, method) Then Return method
                type = type.BaseType
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' target.name(args): on a class, new (the constructor taking args, then a script class's
        ''' initialize) or a static member; on an object, its script method, else its CLR member.
        ''' </summary>
        Friend Function CallMember(target As Object, name As String, args As Object()) As Object
            Dim type = TryCast(target, Type)
            If type IsNot Nothing AndAlso name = "new" Then
                Dim instance = Activator.CreateInstance(type, args)
                Dim initialize = FindMethod(type, "initialize")
                If initialize IsNot Nothing Then initialize.Invoke(instance, args)
                Return instance
            End If
            If type IsNot Nothing Then Return NewLateBinding.LateGet(Nothing, type, name, args, Nothing, Nothing, Nothing)
            If target Is Nothing Then Throw New MissingMemberException(String.Format("undefined method `{0}' for nil", name))
            Dim method = FindMethod(target.GetType(), name)
            If method IsNot Nothing Then Return method.Invoke(target, args)
            Return NewLateBinding.LateGet(target, Nothing, name, args, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' super in a method: the base class's implementation, with args or, where none are given, the
        ''' method's own. In initialize it does nothing more (the base constructor has run).
        ''' </summary>
        Friend Function CallSuper(locals As Dictionary(Of String, Object), args As Object()) As Object
            Dim current As Object = Nothing
            locals.TryGetValue(" method", current)
            Dim method = TryCast(current, RubyMethod)
            If method IsNot Nothing AndAlso method.Name = "initialize" Then Return Nothing
            If method Is Nothing OrElse method.BaseCaller Is Nothing Then
                Throw New MissingMemberException(If(method Is Nothing, "super called outside of method", String.Format("super: no superclass method `{0}'", method.Name)))
            End If
            Return NewLateBinding.LateGet(locals("self"), Nothing, method.BaseCaller, If(args, DirectCast(locals(" args"), Object())), Nothing, Nothing, Nothing)
        End Function

        ''' <summary>The @ivars of self (of the context at the top level).</summary>
        Friend Function InstanceVariables(locals As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
            Return s_instanceVariables.GetValue(If(locals("self"), Me), Function(o) New Dictionary(Of String, Object))
        End Function

    End Class

End Namespace
