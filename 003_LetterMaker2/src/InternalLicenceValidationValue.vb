''' <summary>
''' The licence states that Application.ddxf and SLR leave in ivv and that the main window tells
''' apart.
''' </summary>
Friend Enum InternalLicenceValidationValue
    KeyTimedOut = 6
    KeyIsInvalid_Corrupt_Or_Unobtainable_From_Server = 9
    KeyIsValid = 22
End Enum
