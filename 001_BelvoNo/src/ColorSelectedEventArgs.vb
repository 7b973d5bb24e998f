''' <summary>
''' Carries the swatch colour that ctlColorPick raises ColorSelected with.
''' </summary>
Public Class ColorSelectedEventArgs
    Inherits EventArgs

    Private mColor As Color

    Public Sub New(ByVal SelectedColor As Color)
        mColor = SelectedColor
    End Sub

    Public ReadOnly Property Color As Color
        Get
            Return mColor
        End Get
    End Property
End Class
