''' <summary>
''' Lists the four button sets a message box can show.
''' </summary>
Public Enum eMessageBoxButtonType
    OK
    OKCancel
    YesNo
    YesNoCancel
End Enum
