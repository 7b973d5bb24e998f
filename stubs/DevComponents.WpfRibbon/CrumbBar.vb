' Stand-in for the DevComponents.WpfRibbon library (not served by any package registry): the
' breadcrumb bar.
Imports System.Windows.Controls.Primitives

Public Class CrumbBarSelectionChangedEventArgs
    Inherits EventArgs
End Class

''' <summary>A breadcrumb node; its Items are the nodes below it.</summary>
Public Class CrumbBarItem
    Inherits HeaderedItemsControl
End Class

''' <summary>
''' Shows the path from the root to SelectedItem: each node is a button that selects it, followed
''' by a button listing the node's children to choose from.
''' </summary>
Public Class CrumbBar
    Inherits StackPanel

    Private ReadOnly mItems As New List(Of Object)
    Private mSelectedItem As Object

    Public Event SelectionChanged As EventHandler(Of CrumbBarSelectionChangedEventArgs)

    Public Sub New()
        Orientation = Orientation.Horizontal
    End Sub

    Public ReadOnly Property Items As List(Of Object)
        Get
            Return mItems
        End Get
    End Property

    Public Property SelectedItem As Object
        Get
            Return mSelectedItem
        End Get
        Set(ByVal value As Object)
            If value IsNot mSelectedItem Then
                mSelectedItem = value
                ShowPath()
                RaiseEvent SelectionChanged(Me, New CrumbBarSelectionChangedEventArgs)
            End If
        End Set
    End Property

    Private Sub ShowPath()
        Children.Clear()
        Dim lPath As New List(Of CrumbBarItem)
        Dim oItem As CrumbBarItem = TryCast(mSelectedItem, CrumbBarItem)
        Do While oItem IsNot Nothing
            lPath.Insert(0, oItem)
            oItem = TryCast(LogicalTreeHelper.GetParent(oItem), CrumbBarItem)
        Loop
        For Each oPathItem As CrumbBarItem In lPath
            Dim cmdItem As New Button With {.Content = oPathItem.Header}
            AddHandler cmdItem.Click, Sub() SelectedItem = oPathItem
            Dim cmdChildren As New Button With {.Content = ">"}
            AddHandler cmdChildren.Click, Sub() ShowChildren(cmdChildren, oPathItem)
            Children.Add(cmdItem)
            Children.Add(cmdChildren)
        Next
    End Sub

    ''' <summary>The children are read when the list opens, so it shows what the node holds now.</summary>
    Private Sub ShowChildren(ByVal Target As UIElement, ByVal oParent As CrumbBarItem)
        Dim cmChildren As New ContextMenu With {.PlacementTarget = Target, .Placement = PlacementMode.Bottom}
        For Each oChild As CrumbBarItem In oParent.Items
            Dim miChild As New MenuItem With {.Header = oChild.Header}
            AddHandler miChild.Click, Sub() SelectedItem = oChild
            cmChildren.Items.Add(miChild)
        Next
        cmChildren.IsOpen = True
    End Sub
End Class
