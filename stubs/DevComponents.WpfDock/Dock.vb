' Stand-in for the DevComponents.WpfDock library (not served by any package registry): the dock
' site, its panels and windows, written as plain WPF panels that lay the windows out side by side.

Public Enum eDockVisualStyle
    Vista2008Silver
End Enum

Public Class CancelSourceRoutedEventArgs
    Inherits RoutedEventArgs

    Private mbCancel As Boolean

    Public Property Cancel As Boolean
        Get
            Return mbCancel
        End Get
        Set(ByVal value As Boolean)
            mbCancel = value
        End Set
    End Property
End Class

Public Delegate Sub CancelSourceRoutedEventHandler(ByVal sender As Object, ByVal e As CancelSourceRoutedEventArgs)

''' <summary>
''' The docking host; it fills its area with its SplitPanel. DockSite.Dock tells the SplitPanel on
''' which side a group sits.
''' </summary>
Public Class DockSite
    Inherits Grid

    Public Shared ReadOnly DockProperty As DependencyProperty = DockPanel.DockProperty.AddOwner(GetType(DockSite))

    Public Shared Sub SetDock(ByVal element As UIElement, ByVal value As Dock)
        element.SetValue(DockProperty, value)
    End Sub

    Public Shared Function GetDock(ByVal element As UIElement) As Dock
        Return CType(element.GetValue(DockProperty), Dock)
    End Function

    ''' <summary>Themes are not drawn by the stand-in, so the look stays as it is.</summary>
    Public Sub ChangeColorScheme(ByVal style As eDockVisualStyle)
    End Sub
End Class

''' <summary>Lays its groups out by their DockSite.Dock side; the last group fills the rest.</summary>
Public Class SplitPanel
    Inherits DockPanel
End Class

''' <summary>Holds dock windows, one over the other.</summary>
Public Class DockWindowGroup
    Inherits Grid
End Class

''' <summary>
''' A titled pane. Activated and Deactivated are raised as the keyboard focus enters and leaves
''' it; the stand-in has no way to close or float a pane, so Closing and Closed are never raised
''' and FloatingRect is only kept.
''' </summary>
Public Class DockWindow
    Inherits GroupBox

    Public Shared ReadOnly ActivatedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Activated", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DockWindow))
    Public Shared ReadOnly DeactivatedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Deactivated", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DockWindow))
    Public Shared ReadOnly ClosingEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Closing", RoutingStrategy.Bubble, GetType(CancelSourceRoutedEventHandler), GetType(DockWindow))
    Public Shared ReadOnly ClosedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Closed", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(DockWindow))

    Private mFloatingRect As Rect

    Public Custom Event Activated As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            [AddHandler](ActivatedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](ActivatedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Custom Event Deactivated As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            [AddHandler](DeactivatedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](DeactivatedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Custom Event Closing As CancelSourceRoutedEventHandler
        AddHandler(ByVal value As CancelSourceRoutedEventHandler)
            [AddHandler](ClosingEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As CancelSourceRoutedEventHandler)
            [RemoveHandler](ClosingEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CancelSourceRoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Custom Event Closed As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            [AddHandler](ClosedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            [RemoveHandler](ClosedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Property FloatingRect As Rect
        Get
            Return mFloatingRect
        End Get
        Set(ByVal value As Rect)
            mFloatingRect = value
        End Set
    End Property

    Protected Overrides Sub OnIsKeyboardFocusWithinChanged(ByVal e As DependencyPropertyChangedEventArgs)
        MyBase.OnIsKeyboardFocusWithinChanged(e)
        Me.RaiseEvent(New RoutedEventArgs(If(CBool(e.NewValue), ActivatedEvent, DeactivatedEvent), Me))
    End Sub
End Class
