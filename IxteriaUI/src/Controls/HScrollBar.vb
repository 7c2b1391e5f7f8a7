' Horizontal scroll bar that adds only constructors to ScrollBar. The parent-only constructor
' names the bar from its type name and a fresh GUID.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports System.Windows
Imports Ixteria.UI.Compoents
Imports Ixteria.UI.Styles
Imports Ixteria.UI.Input

Namespace Controls
    Public Class HScrollBar
        Inherits ScrollBar
        Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Name = Me.GetType.Name & "_" & Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid.ToByteArray)
        End Sub

        Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)

        End Sub

    End Class
End Namespace
