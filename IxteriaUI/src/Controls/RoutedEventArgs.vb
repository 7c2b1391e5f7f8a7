' Defines an empty RoutedEvent class and event arguments that carry the originating source object.
Namespace Controls
    Public Class RoutedEvent
    End Class

    Public Class RoutedEventArgs
        Inherits EventArgs

#Region "Properties"

        Public Property OriginalSource As Object

#End Region

    End Class
End Namespace
