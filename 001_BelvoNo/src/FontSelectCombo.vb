''' <summary>
''' Lists the installed font families by name.
''' </summary>
Public Class FontSelectCombo
    Inherits ComboBox

    Public Sub New()
        MyBase.New()
        DisplayMemberPath = "Source"
        ItemsSource = Fonts.SystemFontFamilies.OrderBy(Function(f) f.Source).ToList
    End Sub

    ''' <summary>
    ''' Nothing when no family is selected.
    ''' </summary>
    Public Function GetFontFamily() As FontFamily
        Return TryCast(SelectedItem, FontFamily)
    End Function
End Class
