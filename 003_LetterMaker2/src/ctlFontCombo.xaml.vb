''' <summary>
''' Lists the installed font families by name, each shown in its own font.
''' </summary>
Public Class ctlFontCombo

    Public Sub New()
        InitializeComponent()
        Dim lFamilies As New List(Of FontFamily)(Fonts.SystemFontFamilies)
        lFamilies.Sort(New FontSorter)
        For Each oFamily As FontFamily In lFamilies
            cmbFontCombo.Items.Add(New CFontComboItem(oFamily, FontStretches.Normal))
        Next
    End Sub

    ''' <summary>
    ''' The selected font; Nothing when none is selected.
    ''' </summary>
    Public ReadOnly Property FontComboItem As CFontComboItem
        Get
            Return TryCast(cmbFontCombo.SelectedItem, CFontComboItem)
        End Get
    End Property

    ''' <summary>
    ''' Selects the family of that name; an unknown name leaves the selection as it is.
    ''' </summary>
    Public Sub SetByFamilyName(ByVal sFamilyName As String)
        For Each oItem As CFontComboItem In cmbFontCombo.Items
            If oItem.FontName = sFamilyName Then
                cmbFontCombo.SelectedItem = oItem
                Exit Sub
            End If
        Next
    End Sub
End Class
