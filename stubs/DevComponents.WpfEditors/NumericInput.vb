' Stand-in for the DevComponents.WpfEditors library (not served by any package registry): the
' number boxes, written as plain WPF text boxes.
Imports System.Globalization

''' <summary>
''' A text box holding a number or nothing. Typing a number in range sets the value at once; the
''' text is brought into range when the box loses focus or Enter is pressed. Up and Down keys and
''' the mouse wheel step by Increment. ValueChanged is raised whenever the value changes, also
''' when it is set from code.
''' </summary>
Public MustInherit Class NumericInput
    Inherits TextBox

    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Direct, GetType(RoutedEventHandler), GetType(NumericInput))

    Private mValue As Double?
    Private mbSettingText As Boolean
    Protected mMinimum As Double
    Protected mMaximum As Double
    Private mIncrement As Double = 1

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

    Protected Sub New(ByVal dMinimum As Double, ByVal dMaximum As Double)
        SetRange(dMinimum, dMaximum)
    End Sub

    ''' <summary>Sets the range and brings the value into it.</summary>
    Protected Sub SetRange(ByVal dMinimum As Double, ByVal dMaximum As Double)
        mMinimum = dMinimum
        mMaximum = dMaximum
        If NumberValue.HasValue Then NumberValue = NumberValue
    End Sub

    Public Property Increment As Double
        Get
            Return mIncrement
        End Get
        Set(ByVal value As Double)
            mIncrement = value
        End Set
    End Property

    ''' <summary>True where only whole numbers are allowed.</summary>
    Protected MustOverride ReadOnly Property WholeNumbers As Boolean

    Protected Property NumberValue As Double?
        Get
            Return mValue
        End Get
        Set(ByVal value As Double?)
            If value.HasValue Then
                Dim dValue As Double = Math.Min(Math.Max(value.Value, mMinimum), mMaximum)
                If WholeNumbers Then dValue = Math.Round(dValue)
                value = dValue
            End If
            ShowValue(value)
            If Not Nullable.Equals(value, mValue) Then
                mValue = value
                RaiseEvent ValueChanged(Me, New RoutedEventArgs(ValueChangedEvent, Me))
            End If
        End Set
    End Property

    Private Sub ShowValue(ByVal value As Double?)
        mbSettingText = True
        Text = If(value.HasValue, value.Value.ToString(CultureInfo.CurrentCulture), String.Empty)
        mbSettingText = False
    End Sub

    Private Function ParseText(ByRef dValue As Double) As Boolean
        Dim eStyle As NumberStyles = If(WholeNumbers, NumberStyles.Integer, NumberStyles.Float)
        Return Double.TryParse(Text, eStyle, CultureInfo.CurrentCulture, dValue)
    End Function

    Protected Overrides Sub OnTextChanged(ByVal e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        If mbSettingText Then Return
        Dim dValue As Double
        If Text.Trim = String.Empty Then
            If mValue.HasValue Then
                mValue = Nothing
                RaiseEvent ValueChanged(Me, New RoutedEventArgs(ValueChangedEvent, Me))
            End If
        ElseIf ParseText(dValue) AndAlso dValue >= mMinimum AndAlso dValue <= mMaximum AndAlso Not Nullable.Equals(mValue, CType(dValue, Double?)) Then
            mValue = dValue
            RaiseEvent ValueChanged(Me, New RoutedEventArgs(ValueChangedEvent, Me))
        End If
    End Sub

    ''' <summary>Brings the text into range, or back to the last good value when it is no number.</summary>
    Private Sub CommitText()
        Dim dValue As Double
        If Text.Trim = String.Empty Then
            NumberValue = Nothing
        ElseIf ParseText(dValue) Then
            NumberValue = dValue
        Else
            NumberValue = mValue
        End If
    End Sub

    Private Sub StepBy(ByVal iDirection As Integer)
        CommitText()
        NumberValue = If(mValue, 0) + iDirection * mIncrement
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus(ByVal e As KeyboardFocusChangedEventArgs)
        MyBase.OnLostKeyboardFocus(e)
        CommitText()
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnPreviewKeyDown(e)
        Select Case e.Key
            Case Key.Enter
                CommitText()
            Case Key.Up
                StepBy(1)
                e.Handled = True
            Case Key.Down
                StepBy(-1)
                e.Handled = True
        End Select
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseWheelEventArgs)
        MyBase.OnMouseWheel(e)
        If IsKeyboardFocusWithin Then
            StepBy(Math.Sign(e.Delta))
            e.Handled = True
        End If
    End Sub
End Class

''' <summary>A whole-number box; Value is Nothing when the box is empty.</summary>
Public Class IntegerInput
    Inherits NumericInput

    Private mbShowSpinner As Boolean = True

    Public Sub New()
        MyBase.New(Integer.MinValue, Integer.MaxValue)
    End Sub

    Protected Overrides ReadOnly Property WholeNumbers As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property Value As Integer?
        Get
            If NumberValue.HasValue Then Return CInt(NumberValue.Value)
            Return Nothing
        End Get
        Set(ByVal value As Integer?)
            NumberValue = value
        End Set
    End Property

    Public Property MinValue As Integer
        Get
            Return CInt(mMinimum)
        End Get
        Set(ByVal value As Integer)
            SetRange(value, mMaximum)
        End Set
    End Property

    Public Property MaxValue As Integer
        Get
            Return CInt(mMaximum)
        End Get
        Set(ByVal value As Integer)
            SetRange(mMinimum, value)
        End Set
    End Property

    ''' <summary>The stand-in steps with the keys and the wheel, and draws no spinner either way.</summary>
    Public Property ShowSpinner As Boolean
        Get
            Return mbShowSpinner
        End Get
        Set(ByVal value As Boolean)
            mbShowSpinner = value
        End Set
    End Property
End Class

''' <summary>A decimal-number box; Value is Nothing when the box is empty.</summary>
Public Class DoubleInput
    Inherits NumericInput

    Private mbAllowExponentialView As Boolean

    Public Sub New()
        MyBase.New(Double.MinValue, Double.MaxValue)
    End Sub

    Protected Overrides ReadOnly Property WholeNumbers As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property Value As Double?
        Get
            Return NumberValue
        End Get
        Set(ByVal value As Double?)
            NumberValue = value
        End Set
    End Property

    Public Property Minimum As Double
        Get
            Return mMinimum
        End Get
        Set(ByVal value As Double)
            SetRange(value, mMaximum)
        End Set
    End Property

    Public Property Maximum As Double
        Get
            Return mMaximum
        End Get
        Set(ByVal value As Double)
            SetRange(mMinimum, value)
        End Set
    End Property

    ''' <summary>Numbers are always shown in the current culture's plain form.</summary>
    Public Property AllowExponentialView As Boolean
        Get
            Return mbAllowExponentialView
        End Get
        Set(ByVal value As Boolean)
            mbAllowExponentialView = value
        End Set
    End Property
End Class
