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

		Public Property ItemsSource As ObservableCollection(Of Object)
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
		''' is hooked here. The scroll bar sits at x = Size.X, just right of the content.
		''' </summary>
		Protected Overrides Sub Initialize()
			m_scrollBar.Location = New Vector2(Me.Size.X, 0)
			AddHandler Me.ItemsSource.CollectionChanged, AddressOf ItemsSource_CollectionChanged '其实还有移除事件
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

			Dim ss As Single = Me.m_scrollBar.Value
			MyBase.UpdateLayout()

		End Sub

		Private Sub ItemsSource_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
			' Every change to ItemsSource triggers a full layout pass.
			UpdateLayout()
		End Sub
	End Class
End Namespace
