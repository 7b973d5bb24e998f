' Stand-in for the DevComponents.WpfRibbon library (not served by any package registry): the
' ribbon button.
Imports System.Windows.Controls.Primitives

''' <summary>
''' A ribbon button showing its Header. It raises Click; a button whose IsChecked is given a value
''' (in XAML or code) also toggles on each click and raises Checked and Unchecked.
''' </summary>
Public Class ButtonDropDown
    Inherits ToggleButton

    Public Property Header As Object
        Get
            Return Content
        End Get
        Set(ByVal value As Object)
            Content = value
        End Set
    End Property

    Protected Overrides Sub OnToggle()
        If ReadLocalValue(IsCheckedProperty) IsNot DependencyProperty.UnsetValue Then MyBase.OnToggle()
    End Sub
End Class
