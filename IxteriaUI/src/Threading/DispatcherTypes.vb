' Shared threading types: two callback delegate shapes, status values for an operation, and
' priority levels ordered by value from Invalid at -1 up to Send at 10.
Namespace Threading
    Public Delegate Sub ContextCallback(ByVal state As Object)
    Public Delegate Function DispatcherOperationCallback(ByVal arg As Object) As Object

    Public Enum DispatcherOperationStatus As Integer
        Pending = 0
        Aborted = 1
        Completed = 2
        Executing = 3
    End Enum

    Public Enum DispatcherPriority As Integer
        Invalid = -1
        Inactive = 0
        SystemIdle = 1
        ApplicationIdle = 2
        ContextIdle = 3
        Background = 4
        Input = 5
        Loaded = 6
        Render = 7
        DataBind = 8
        Normal = 9
        Send = 10
    End Enum
End Namespace
