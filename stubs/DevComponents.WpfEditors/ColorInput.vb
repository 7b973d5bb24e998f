' Stand-in for the DevComponents.WpfEditors library (not served by any package registry): the
' colour picker and the editors' colour-scheme call.
Imports System.Reflection

Public Enum eEditorsVisualStyle
    Office2007Black = 1
End Enum

Public Class EditColors
    ''' <summary>Themes are not drawn by the stand-in, so the look stays as it is.</summary>
    Public Shared Sub ChangeColorScheme(ByVal style As eEditorsVisualStyle)
    End Sub
End Class

''' <summary>
''' A drop-down of the named colours. Value is Nothing while none is selected, which only code
''' can set. A colour set from code that has no entry yet is added to the list. ValueChanged is
''' raised on every change.
''' </summary>
Public Class ColorInput
    Inherits ComboBox

    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Direct, GetType(RoutedEventHandler), GetType(ColorInput))

    Public Custom Event ValueChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            [AddHandler](ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Sub New()
        For Each oProperty As PropertyInfo In GetType(Colors).GetProperties(BindingFlags.Public Or BindingFlags.Static)
            AddColor(CType(oProperty.GetValue(Nothing, Nothing), Color), oProperty.Name)
        Next
    End Sub

    Private Function AddColor(ByVal clr As Color, ByVal sName As String) As ComboBoxItem
        Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal}
        sp.Children.Add(New Rectangle With {.Width = 14, .Height = 14, .Margin = New Thickness(0, 0, 4, 0), .Fill = New SolidColorBrush(clr), .Stroke = Brushes.Gray})
        sp.Children.Add(New TextBlock With {.Text = sName})
        Dim oItem As New ComboBoxItem With {.Content = sp, .Tag = clr}
        Items.Add(oItem)
        Return oItem
    End Function

    Public Property Value As Color?
        Get
            Dim oItem As ComboBoxItem = TryCast(SelectedItem, ComboBoxItem)
            If oItem Is Nothing Then Return Nothing
            Return CType(oItem.Tag, Color)
        End Get
        Set(ByVal value As Color?)
            If Not value.HasValue Then
                SelectedIndex = -1
                Return
            End If
            For Each oItem As ComboBoxItem In Items
                If CType(oItem.Tag, Color) = value.Value Then
                    SelectedItem = oItem
                    Return
                End If
            Next
            SelectedItem = AddColor(value.Value, value.Value.ToString)
        End Set
    End Property

    Protected Overrides Sub OnSelectionChanged(ByVal e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        RaiseEvent ValueChanged(Me, New RoutedEventArgs(ValueChangedEvent, Me))
    End Sub
End Class
