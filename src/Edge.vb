''' <summary>
''' Sides with one bit each, so several can be combined with Or.
''' </summary>
Public Enum Edge
    LEFT = 1
    RIGHT = 2
    TOP = 4
    BOTTOM = 8
End Enum
