Imports System.Windows.Controls
Imports System.Windows.Input

Public Class RALRAREXComboBox
    Inherits ComboBox

    Private mbLimitToList As Boolean = True

    Property LimitToList() As Boolean
        Get
            Return mbLimitToList
        End Get
        Set(value As Boolean)
            mbLimitToList = value
        End Set
    End Property

    Protected Overrides Sub OnPreviewTextInput(ByVal e As TextCompositionEventArgs)
        MyBase.OnPreviewTextInput(e)

        Dim displayText As String
        Dim matchFound As Boolean

        If mbLimitToList Then
            ' Exact type test; TextBox subclasses are not filtered.
            If e.OriginalSource.GetType() Is GetType(TextBox) Then
                Dim tb As TextBox = CType(e.OriginalSource, TextBox)
                Dim removeAfter As Integer

                ' With Text "abcd", SelectionStart 1, SelectionLength 2: removeAfter is 1,
                ' giving "a" & e.Text & "d", so typing replaces the selection. An empty box
                ' gives e.Text alone, so the first keystroke is checked like every later one.
                removeAfter = Text.Length - tb.SelectionLength - tb.SelectionStart
                displayText = Microsoft.VisualBasic.Left(Text, tb.SelectionStart) &
                              e.Text &
                              Microsoft.VisualBasic.Right(Text, removeAfter)

                matchFound = False
                For Each item As Object In Items
                    Dim sItem As String = item.ToString()
                    ' Substring match, not prefix.
                    If sItem.ToUpper().Contains(displayText.ToUpper()) Then
                        matchFound = True
                        Exit For
                    End If
                Next

                If Not matchFound Then
                    e.Handled = True
                End If
            End If
        End If
    End Sub

End Class
