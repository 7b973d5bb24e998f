''' <summary>
''' Declares an empty class: its body here adds no members or behavior.
''' </summary>
Public Class Window1

End Class
