''' <summary>
''' Four message font styles, numbered 0 to 3 from Normal.
''' </summary>
Public Enum MessageFontType
    Normal = 0
    Title
    Gradient
    Outline
End Enum
