''' <summary>
''' Names the button the dialog should start as default, with None for no default.
''' </summary>
Public Enum eDefaultKey
    None
    OK
    Yes
    No
    Cancel

End Enum
