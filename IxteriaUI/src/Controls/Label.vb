' Label breaks its text into lines that fit its width in the current font, and keeps one TextLine
' child for each line, stacked from the top. A single Progress value reveals those lines in order.
' Changing Text, Size, TextStyle or TextLineType runs Generate, which re-wraps the text, adds or
' disposes TextLine objects to match, rebuilds the progress boundaries, and then restarts or
' resumes Progress. New text that starts with the old text is treated as an append, so revealing
' resumes at the first new line. Draw paints the optional background, then each line, then an
' ending marker.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.UI.Metadata
Imports Ixteria.UI.Styles

Namespace Controls
	Public Class Label
		Inherits ContentControl

		Public Sub New(g As Game)
			MyBase.New(g)

			' Constructors that take no style build a default TextStyle from the Game.
			_TextStyle = New TextStyle(Game)
		End Sub

		Public Sub New(Parent As UIElementBase)
			MyBase.New("", Parent)

			_TextStyle = New TextStyle(Game)
		End Sub

		Public Sub New(Name As String, TextStyle As TextStyle)
			MyBase.New(Name)

			_TextStyle = TextStyle
		End Sub

		Public Sub New(Name As String, TextStyle As TextStyle, Parent As UIElementBase)
			MyBase.New(Name, Parent)

			_TextStyle = TextStyle
		End Sub

		Public Sub Append(s As String) '追加文字
			' This goes through the Text setter, so it counts as an append unless the old text was
			' blank.
			Me.Text += s
		End Sub
		Public Sub AppendLine(s As String) '追加文字
			' The splitter cuts at LF, so the CR of vbCrLf stays at the end of the previous line.
			Me.Text += vbCrLf & s
		End Sub

		Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
			If Me.Visible = False Then Exit Sub
			If Background IsNot Nothing And Background IsNot Nothing Then
				'Draw Background
				If Effect IsNot Nothing Then
					SpriteBatch.Begin(SpriteSortMode.Texture, BlendState.AlphaBlend, Nothing, Nothing, Nothing, Effect.Effect)
				Else
					SpriteBatch.Begin(SpriteSortMode.Texture, BlendState.AlphaBlend)
				End If
				SpriteBatch.Draw(Background.Texture, AbsoluteBounds, Nothing, Color.White * Me.Opacity, AbsoluteRotation, Orgin, SpriteEffect, 0.5)
				SpriteBatch.End()
			End If

			For Each item As TextLine In lst_TextLine
				item.Draw(SpriteBatch)
			Next

			' The marker is drawn only when some line fits inside the label's height, a texture is
			' set and AnimationCompeleted is true.
			If EndingPoint IsNot Nothing AndAlso EndingTexture IsNot Nothing AndAlso AnimationCompeleted Then
				If Effect IsNot Nothing Then
					SpriteBatch.Begin(SpriteSortMode.Texture, BlendState.AlphaBlend, Nothing, Nothing, Nothing, Effect.Effect)
				Else
					SpriteBatch.Begin(SpriteSortMode.Texture, BlendState.AlphaBlend)
				End If
				' The marker is a square as tall as the font's line height, measured on "P".
				Dim tagSize As Vector2 = _TextStyle.Font.MeasureString("P")
				Dim lineHeight As Single = tagSize.Y
				Dim EndingSize As New Vector2(lineHeight, lineHeight)
				' Its top-left corner sits at the bottom-right corner of the last line that fits.
				Dim DrawClip As New Rectangle(EndingPoint.Value.X, EndingPoint.Value.Y, EndingSize.X, EndingSize.Y)
				SpriteBatch.Draw(EndingTexture.Texture, DrawClip, Nothing, Color.White * Me.Opacity, AbsoluteRotation, Orgin, SpriteEffect, 0.5)
				SpriteBatch.End()
			End If

			MyBase.Draw(SpriteBatch)
		End Sub

		Protected Overridable Sub Generate(Optional isAppend As Boolean = False)
			If _Text Is Nothing Then Exit Sub
			If isAppend = False Then index = 0
			' An unset size is taken from the measured size of the first 20 characters.
			If Size = Vector2.Zero Then Size = _TextStyle.Font.MeasureString(New String(_Text.Take(20).ToArray))
			lst_Text = GetTextOfEachLine(_TextStyle.Font, _Text, Size.X)
			Dim lastCount As Integer = lst_TextLine.Count
			'检查是否有新增行 多的行进行添加
			Dim newLinesCount = lst_Text.Count - lst_TextLine.Count
			' For example, with 3 existing lines and 5 wrapped pieces, 2 lines are added. Each new
			' line is placed below the summed heights of the lines before it.
			If newLinesCount > 0 Then
				For i = 0 To newLinesCount - 1
					'新的一行
					Dim TextLine = CType(Activator.CreateInstance(TextLineType, "", Me, _TextStyle), TextLine)
					TextLine.Size = New Vector2(Size.X, TextLine.Size.Y)
					Dim LocationY = lst_TextLine.Select(Function(item) item.Size.Y).Sum
					TextLine.Location = New Vector2(0, LocationY)
					lst_TextLine.Add(TextLine)
				Next
			Else
				' Lines the text no longer fills leave the label.
				For i = 0 To -newLinesCount - 1
					lst_TextLine(lst_TextLine.Count - 1 - i).Dispose()
				Next
				lst_TextLine.RemoveRange(lst_Text.Count, -newLinesCount)
			End If

			' The boundaries list has one more entry than there are lines and runs from 0 to 1.
			' Four lines of equal width give 0, 0.25, 0.5, 0.75, 1.
			lst_TextLinesProgress.Clear()
			Dim WholeTextWidth As Single = lst_TextLine.Select(Function(item) item.Size.X).Sum
			lst_TextLinesProgress.Add(0)
			For i As Integer = 1 To lst_TextLine.Count - 1
				lst_TextLinesProgress.Add(lst_TextLine(i).Size.X / WholeTextWidth + lst_TextLinesProgress(i - 1))
			Next
			lst_TextLinesProgress.Add(1)

			For i As Integer = 0 To lst_Text.Count - 1
				lst_TextLine(i).Size = New Vector2(_Size.X, lst_TextLine(i).Size.Y)
				lst_TextLine(i).Text = lst_Text(i)
			Next
			If isAppend Then
				Try
					' Resumes at the boundary of the first new line, so the old lines stay fully
					' shown. Any failure falls back to 0.
					Progress = lst_TextLinesProgress(lastCount)
				Catch ex As Exception
					Progress = 0
				End Try

			Else
				Progress = 0
			End If
		End Sub

		Private Function GetTextLines(font As SpriteFont, text As String, width As Single) As List(Of String)
			Dim res As List(Of String) = GetTextOfEachLine(font, text, width)
			For i As Integer = 0 To res.Count - 1
				If String.IsNullOrWhiteSpace(res(i)) Then res.Remove(res(i))
			Next
			Return res
		End Function

		Public Function GetTextOfEachLine() As List(Of String)
			Return GetTextOfEachLine(_Text)
		End Function

		''' <summary>
		''' Wraps at the current Size.X with the style's font. Any exception gives an empty list.
		''' </summary>
		Public Function GetTextOfEachLine(text As String) As List(Of String)
			Try
				Return GetTextOfEachLine(_TextStyle.Font, text, Size.X)
			Catch ex As Exception
				Return New List(Of String)
			End Try
		End Function

		''' <summary>
		''' Splits on LF. The CR of a CRLF stays at the end of the preceding piece. Pieces no wider
		''' than width are kept whole.
		''' </summary>
		Private Function GetTextOfEachLine(font As SpriteFont, text As String, width As Double) As List(Of String)
			Dim res As New List(Of String)
			Dim initWidth As Integer = 0
			Dim s() As String = {text}
			Dim maxSize = 0
			If text.Contains(vbLf) Then
				s = text.Split({vbLf}, StringSplitOptions.None)
				maxSize = s.Max(Function(item) item.Length)
				Dim longestLine As String = s.Where(Function(item) item.Length = maxSize).FirstOrDefault
				initWidth = CType(font.MeasureString(longestLine).X, Integer)
			Else
				maxSize = text.Length
				initWidth = CType(font.MeasureString(text).X, Integer)
			End If

			For Each ss As String In s
				Dim sw As Single = font.MeasureString(ss).X
				' A piece that already fits is kept whole without cutting.
				If sw <= width Then
					res.Add(ss) : Continue For
				End If
				Dim index As Integer = 0
				' Chunks are cut until what is left fits.
				Do While font.MeasureString(ss.Substring(index)).X > width
					Dim ToIndex As Integer = ss.Length - index
					' Each chunk is the longest prefix still narrower than width, at least one
					' character.
					For l As Integer = 0 To ss.Length - index
						Dim LineChar As String = ss.Substring(index, l)
						' Math.Max keeps a single character wider than width as its own chunk, so
						' index always advances.
						If font.MeasureString(LineChar).X >= width Then ToIndex = Math.Max(l - 1, 1) : Exit For
					Next
					res.Add(ss.Substring(index, ToIndex))
					index += ToIndex
				Loop
				If index < ss.Length Then res.Add(ss.Substring(index))
			Next
			Return res
		End Function


		''' <summary>
		''' lst_Text holds the wrapped strings, and lst_TextLine holds the matching child lines by
		''' index.
		''' </summary>
		Protected lst_Text As New List(Of String)
		Protected lst_TextLine As New List(Of TextLine)
		Protected lst_TextLinesProgress As New List(Of Single)
		Protected ReadOnly Property ActualTextLines As List(Of TextLine)
			Get
				Return lst_TextLine
			End Get
		End Property

		''' <summary>
		''' The line currently being revealed, set by the Progress setter.
		''' </summary>
		Protected index As Integer

		''' <summary>
		''' Every line gets the style again, and the text is re-wrapped because the font may have
		''' changed.
		''' </summary>
		Private Sub TextStyle_Changed(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _TextStyle.PropertyChanged
			'每行的属性
			For Each item As TextLine In lst_TextLine
				item.TextStyle = TextStyle
			Next
			Generate()
		End Sub


		Public Overrides Sub UpdateLayout()
			' Setting "" and then the saved text makes the second assignment take the setter's
			' non-append path. That path rebuilds everything instead of stopping on equal text.
			' The line type is also reset to TextLine.
			Dim text As String = Me.Text
			Me.Text = ""
			_TextLineType = GetType(TextLine)

			lst_Text = New List(Of String)
			lst_TextLine.ForEach(Sub(line) line.Dispose())
			lst_TextLine = New List(Of TextLine)
			lst_TextLinesProgress = New List(Of Single)

			Me.Text = text
		End Sub

		''' <summary>
		''' 当前显示的行数
		''' </summary>
		Public ReadOnly Property VisibleLineCount As Integer
			Get
				' Counts every line object, including lines below the label's height.
				Return lst_TextLine.Count
			End Get
		End Property

		Public ReadOnly Property VisibleLines As List(Of String)
			Get
				Return lst_TextLine.Select(Function(item) item.Text).ToList
			End Get
		End Property

		<XamlAware(IsPlainType:=False, Initializer:=GetType(Texture2DObjectConverter))>
		Public Property EndingTexture As Ixteria.Resources.ResourceManager.Texture2DObject = Nothing

		Public ReadOnly Property EndingPoint As Vector2?
			Get
				Try
					' Picks the last line whose bottom fits within the label's height. The marker
					' goes at that line's DrawClip bottom-right, which is already absolute.
					Dim LastLine = lst_TextLine.LastOrDefault(Function(item) item.Location.Y + item.Size.Y <= Me.Size.Y)
					If LastLine IsNot Nothing Then
						Dim LastLineSize As New Vector2(LastLine.DrawClip.Width, LastLine.DrawClip.Height)
						Dim LastEndPosition As Vector2 = LastLine.DrawClip.Location.ToVector2 + LastLineSize
						Return LastEndPosition
					Else
						Return Nothing
					End If
				Catch ex As Exception
					Return Nothing
				End Try
			End Get
		End Property

		Public ReadOnly Property ActualBound As Vector2
			Get
				' X is the label's left edge. Y is its top plus the summed line heights, which is
				' the bottom of the text.
				Dim h As Single = lst_TextLine.Select(Function(item) item.Size.Y).Sum
				Return New Vector2(Location.X, Location.Y + h)
			End Get
		End Property

		Protected _Progress As Single
		Public Overridable Property Progress As Single
			Get
				Return _Progress
			End Get
			Set(v As Single)
				If _Progress <> v Then
					_Progress = v
					If lst_TextLinesProgress.Count > 0 Then
						index = 0
						For i As Integer = 1 To lst_TextLine.Count - 1
							If lst_TextLinesProgress(i) < _Progress Then index = i
						Next
						Dim ValueUnderLine As Single = _Progress - lst_TextLinesProgress(index)
						' index + 1 is always a valid position, because the boundaries list is one
						' longer than the line list.
						Dim ValueOfLine As Single = lst_TextLinesProgress(index + 1) - lst_TextLinesProgress(index)
						Dim ValueOfLineP As Single = ValueUnderLine / ValueOfLine
						For i As Integer = 0 To index - 1
							lst_TextLine(i).Progress = 1
						Next
						lst_TextLine(index).Progress = ValueOfLineP
						For i As Integer = index + 1 To lst_TextLine.Count - 1
							lst_TextLine(i).Progress = 0
						Next
					End If
				End If
			End Set
		End Property

		<XamlAware(IsPlainType:=False, Initializer:=GetType(Vector2Converter))>
		Public Overrides Property Size As Vector2
			Get
				Return MyBase.Size
			End Get
			Set(v As Vector2)
				' The text is re-wrapped only when the size actually changes.
				If _Size <> v Then
					MyBase.Size = v
					Generate()
				End If
			End Set
		End Property

		Protected _Text As String = ""

		Protected WithEvents _TextStyle As TextStyle

		''' <summary>
		''' 文本内容属性
		''' </summary>
		<XamlAware(IsPlainType:=False, ElementName:="Text", Initializer:=GetType(RubyStringConverter))>
		Public Overridable Property Text As String
			'括号内为附属属性
			Get
				Return _Text
			End Get
			Set(v As String)
				' Assigning the same text does nothing.
				If _Text = v Then Exit Property
				'指示是否追加文本
				Dim isAppend As Boolean = False
				'假如不为追加
				If v.StartsWith(_Text) = False Or String.IsNullOrWhiteSpace(_Text) = True Then
					' When the text is not an append, every line is disposed so Generate builds
					' them fresh.
					lst_Text.Clear()
					lst_TextLine.ForEach(Sub(line) line.Dispose())
					lst_TextLine.Clear()
					lst_TextLinesProgress.Clear()
				ElseIf v.StartsWith(_Text) Then
					isAppend = True
				End If
				_Text = v

				Try
					' Exceptions from Generate are swallowed, and the new text stays assigned.
					Generate(isAppend)
				Catch ex As Exception
				End Try
			End Set
		End Property

		Protected _TextLineType As Type = GetType(TextLine)
		Public Property TextLineType As Type
			Get
				Return _TextLineType
			End Get
			Set(v As Type)
				If _TextLineType IsNot v Then
					'Must be TextLine type
					Dim tmp As TextLine = Nothing
					Try
						' The candidate type is tested by building a throwaway instance. It is
						' adopted only if that instance is a TextLine.
						tmp = TryCast(Activator.CreateInstance(v, "", Me, _TextStyle), TextLine)
					Catch
					End Try
					If tmp IsNot Nothing Then
						_TextLineType = v
						' The old lines are cleared and then rebuilt with the new type.
						lst_TextLine.Clear()
						Generate()
					End If
				End If
			End Set
		End Property


		Public Overridable Property TextStyle As TextStyle
			Get
				Return _TextStyle
			End Get
			Set(value As TextStyle)
				If _TextStyle IsNot value Then
					' Assigning a WithEvents field moves the PropertyChanged handler to the new
					' style, which every line takes as on a style change.
					_TextStyle = value
					lst_TextLine.ForEach(Sub(line) line.TextStyle = value)
					' Lines are re-wrapped with the new style's font.
					Generate()
				End If
			End Set
		End Property
	End Class
End Namespace
