' Progress window whose properties pass straight through to a progress bar and a text block; the
' bar's range is set at construction. Callers push text and value together through UpdateProgress
' and poll CancelRequested. The Cancel button only raises that flag, so stopping the work is up to
' whoever reads it.
Imports DevComponents.WpfDock
Imports System.Windows.Media
Imports DevComponents.WpfRibbon

Partial Public Class wpfProgress
    Inherits DevComponents.WpfRibbon.AdvWindow

    ''' <summary>
    ''' Once set by Cancel, this stays True; nothing in this class clears it.
    ''' </summary>
    Private _bCancelRequested As Boolean = False

#Region "Initialization"
    Public Sub New(ByVal dMin As Double, ByVal dMax As Double)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Min = dMin
        Me.Max = dMax

    End Sub

#End Region

#Region "Properties"

    Public Property ProgressText() As String

        Get
            Return Me.tbProgess.Text
        End Get
        Set(ByVal value As String)
            ' Setting text also resets its colour to black, undoing any other foreground applied
            ' earlier.
            Me.tbProgess.Foreground = Brushes.Black
            Me.tbProgess.Text = value
        End Set
    End Property

    Public Property Value() As Double
        Get
            Return Me.pbProgress.Value
        End Get
        Set(ByVal value As Double)
            Me.pbProgress.Value = value
        End Set
    End Property

    Public Property Min() As Double
        Get
            Return Me.pbProgress.Minimum
        End Get
        Set(ByVal value As Double)
            Me.pbProgress.Minimum = value
        End Set
    End Property

    Public Property Max() As Double
        Get
            Return Me.pbProgress.Maximum
        End Get
        Set(ByVal value As Double)
            Me.pbProgress.Maximum = value
        End Set
    End Property

    Public ReadOnly Property CancelRequested() As Boolean
        Get
            Return _bCancelRequested
        End Get
    End Property
#End Region


#Region "Methods"
    Public Sub UpdateProgress(ByVal sText As String, ByVal dValue As Double)
        Me.ProgressText = sText
        Me.Value = dValue
        ' Forces an immediate layout pass so the new text and value are measured and arranged
        ' right away.
        Me.UpdateLayout()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _bCancelRequested = True
    End Sub

#End Region

End Class
