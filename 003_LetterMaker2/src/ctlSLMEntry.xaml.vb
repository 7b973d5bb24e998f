''' <summary>
''' Code-behind for the ctlSLMEntry XAML control, which holds no logic.
''' </summary>
Class ctlSLMEntry

End Class
