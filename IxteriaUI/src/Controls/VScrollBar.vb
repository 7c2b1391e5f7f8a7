' A vertical scroll bar that adds only constructors to ScrollBar; the parent-only form names
' itself from its type name plus a new GUID's bytes passed through BytesToString.
Imports Ixteria.Common

Namespace Controls
    Public Class VScrollBar : Inherits ScrollBar

#Region "Methods"

        Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Me.Name = Me.GetType.Name & "_" & Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid.ToByteArray)
        End Sub

        Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)
        End Sub

#End Region

    End Class
End Namespace
