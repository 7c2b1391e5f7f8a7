Namespace IO
    ''' <summary>
    ''' Values start at 1, so a zero-initialized FileMode matches no named member.
    ''' </summary>
    Public Enum FileMode As Integer
        CreateNew = 1
        Create = 2
        Open = 3
        OpenOrCreate = 4
        Truncate = 5
        Append = 6
    End Enum
End Namespace
