''' <summary>
''' Seven anchor positions, numbered 0 through 6 in declaration order.
''' </summary>
Public Enum AnchorPoint
    LeftUpper = 0
    LeftMiddle
    LeftLower
    RightUpper
    RightMiddle
    RightLower
    Center
End Enum
