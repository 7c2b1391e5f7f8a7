' Stand-in for IronRuby's parser and compiled code: reads the small statement language of
' RubyContext, one statement a line, into one delegate a statement, and runs them in order. The
' value of the last statement is the result.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Runtime
Imports Microsoft.VisualBasic.CompilerServices

Namespace IronRuby.Runtime

    ''' <summary>
    ''' One statement or expression. The locals hold "self" and, inside a method, " method" and
    ''' " args" (names no script can write).
    ''' </summary>
    Friend Delegate Function RubyStatement(context As RubyContext, locals As Dictionary(Of String, Object)) As Object

    Friend NotInheritable Class RubyScriptCode
        Inherits ScriptCode

        Private ReadOnly m_statements As List(Of RubyStatement)

        Public Sub New(sourceUnit As SourceUnit, statements As List(Of RubyStatement))
            MyBase.New(sourceUnit)
            m_statements = statements
        End Sub

        Public Overrides Function Run(scope As Scope) As Object
            Dim locals As New Dictionary(Of String, Object) From {{"self", Nothing}}
            Return RunAll(m_statements, DirectCast(SourceUnit.LanguageContext, RubyContext), locals)
        End Function

        Friend Shared Function RunAll(statements As List(Of RubyStatement), context As RubyContext, locals As Dictionary(Of String, Object)) As Object
            Dim result As Object = Nothing
            For Each statement In statements
                result = statement(context, locals)
            Next
            Return result
        End Function

        ''' <summary>Ruby's truth: only nil and false are false.</summary>
        Friend Shared Function Truthy(value As Object) As Boolean
            Return Not (value Is Nothing OrElse (TypeOf value Is Boolean AndAlso Not CBool(value)))
        End Function

        ''' <summary>+ - * / and comparisons by VB's operators (integer / integer divides whole); == by value.</summary>
        Friend Shared Function Binary(op As String, a As Object, b As Object) As Object
            Select Case op
                Case "==", "!="
                    ' With a number and a string, VB compares numerically, so 1 == "1" is true
                    ' here and 1 == "a" throws, where Ruby gives false for both.
                    Dim equal = If(a Is Nothing OrElse b Is Nothing, a Is b,
                                   If(TypeOf a Is IConvertible AndAlso TypeOf b Is IConvertible, CBool(Operators.CompareObjectEqual(a, b, False)), a.Equals(b)))
                    Return equal = (op = "==")
                ' VB's late-bound + reads a numeric string as a number, so "1" + 2 gives 3 here
                ' and "a" + 1 throws InvalidCastException, where Ruby raises TypeError for both.
                Case "+" : Return Operators.AddObject(a, b)
                Case "-" : Return Operators.SubtractObject(a, b)
                Case "*" : Return Operators.MultiplyObject(a, b)
                Case "/"
                    ' VB's integer division truncates toward zero, so -7 / 2 gives -3 here, where
                    ' Ruby rounds down to -4; with positive operands both give the same whole
                    ' quotient.
                    If (TypeOf a Is Integer OrElse TypeOf a Is Long) AndAlso (TypeOf b Is Integer OrElse TypeOf b Is Long) Then Return Operators.IntDivideObject(a, b)
                    Return Operators.DivideObject(a, b)
                Case "<" : Return Operators.CompareObjectLess(a, b, False)
                Case ">" : Return Operators.CompareObjectGreater(a, b, False)
                Case "<=" : Return Operators.CompareObjectLessEqual(a, b, False)
                Case Else : Return Operators.CompareObjectGreaterEqual(a, b, False)
            End Select
        End Function

    End Class

    ''' <summary>A def of a script class: its name, parameters and body, and once its class is defined, the context and the base caller that super calls.</summary>
    Friend NotInheritable Class RubyMethod
        Public ReadOnly Name As String
        Public ReadOnly Parameters As String()
        Public ReadOnly Body As List(Of RubyStatement)
        Public Context As RubyContext
        Public BaseCaller As String

        Public Sub New(name As String, parameters As String(), body As List(Of RubyStatement))
            Me.Name = name
            Me.Parameters = parameters
            Me.Body = body
        End Sub

        Public Function Bind(context As RubyContext) As RubyMethod
            Dim bound = DirectCast(MemberwiseClone(), RubyMethod)
            bound.Context = context
            Return bound
        End Function

        Public Function Invoke(self As Object, args As Object()) As Object
            If args.Length <> Parameters.Length Then
                ' Ruby raises ArgumentError with this message; here it is an ArgumentException.
                Throw New ArgumentException(String.Format("wrong number of arguments (given {0}, expected {1})", args.Length, Parameters.Length))
            End If
            Dim locals As New Dictionary(Of String, Object) From {{"self", self}, {" method", Me}, {" args", args}}
            For i = 0 To Parameters.Length - 1
                locals(Parameters(i)) = args(i)
            Next
            Return RubyScriptCode.RunAll(Body, Context, locals)
        End Function
    End Class

    ''' <summary>Reads the subset of Ruby that the README's stand-in section lists, one statement a line.</summary>
    Friend NotInheritable Class RubyParser

        ''' <summary>
        ''' The base class is required here; Ruby also accepts class Name with no superclass, which
        ''' fails this match and then fails as an ordinary statement.
        ''' </summary>
        Private Shared ReadOnly ClassHeader As New Regex("^\s*class\s+([A-Za-z_]\w*)\s*<\s*([A-Za-z_]\w*(?:::[A-Za-z_]\w*)*)\s*$")
        ''' <summary>
        ''' Ruby method names may end in ?, ! or = (as in def name=(value)), and Ruby allows
        ''' parameters without parentheses; this pattern accepts none of these.
        ''' </summary>
        Private Shared ReadOnly DefHeader As New Regex("^\s*def\s+([A-Za-z_]\w*)\s*(?:\(([^)]*)\))?\s*$")
        Private Shared ReadOnly Assignment As New Regex("\G\s*(@?[A-Za-z_]\w*)\s*=(?![=~])")
        Private Shared ReadOnly Setter As New Regex("\G\s*=(?![=~])")
        Private Shared ReadOnly Condition As New Regex("\G\s*(if|unless)\b")
        Private Shared ReadOnly NumberLiteral As New Regex("\G-?\d+(\.\d+)?(?![\w.])")
        Private Shared ReadOnly NamePattern As New Regex("\G@?[A-Za-z_]\w*(::[A-Za-z_]\w*)*")
        Private Shared ReadOnly MemberPattern As New Regex("\G\.([A-Za-z_]\w*)")
        Private Shared ReadOnly BinaryOperators As String()() = {({"||"}), ({"&&"}), ({"==", "!="}), ({"<=", ">=", "<", ">"}), ({"+", "-"}), ({"*", "/"})}

        Private ReadOnly m_lines As String()
        Private m_index As Integer = -1
        Private m_nextLineStart As Integer
        Private m_line As String
        Private m_lineStart As Integer
        Private m_pos As Integer
        ''' <summary>The last member access read without arguments: itself, its target and its name.</summary>
        Private m_member As Tuple(Of RubyStatement, RubyStatement, String)

        Public ReadOnly Errors As New List(Of Tuple(Of String, SourceSpan))

        Public Sub New(code As String)
            m_lines = code.Split(ControlChars.Lf)
        End Sub

        Public Function Parse() As List(Of RubyStatement)
            Dim statements As New List(Of RubyStatement)
            Do While NextLine()
                Try
                    Dim header = ClassHeader.Match(m_line)
                    statements.Add(If(header.Success, ParseClass(header.Groups(1).Value, header.Groups(2).Value), ParseStatement()))
                Catch ex As FormatException
                    Errors.Add(Tuple.Create(ex.Message, Span(m_pos, m_line.Length)))
                End Try
            Loop
            Return statements
        End Function

        ''' <summary>Moves to the next line that is neither blank nor a comment.</summary>
        Private Function NextLine() As Boolean
            Do
                m_index += 1
                If m_index >= m_lines.Length Then Return False
                m_lineStart = m_nextLineStart
                m_nextLineStart += m_lines(m_index).Length + 1
                m_line = m_lines(m_index).TrimEnd(ControlChars.Cr)
                m_pos = 0
                Dim text = m_line.Trim()
                If text <> "" AndAlso Not text.StartsWith("#") Then Return True
            Loop
        End Function

        Private Function ParseClass(className As String, baseName As String) As RubyStatement
            Dim methods As New List(Of RubyMethod)
            Dim opened = Span(0, m_line.Length)
            Do
                If Not NextLine() Then
                    Errors.Add(Tuple.Create("syntax error, missing 'end' for 'class'", opened))
                    Exit Do
                End If
                If m_line.Trim() = "end" Then Exit Do
                Dim header = DefHeader.Match(m_line)
                If header.Success Then
                    Dim parameters = header.Groups(2).Value.Split(","c).Select(Function(p) p.Trim()).Where(Function(p) p <> "").ToArray()
                    methods.Add(New RubyMethod(header.Groups(1).Value, parameters, ParseBlock("def", Nothing)))
                Else
                    Errors.Add(Tuple.Create("syntax error, a class body holds only def ... end", Span(0, m_line.Length)))
                End If
            Loop
            Return Function(context, locals)
                       context.DefineClass(className, baseName, methods)
                       Return Nothing
                   End Function
        End Function

        ''' <summary>The statements up to the "end" (or, in an if, the "else") closing the block opened on this line.</summary>
        Private Function ParseBlock(keyword As String, ByRef closer As String) As List(Of RubyStatement)
            Dim statements As New List(Of RubyStatement)
            Dim opened = Span(0, m_line.Length)
            Do While NextLine()
                Dim text = m_line.Trim()
                If text = "end" OrElse text = "else" AndAlso keyword = "if" Then
                    closer = text
                    Return statements
                End If
                Try
                    statements.Add(ParseStatement())
                Catch ex As FormatException
                    Errors.Add(Tuple.Create(ex.Message, Span(m_pos, m_line.Length)))
                End Try
            Loop
            Errors.Add(Tuple.Create(String.Format("syntax error, missing 'end' for '{0}'", keyword), opened))
            Return statements
        End Function

        Private Function ParseStatement() As RubyStatement
            Dim text = m_line.Trim()
            If text = "end" OrElse text = "else" Then Throw New FormatException(String.Format("syntax error, unexpected '{0}'", text))
            Dim block = Condition.Match(m_line, m_pos)
            ' Only if opens a block here: a line starting with unless, and an elsif line, both
            ' valid Ruby, are not read as blocks and fail as statements.
            If block.Success AndAlso block.Groups(1).Value = "if" Then
                m_pos += block.Length
                Dim test = ParseExpression()
                EndOfLine()
                Dim closer As String = Nothing
                Dim thenPart = ParseBlock("if", closer)
                Dim elsePart = If(closer = "else", ParseBlock("else", Nothing), New List(Of RubyStatement))
                Return Function(context, locals) RubyScriptCode.RunAll(If(RubyScriptCode.Truthy(test(context, locals)), thenPart, elsePart), context, locals)
            End If
            Dim assigned = Assignment.Match(m_line, m_pos)
            If assigned.Success Then m_pos += assigned.Length
            Dim expression = ParseExpression()
            Dim statement = expression
            Dim [set] = Setter.Match(m_line, m_pos)
            If assigned.Success Then
                Dim name = assigned.Groups(1).Value
                statement = Function(context, locals)
                                Dim value = expression(context, locals)
                                If name.StartsWith("@") Then context.InstanceVariables(locals)(name) = value Else locals(name) = value
                                Return value
                            End Function
            ElseIf [set].Success AndAlso m_member IsNot Nothing AndAlso m_member.Item1 Is expression Then
                m_pos += [set].Length
                Dim target = m_member.Item2, member = m_member.Item3
                Dim value = ParseExpression()
                statement = Function(context, locals)
                                Dim result = value(context, locals)
                                NewLateBinding.LateSet(target(context, locals), Nothing, member, {result}, Nothing, Nothing)
                                Return result
                            End Function
            End If
            Dim modifier = Condition.Match(m_line, m_pos)
            If modifier.Success Then
                m_pos += modifier.Length
                Dim test = ParseExpression()
                Dim unless = modifier.Groups(1).Value = "unless", inner = statement
                statement = Function(context, locals) If(RubyScriptCode.Truthy(test(context, locals)) <> unless, inner(context, locals), Nothing)
            End If
            EndOfLine()
            Return statement
        End Function

        ''' <summary>The binary operators from the loosest (level 0, ||) to the tightest (* /).</summary>
        Private Function ParseExpression(Optional level As Integer = 0) As RubyStatement
            If level = BinaryOperators.Length Then Return ParseUnary()
            Dim left = ParseExpression(level + 1)
            Do
                SkipSpaces()
                Dim op = BinaryOperators(level).FirstOrDefault(Function(o) String.CompareOrdinal(m_line, m_pos, o, 0, o.Length) = 0)
                If op Is Nothing Then Return left
                m_pos += op.Length
                Dim a = left, b = ParseExpression(level + 1)
                left = Function(context, locals)
                           Dim value = a(context, locals)
                           If op = "&&" Then Return If(RubyScriptCode.Truthy(value), b(context, locals), value)
                           If op = "||" Then Return If(RubyScriptCode.Truthy(value), value, b(context, locals))
                           Return RubyScriptCode.Binary(op, value, b(context, locals))
                       End Function
            Loop
        End Function

        Private Function ParseUnary() As RubyStatement
            SkipSpaces()
            If Not At("!"c) Then Return ParsePostfix()
            m_pos += 1
            Dim operand = ParseUnary()
            Return Function(context, locals) Not RubyScriptCode.Truthy(operand(context, locals))
        End Function

        Private Function ParsePostfix() As RubyStatement
            Dim value = ParsePrimary()
            Do
                Dim owner = value
                Dim member = MemberPattern.Match(m_line, m_pos)
                If member.Success Then
                    m_pos += member.Length
                    Dim name = member.Groups(1).Value, called = At("("c)
                    ' Arguments are read only inside parentheses: obj.m 1, valid Ruby, ends the
                    ' expression after m and fails at the end-of-line check.
                    Dim arguments = ParseArguments("("c, ")"c)
                    value = Function(context, locals) context.CallMember(owner(context, locals), name, Evaluate(arguments, context, locals))
                    m_member = If(called, Nothing, Tuple.Create(value, owner, name))
                ElseIf At("["c) Then
                    Dim keys = ParseArguments("["c, "]"c)
                    value = Function(context, locals) NewLateBinding.LateIndexGet(owner(context, locals), Evaluate(keys, context, locals), Nothing)
                Else
                    Return value
                End If
            Loop
        End Function

        Private Function ParsePrimary() As RubyStatement
            SkipSpaces()
            If m_pos >= m_line.Length Then Throw Unexpected()
            If At("("c) Then
                m_pos += 1
                Dim inner = ParseExpression()
                SkipSpaces()
                If Not At(")"c) Then Throw Unexpected()
                m_pos += 1
                Return inner
            End If
            If At(""""c) Then
                Dim text = ParseString()
                Return Function(context, locals) text
            End If
            Dim number = NumberLiteral.Match(m_line, m_pos)
            If number.Success Then
                m_pos += number.Length
                Dim value As Object
                If number.Groups(1).Success Then
                    value = Double.Parse(number.Value, CultureInfo.InvariantCulture)
                Else
                    Dim i As Integer
                    ' A literal beyond Long's range throws OverflowException here, where Ruby
                    ' reads integers of any size.
                    value = If(Integer.TryParse(number.Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, i), CObj(i),
                               CObj(Long.Parse(number.Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture)))
                End If
                Return Function(context, locals) value
            End If
            Dim id = NamePattern.Match(m_line, m_pos)
            If Not id.Success Then Throw Unexpected()
            m_pos += id.Length
            Dim identifier = id.Value
            Select Case identifier
                Case "nil" : Return Function(context, locals) Nothing
                Case "true", "false"
                    Dim value = identifier = "true"
                    Return Function(context, locals) value
                Case "self" : Return Function(context, locals) locals("self")
                Case "super"
                    Dim explicit = At("("c)
                    Dim arguments = ParseArguments("("c, ")"c)
                    Return Function(context, locals) context.CallSuper(locals, If(explicit, Evaluate(arguments, context, locals), Nothing))
            End Select
            If identifier.StartsWith("@") Then
                Return Function(context, locals)
                           Dim value As Object = Nothing
                           context.InstanceVariables(locals).TryGetValue(identifier, value)
                           Return value
                       End Function
            End If
            Return Function(context, locals)
                       Dim value As Object = Nothing
                       If locals.TryGetValue(identifier, value) OrElse context.GetGlobal(identifier, value) Then Return value
                       If Char.IsUpper(identifier(0)) Then Return context.ResolveClass(identifier)
                       ' Ruby raises NameError here; the message is Ruby's, but the exception is
                       ' MissingMemberException.
                       Throw New MissingMemberException(String.Format("undefined local variable or method `{0}'", identifier))
                   End Function
        End Function

        Private Shared Function Evaluate(arguments As List(Of RubyStatement), context As RubyContext, locals As Dictionary(Of String, Object)) As Object()
            Return arguments.Select(Function(a) a(context, locals)).ToArray()
        End Function

        ''' <summary>The comma-separated expressions between open and close; none where the line holds no open here.</summary>
        Private Function ParseArguments(open As Char, close As Char) As List(Of RubyStatement)
            Dim arguments As New List(Of RubyStatement)
            If Not At(open) Then Return arguments
            m_pos += 1
            SkipSpaces()
            If At(close) Then
                m_pos += 1
                Return arguments
            End If
            Do
                arguments.Add(ParseExpression())
                SkipSpaces()
                If m_pos >= m_line.Length Then Throw Unexpected()
                m_pos += 1
                If m_line(m_pos - 1) = close Then Return arguments
                If m_line(m_pos - 1) <> ","c Then
                    m_pos -= 1
                    Throw Unexpected()
                End If
            Loop
        End Function

        ''' <summary>A double-quoted string with the escapes \\ \" \n \t.</summary>
        Private Function ParseString() As String
            Dim start = m_pos
            Dim text As New System.Text.StringBuilder
            m_pos += 1
            While m_pos < m_line.Length
                Dim c = m_line(m_pos)
                m_pos += 1
                If c = """"c Then Return text.ToString()
                ' Unlike Ruby, #{...} is not interpolated and only \n and \t are translated: \r,
                ' for one, gives a plain r, and any other escaped character stands for itself.
                If c = "\"c AndAlso m_pos < m_line.Length Then
                    c = m_line(m_pos)
                    m_pos += 1
                    If c = "n"c Then c = ControlChars.Lf
                    If c = "t"c Then c = ControlChars.Tab
                End If
                text.Append(c)
            End While
            m_pos = start
            Throw New FormatException("syntax error, unterminated string meets end of line")
        End Function

        Private Function At(c As Char) As Boolean
            Return m_pos < m_line.Length AndAlso m_line(m_pos) = c
        End Function

        ''' <summary>Only spaces or a comment may follow a statement.</summary>
        Private Sub EndOfLine()
            SkipSpaces()
            If m_pos < m_line.Length AndAlso Not At("#"c) Then Throw Unexpected()
        End Sub

        Private Sub SkipSpaces()
            While m_pos < m_line.Length AndAlso Char.IsWhiteSpace(m_line(m_pos))
                m_pos += 1
            End While
        End Sub

        Private Function Unexpected() As FormatException
            If m_pos >= m_line.Length Then Return New FormatException("syntax error, unexpected end of line")
            Return New FormatException(String.Format("syntax error, unexpected '{0}'", m_line(m_pos)))
        End Function

        Private Function Span(startColumn As Integer, endColumn As Integer) As SourceSpan
            Return New SourceSpan(New SourceLocation(m_lineStart + startColumn, m_index + 1, startColumn + 1),
                                  New SourceLocation(m_lineStart + endColumn, m_index + 1, endColumn + 1))
        End Function

    End Class

End Namespace
