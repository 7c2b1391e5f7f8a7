Imports Microsoft.Xna.Framework
Imports System.Collections.ObjectModel
Imports Ixteria.Common.Helper

Namespace Controls
	''' <summary>
	''' Wraps one element as Content. The string constructor wraps the text in a Label.
	''' </summary>
	Public Class ListBoxItem
		Inherits ContentControl

		Public Sub New(g As Game, value As String)
			MyBase.New(g)
			Me.Content = New Label(g) With {
				.Text = value
			}
		End Sub

		Public Sub New(item As UIElementBase)
			MyBase.New(item.Game)
			Me.Content = item
		End Sub

		Protected Overrides Sub Initialize()
			MyBase.Initialize()
		End Sub

		Private Sub ListBoxItem_BoundsChange(sender As Object, e As EventArgs) Handles Me.BoundsChange

		End Sub

		Public Overrides Sub Draw(SpriteBatch As Microsoft.Xna.Framework.Graphics.SpriteBatch)
			MyBase.Draw(SpriteBatch)

		End Sub

		Public Overrides Sub Update(gameTime As GameTime)
			MyBase.Update(gameTime)

		End Sub

		Public Overrides Sub UpdateLayout()
			MyBase.UpdateLayout()
		End Sub

	End Class

	Public Class ListBox
		Inherits Panel

		Public Sub New(Parent As UIElementBase)
			MyBase.New("", Parent)

			' An unnamed list box is named after its type, followed by a string made from a new
			' Guid's bytes.
			Me.Name = Me.GetType().Name & "_" & ModuleTypeSystem.BytesToString(Guid.NewGuid.ToByteArray)
		End Sub

		Public Sub New(Name As String, Parent As UIElementBase)
			MyBase.New(Name, Parent)
		End Sub

		Public Event SelectionChanged(sender As Object, e As EventArgs(Of Object)) '选择项改变
		Public Event ItemClick(sender As Object, e As EventArgs(Of Object)) '行点击 比如ListBox的行
		Public Event ItemDblClick(sender As Object, e As EventArgs(Of Object)) 'list行点击

		Public Property ItemsSource As New ObservableCollection(Of Object)
		Public Property SelectedItem As Object
		Public Property SelectedItems As IEnumerable(Of Object)
		Public Property ScrollAlwaysVisible As Boolean = True '滚动条总是可见

		Public Property SelectionMode As SelectionMode

		Public Property Items As New List(Of ListBoxItem)

		''' <summary>
		''' Built with the list, as XAML lays the list out (UpdateLayout) before Initialize runs.
		''' </summary>
		Private m_scrollBar As ScrollBar = New VScrollBar(Me)

		''' <summary>
		''' ItemsSource must be assigned before Initialize runs, because its CollectionChanged event
		''' is hooked here and its entries laid out. The scroll bar sits at x = Size.X, just right of
		''' the content.
		''' </summary>
		Protected Overrides Sub Initialize()
			m_scrollBar.Location = New Vector2(Me.Size.X, 0)
			AddHandler Me.ItemsSource.CollectionChanged, AddressOf ItemsSource_CollectionChanged '其实还有移除事件
			UpdateLayout()
			MyBase.Initialize()
		End Sub

		Public Overrides Sub Draw(SpriteBatch As Microsoft.Xna.Framework.Graphics.SpriteBatch)
			MyBase.Draw(SpriteBatch)

		End Sub

		Public Overrides Sub Update(gameTime As GameTime)
			MyBase.Update(gameTime)


		End Sub

		Public Overrides Sub UpdateLayout()
			' The scroll bar is re-anchored on every layout pass, so it follows width changes.
			Me.m_scrollBar.Location = New Vector2(Me.Size.X, 0)

			' One item per entry, built anew on every pass and stacked top to bottom, as wide as
			' the list and as high as its content.
			Items.ForEach(Sub(item) item.Dispose())
			Items.Clear()
			Dim y As Single = 0
			For Each entry In ItemsSource
				Dim item = If(TypeOf entry Is UIElementBase, New ListBoxItem(DirectCast(entry, UIElementBase)), New ListBoxItem(Game, entry.ToString()))
				item.Parent = Me
				item.Location = New Vector2(0, y)
				item.Size = New Vector2(Me.Size.X, item.Content.Size.Y)
				AddHandler item.MouseLeftButtonDown, AddressOf Item_MouseLeftButtonDown
				Items.Add(item)
				y += item.Size.Y
			Next
			MyBase.UpdateLayout()

		End Sub

		Private m_lastClicked As ListBoxItem
		Private m_lastClickTime As Date

		''' <summary>
		''' A click on an item selects its entry; a second click on the same item within the
		''' system's double-click time is a double click.
		''' </summary>
		Private Sub Item_MouseLeftButtonDown(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs)
			Dim entry = ItemsSource(Items.IndexOf(sender))
			RaiseEvent ItemClick(Me, New EventArgs(Of Object)(entry))
			If Not Object.Equals(entry, SelectedItem) Then
				SelectedItem = entry
				RaiseEvent SelectionChanged(Me, New EventArgs(Of Object)(entry))
			End If
			If sender Is m_lastClicked AndAlso (Date.Now - m_lastClickTime).TotalMilliseconds <= System.Windows.Forms.SystemInformation.DoubleClickTime Then
				m_lastClicked = Nothing
				RaiseEvent ItemDblClick(Me, New EventArgs(Of Object)(entry))
			Else
				m_lastClicked = sender
				m_lastClickTime = Date.Now
			End If
		End Sub

		Private Sub ItemsSource_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
			' Every change to ItemsSource triggers a full layout pass.
			UpdateLayout()
		End Sub
	End Class
End Namespace
