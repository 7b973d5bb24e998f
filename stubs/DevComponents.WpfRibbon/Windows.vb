' Stand-in for the DevComponents.WpfRibbon library (not served by any package registry): the
' windows, ribbon parts and colour-scheme calls the program uses, written as plain WPF controls.
Imports System.Windows.Markup

Public Enum eRibbonVisualStyle
    Office2007Black = 2
End Enum

''' <summary>A window in the ribbon's look; here a plain Window.</summary>
Public Class AdvWindow
    Inherits Window
End Class

''' <summary>The main window that hosts a Ribbon; here a plain Window.</summary>
Public Class RibbonWindow
    Inherits Window
End Class

''' <summary>The ribbon: one tab per RibbonTab.</summary>
Public Class Ribbon
    Inherits TabControl

    ''' <summary>Themes are not drawn by the stand-in, so the look stays as it is.</summary>
    Public Shared Sub SetColorScheme(ByVal style As eRibbonVisualStyle)
    End Sub

    ''' <summary>Returns an empty dictionary: merging it leaves the window's look as it is.</summary>
    Public Shared Function CreateColorSchemeResourceDictionary(ByVal style As eRibbonVisualStyle, ByVal baseColor As Color) As ResourceDictionary
        Return New ResourceDictionary
    End Function
End Class

''' <summary>A ribbon tab showing its RibbonBars side by side.</summary>
<ContentProperty("Items")>
Public Class RibbonTab
    Inherits TabItem

    Private ReadOnly mPanel As New StackPanel With {.Orientation = Orientation.Horizontal}

    Public Sub New()
        Content = mPanel
    End Sub

    Public ReadOnly Property Items As UIElementCollection
        Get
            Return mPanel.Children
        End Get
    End Property
End Class

''' <summary>A titled group of ribbon controls laid out side by side.</summary>
<ContentProperty("Items")>
Public Class RibbonBar
    Inherits GroupBox

    Private ReadOnly mPanel As New StackPanel With {.Orientation = Orientation.Horizontal}

    Public Sub New()
        Content = mPanel
    End Sub

    Public ReadOnly Property Items As UIElementCollection
        Get
            Return mPanel.Children
        End Get
    End Property
End Class
