' Sorts fonts and typefaces by family name, and pairs a font family with a stretch for use as a
' list item. Both comparers order by the family's Source string in ascending order, using Visual
' Basic string operators. Any exception during a comparison is swallowed, and the pair is then
' reported as equal.
Option Explicit On
Option Strict On

Imports LetterMaker2.Tags

Public Class FontSorter
    Implements IComparer(Of FontFamily)

    ''' <summary>
    ''' Returns 1, 0 or -1. If an exception occurs (for example, a Nothing argument), iComp keeps
    ''' its default of 0, so the pair counts as equal.
    ''' </summary>
    Public Function Compare(x As FontFamily, y As FontFamily) As Integer Implements IComparer(Of FontFamily).Compare
        Dim iComp As Integer

        Try
            If (x.Source > y.Source) Then ' ...will be sorting in ascending order.
                iComp = 1
            Else
                If (x.Source = y.Source) Then
                    iComp = 0
                Else
                    iComp = -1
                End If
            End If
        Catch ex As Exception

        End Try

        Return iComp
    End Function
End Class

Public Class TypeFaceSorter
    Implements IComparer(Of Typeface)

    ''' <summary>
    ''' Compares only the family Source. Two typefaces of one family, such as bold and italic Arial,
    ''' return 0 whatever their style, weight or stretch.
    ''' </summary>
    Public Function Compare(x As Typeface, y As Typeface) As Integer Implements IComparer(Of Typeface).Compare
        Dim iComp As Integer

        Try
            If (x.FontFamily.Source > y.FontFamily.Source) Then ' ...will be sorting in ascending order.
                iComp = 1
            Else
                If (x.FontFamily.Source = y.FontFamily.Source) Then
                    iComp = 0
                Else
                    iComp = -1
                End If
            End If
        Catch ex As Exception

        End Try

        Return iComp
    End Function
End Class

''' <summary>
''' Holds a font family together with the stretch to show it in. The stretch defaults to Normal.
''' </summary>
Public Class CFontComboItem
    Private _FontFamily As FontFamily
    Private _FontStretch As FontStretch = FontStretches.Normal

    Public Property FontFamily() As FontFamily
        Get
            Return _FontFamily
        End Get
        Set(ByVal value As FontFamily)
            _FontFamily = value
        End Set
    End Property

    Public Property FontStretch() As FontStretch
        Get
            Return _FontStretch
        End Get
        Set(ByVal value As FontStretch)
            _FontStretch = value
        End Set
    End Property

    Public ReadOnly Property FontName() As String
        Get
            ' Throws if no family has been assigned.
            Return _FontFamily.Source
        End Get

    End Property

    Public Sub New(FontFamily As FontFamily, FontStretch As FontStretch)
        _FontFamily = FontFamily
        _FontStretch = FontStretch
    End Sub
End Class
