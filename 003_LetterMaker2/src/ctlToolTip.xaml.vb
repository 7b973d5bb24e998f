''' <summary>
''' Code-behind for the ctlToolTip XAML control, which holds no logic.
''' </summary>
Class ctlToolTip

End Class
