''' <summary>
''' Lists the icon choices for a message box, including None.
''' </summary>
Public Enum eMessageBoxImage
    Asterick
    [Error]
    Exclaimation
    Hand
    Information
    None
    Question
    [Stop]
    Warning
    thumb
End Enum
