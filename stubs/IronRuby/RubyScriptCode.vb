' Stand-in for IronRuby's parser and compiled code: reads the small statement language of
' RubyContext into one delegate a statement, and runs them in order. The value of the last
' statement is the result.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Runtime

Namespace IronRuby.Runtime

    Friend Delegate Function RubyStatement(context As RubyContext, locals As Dictionary(Of String, Object)) As Object

    Friend NotInheritable Class RubyScriptCode
        Inherits ScriptCode

        Private ReadOnly m_statements As List(Of RubyStatement)

        Public Sub New(sourceUnit As SourceUnit, statements As List(Of RubyStatement))
            MyBase.New(sourceUnit)
            m_statements = statements
        End Sub

        Public Overrides Function Run(scope As Scope) As Object
            Dim context = DirectCast(SourceUnit.LanguageContext, RubyContext)
            Dim locals As New Dictionary(Of String, Object)
            Dim result As Object = Nothing
            For Each statement In m_statements
                result = statement(context, locals)
            Next
            Return result
        End Function

    End Class

    ''' <summary>
    ''' One statement a line: "class Name &lt; Base" ... "end" (body skipped), "name = expression" or
    ''' an expression: a string, integer or float literal, a name, or Name.new(args).
    ''' </summary>
    Friend NotInheritable Class RubyParser

        Private Shared ReadOnly ClassHeader As New Regex("^\s*class\s+([A-Za-z_]\w*)\s*<\s*([A-Za-z_]\w*(?:::[A-Za-z_]\w*)*)\s*$")
        Private Shared ReadOnly BlockOpener As New Regex("^(class|module|def|if|unless|while|until|case|begin|for)\b|\bdo\s*(\|[^|]*\|)?\s*$")
        Private Shared ReadOnly BlockCloser As New Regex("(^|;)\s*end\b")
        Private Shared ReadOnly Assignment As New Regex("\G\s*([A-Za-z_]\w*)\s*=(?!=)")
        Private Shared ReadOnly NumberLiteral As New Regex("\G-?\d+(\.\d+)?(?![\w.])")
        Private Shared ReadOnly NamePattern As New Regex("\G[A-Za-z_]\w*(::[A-Za-z_]\w*)*")
        Private Shared ReadOnly NewMethod As New Regex("\G\.new(?!\w)")

        Private ReadOnly m_code As String
        Private m_line As String
        Private m_lineStart As Integer
        Private m_lineNumber As Integer
        Private m_pos As Integer

        Public ReadOnly Errors As New List(Of Tuple(Of String, SourceSpan))

        Public Sub New(code As String)
            m_code = code
        End Sub

        Public Function Parse() As List(Of RubyStatement)
            Dim statements As New List(Of RubyStatement)
            Dim lines = m_code.Split(ControlChars.Lf)
            Dim depth = 0
            Dim classSpan As SourceSpan = Nothing
            For n = 0 To lines.Length - 1
                m_line = lines(n).TrimEnd(ControlChars.Cr)
                m_lineNumber = n + 1
                m_pos = 0
                Dim text = m_line.Trim()
                If depth > 0 Then
                    depth += If(BlockOpener.IsMatch(text), 1, 0) - If(BlockCloser.IsMatch(text), 1, 0)
                ElseIf text <> "" AndAlso Not text.StartsWith("#") Then
                    Try
                        Dim header = ClassHeader.Match(m_line)
                        If header.Success Then
                            Dim className = header.Groups(1).Value, baseName = header.Groups(2).Value
                            statements.Add(Function(context, locals)
                                               context.DefineClass(className, baseName)
                                               Return Nothing
                                           End Function)
                            depth = 1
                            classSpan = Span(0, m_line.Length)
                        Else
                            statements.Add(ParseStatement())
                        End If
                    Catch ex As FormatException
                        Errors.Add(Tuple.Create(ex.Message, Span(m_pos, m_line.Length)))
                    End Try
                End If
                m_lineStart += lines(n).Length + 1
            Next
            If depth > 0 Then Errors.Add(Tuple.Create("syntax error, missing 'end' for 'class'", classSpan))
            Return statements
        End Function

        Private Function ParseStatement() As RubyStatement
            Dim assigned = Assignment.Match(m_line, m_pos)
            If assigned.Success Then m_pos += assigned.Length
            Dim expression = ParseExpression()
            SkipSpaces()
            If m_pos < m_line.Length Then Throw Unexpected()
            If Not assigned.Success Then Return expression
            Dim local = assigned.Groups(1).Value
            Return Function(context, locals)
                       Dim value = expression(context, locals)
                       locals(local) = value
                       Return value
                   End Function
        End Function

        Private Function ParseExpression() As RubyStatement
            SkipSpaces()
            If m_pos >= m_line.Length Then Throw Unexpected()
            If m_line(m_pos) = """"c Then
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
                    value = If(Integer.TryParse(number.Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, i), CObj(i),
                               CObj(Long.Parse(number.Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture)))
                End If
                Return Function(context, locals) value
            End If
            Dim id = NamePattern.Match(m_line, m_pos)
            If Not id.Success Then Throw Unexpected()
            m_pos += id.Length
            Dim identifier = id.Value
            Dim newCall = NewMethod.Match(m_line, m_pos)
            If newCall.Success Then
                m_pos += newCall.Length
                Dim arguments = ParseArguments()
                Return Function(context, locals)
                           Dim values = arguments.Select(Function(a) a(context, locals)).ToArray()
                           Return Activator.CreateInstance(context.ResolveClass(identifier), values)
                       End Function
            End If
            If identifier.Contains("::") Then
                m_pos -= id.Length
                Throw New FormatException("syntax error, a class is only used as Name.new(args)")
            End If
            Return Function(context, locals)
                       Dim value As Object = Nothing
                       If locals.TryGetValue(identifier, value) OrElse context.GetGlobal(identifier, value) Then Return value
                       Throw New MissingMemberException(String.Format("undefined local variable or method `{0}'", identifier))
                   End Function
        End Function

        Private Function ParseArguments() As List(Of RubyStatement)
            Dim arguments As New List(Of RubyStatement)
            If m_pos >= m_line.Length OrElse m_line(m_pos) <> "("c Then Return arguments
            m_pos += 1
            SkipSpaces()
            If m_pos < m_line.Length AndAlso m_line(m_pos) = ")"c Then
                m_pos += 1
                Return arguments
            End If
            Do
                arguments.Add(ParseExpression())
                SkipSpaces()
                If m_pos >= m_line.Length Then Throw Unexpected()
                m_pos += 1
                If m_line(m_pos - 1) = ")"c Then Return arguments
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
            Return New SourceSpan(New SourceLocation(m_lineStart + startColumn, m_lineNumber, startColumn + 1),
                                  New SourceLocation(m_lineStart + endColumn, m_lineNumber, endColumn + 1))
        End Function

    End Class

End Namespace
