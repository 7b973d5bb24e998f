' Finds an element's nearest visual-tree ancestor whose type is exactly T.
Imports System.Windows
Imports System.Windows.Media

Public Class Helper
    Friend Shared Function FindParentOf(Of T As DependencyObject)(ByVal item As DependencyObject) As T
        ' Skips the item itself; a subclass of T does not count as a match.
        Do
            item = VisualTreeHelper.GetParent(item)

        Loop While item.GetType() IsNot GetType(T)


        Return DirectCast(item, T)
    End Function
End Class
