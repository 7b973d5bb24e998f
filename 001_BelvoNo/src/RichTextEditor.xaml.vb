' Wraps a RichTextBox named rtfEntry as a bindable RTF editor with a formatting toolbar. The RTF
' dependency property comes in through RTFChanged and the private SetRTF, which load the string
' into the document. Edits go back out through GetRTF, either when CommitChangesToRTFProperty is
' called or when keyboard focus leaves the control. Toolbar handlers apply font family, size,
' colours and bold to the current selection, and the font and colour controls are enabled only
' while text is selected. When SizeRTFToContainer is set, the editor's height follows the grid and
' is recomputed whenever the grid changes size.
Option Strict On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.IO
Imports System

Public Class RichTextEditor
    Inherits UserControl
    ''' <summary>
    ''' RTF holds the document as an RTF string. A change to it reloads the document, and GetRTF
    ''' produces the value that is written back.
    ''' </summary>
    Public Shared ReadOnly RTFProperty As DependencyProperty
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty
    Public Shared ReadOnly SizeRTFToContainerProperty As DependencyProperty

    Private mbForGridUse As Boolean = True
    Private mbShowPrivate As Boolean = False

    ''' <summary>
    ''' Every instance constructor sets this field, so LastCreatedEditor refers to whichever editor
    ''' was constructed most recently, across all instances.
    ''' </summary>
    Private Shared mLastCreatedEditor As RichTextEditor
    Public Shared ReadOnly Property LastCreatedEditor() As RichTextEditor
        Get
            Return mLastCreatedEditor
        End Get
    End Property

    ''' <summary>
    ''' Each registration attaches a change callback that casts the owner back to RichTextEditor and
    ''' forwards to the matching instance method.
    ''' </summary>
    Shared Sub New()
        Dim rtfChangedMetaData As New FrameworkPropertyMetadata(AddressOf RTFChanged)
        RTFProperty = DependencyProperty.Register("RTF", GetType(String), GetType(RichTextEditor), rtfChangedMetaData)

        Dim ReadOnlyChangedMetaData As New FrameworkPropertyMetadata(AddressOf ReadOnlyChanged)
        IsReadOnlyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(FrameworkElement), ReadOnlyChangedMetaData)

        Dim SizeChangedChangedMetaData As New FrameworkPropertyMetadata(AddressOf SizeRTFToContainerChanged)
        SizeRTFToContainerProperty = DependencyProperty.Register("SizeRTFToContainer", GetType(Boolean), GetType(RichTextEditor), SizeChangedChangedMetaData)

    End Sub
    ''' <summary>
    ''' InitializeComponent must run first so that rtfEntry exists before spell checking is enabled
    ''' on it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.rtfEntry.SpellCheck.IsEnabled = True
        mLastCreatedEditor = Me
    End Sub
    Public Property RTF As String
        Get
            Return CStr(GetValue(RTFProperty))
        End Get
        Set(value As String)
            SetValue(RTFProperty, value)
        End Set
    End Property


    Public Property IsReadOnly As Boolean
        Get
            Return CBool(GetValue(IsReadOnlyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
    End Property

    Public Property SizeRTFToContainer As Boolean
        Get
            Return CBool(GetValue(SizeRTFToContainerProperty))
        End Get
        Set(value As Boolean)
            SetValue(SizeRTFToContainerProperty, value)
        End Set
    End Property

    Public Property ForGridUse As Boolean
        Get
            Return mbForGridUse
        End Get
        Set(value As Boolean)
            ' Only assigning this property changes Background and Margin. The field's initial
            ' value of True does not apply them on its own.
            mbForGridUse = value
            If value Then
                Me.Background = New SolidColorBrush(Colors.AliceBlue)
                Me.Margin = New Thickness(3, 0, 14, 3)
            Else
                Me.Background = New SolidColorBrush(Colors.Transparent)
                Me.Margin = New Thickness(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This property has no field of its own: it reads and writes the visibility of tbGlobal, so
    ''' any state other than Visible reads back as False.
    ''' </summary>
    Public Property [Global] As Boolean
        Get
            Return tbGlobal.Visibility = Windows.Visibility.Visible
        End Get
        Set(value As Boolean)
            If value Then
                tbGlobal.Visibility = Windows.Visibility.Visible
            Else
                tbGlobal.Visibility = Windows.Visibility.Collapsed
            End If
        End Set
    End Property


    ''' <summary>
    ''' The callback runs only when the RTF value actually changes, so assigning the same string
    ''' again does not reload the document.
    ''' </summary>
    Public Shared Sub RTFChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim rtfcontrol As RichTextEditor = DirectCast(d, RichTextEditor)

        rtfcontrol.SetRTF()

    End Sub
    Public Shared Sub SizeRTFToContainerChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim rtfcontrol As RichTextEditor = DirectCast(d, RichTextEditor)

        rtfcontrol.SetSizeRTFToContainer()

    End Sub

    Public Shared Function RTFGet(d As DependencyObject, basevalue As Object) As Object
        Dim currentClass As RichTextEditor = DirectCast(d, RichTextEditor)

        Return currentClass.GetRTF

    End Function

    Public Shared Sub ReadOnlyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim rtfcontrol As RichTextEditor = DirectCast(d, RichTextEditor)

        rtfcontrol.SetReadOnly()

    End Sub
    ''' <summary>
    ''' Writing the property triggers RTFChanged, which loads the saved RTF back into rtfEntry. If
    ''' the text equals the current property value, nothing reloads.
    ''' </summary>
    Public Sub CommitChangesToRTFProperty()
        Me.SetValue(RTFProperty, Me.GetRTF)
    End Sub
    Public Function GetText() As String
        Dim textRange As New TextRange(rtfEntry.Document.ContentStart, rtfEntry.Document.ContentEnd)
        Return textRange.Text
    End Function
    ''' <summary>
    ''' Saves the whole document, from ContentStart to ContentEnd, as RTF into a memory stream. The
    ''' stream is rewound to position 0 so the reader starts at the beginning, and its full text is
    ''' returned.
    ''' </summary>
    Public Function GetRTF() As String

        Dim sRTF As String = Nothing
        Dim textRange As New TextRange(rtfEntry.Document.ContentStart, rtfEntry.Document.ContentEnd)

        Dim stream As New MemoryStream()
        textRange.Save(stream, DataFormats.Rtf)

        stream.Position = 0

        Dim reader As New StreamReader(stream)
        sRTF = reader.ReadToEnd()

        reader.Close()
        stream.Close()

        reader.Dispose()
        stream.Dispose()

        Return sRTF

    End Function
    ''' <summary>
    ''' Loads the given RTF straight into rtfEntry, replacing all content, without touching the RTF
    ''' property. The property keeps its old value until CommitChangesToRTFProperty or a focus loss
    ''' writes it back.
    ''' </summary>
    Public Sub SetRTF(sRTF As String)
        Dim textRange As New TextRange(rtfEntry.Document.ContentStart, rtfEntry.Document.ContentEnd)

        Dim ms As New MemoryStream()
        Dim sw As New StreamWriter(ms)
        sw.Write(sRTF)
        ' Flush and the seek together make the written text readable from the start. Without them,
        ' Load would find an empty or exhausted stream.
        sw.Flush()
        ms.Seek(0, SeekOrigin.Begin)

        textRange.Load(ms, DataFormats.Rtf)

        sw.Close()
        ms.Close()
        sw.Dispose()
        ms.Dispose()

    End Sub
    ''' <summary>
    ''' Only the document is emptied; the RTF property keeps its value until it is written back.
    ''' </summary>
    Public Sub Clear()
        Dim textRange As New TextRange(rtfEntry.Document.ContentStart, rtfEntry.Document.ContentEnd)

        textRange.ClearAllProperties()
        textRange.Text = String.Empty

    End Sub
    ''' <summary>
    ''' The space available is the main grid's height minus the edit bar's. For example, 300 minus
    ''' 40 gives 260. If SizeRTFToContainer is on and 260 exceeds MinHeight, the editor is fixed at
    ''' 248 and scrolls when needed; otherwise its height returns to automatic with a ceiling of
    ''' 260.
    ''' </summary>
    Private Sub SetSizeRTFToContainer()
        Dim dblheight As Double

        dblheight = Me.grdMain.ActualHeight - Me.tbEditBar.ActualHeight

        If SizeRTFToContainer AndAlso dblheight > rtfEntry.MinHeight Then

            rtfEntry.Height = dblheight - 12
            rtfEntry.MaxHeight = dblheight - 12
            rtfEntry.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        Else
            rtfEntry.Height = Double.NaN
            rtfEntry.MaxHeight = dblheight

        End If

    End Sub
    ''' <summary>
    ''' Read-only mode also collapses the edit bar, so the formatting commands are out of view while
    ''' the document cannot be edited.
    ''' </summary>
    Private Sub SetReadOnly()

        Dim blnReadOnly As Boolean = IsReadOnly

        rtfEntry.IsReadOnly = blnReadOnly

        If blnReadOnly Then
            tbEditBar.Visibility = Windows.Visibility.Collapsed
        Else
            tbEditBar.Visibility = Windows.Visibility.Visible
        End If

        SetRTFSize()

    End Sub
    ''' <summary>
    ''' A null or empty RTF leaves the current document untouched instead of clearing it; any other
    ''' value replaces the whole content.
    ''' </summary>
    Private Sub SetRTF()
        Dim sRtf As String = RTF
        If Not String.IsNullOrEmpty(sRtf) AndAlso Me.rtfEntry IsNot Nothing Then
            Dim ms As New MemoryStream()
            Dim sw As New StreamWriter(ms)
            sw.Write(sRtf)
            sw.Flush()
            ms.Seek(0, SeekOrigin.Begin)
            Dim textRange As New TextRange(rtfEntry.Document.ContentStart, rtfEntry.Document.ContentEnd)
            textRange.Load(ms, DataFormats.Rtf)
        End If
    End Sub
    Private Sub SetToolBarVisibility(bKeyBoardFocused As Boolean)

    End Sub
    Private Sub SetRTFSize()

    End Sub
    ''' <summary>
    ''' The argument is whether the selection is non-empty, so the font and colour pickers are
    ''' usable only while text is selected.
    ''' </summary>
    Private Sub SetSelectionControls(bEnable As Boolean)
        Me.cmbFontSize.IsEnabled = bEnable
        Me.cmbFontType.IsEnabled = bEnable

        Me.ctlForeColorPick.IsEnabled = bEnable
        Me.ctlBackColorPick.IsEnabled = bEnable

    End Sub

    Private Sub cmbFontType_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Falls back to Arial when the combo yields no font family, so a family is always applied.
        Dim fnt As FontFamily = cmbFontType.GetFontFamily

        If fnt Is Nothing Then fnt = New FontFamily("Arial")

        rtfEntry.Selection.ApplyPropertyValue(TextElement.FontFamilyProperty, fnt)

    End Sub
    Private Sub cmbFontSize_FontSizeChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Non-numeric text, such as a partly typed entry, is ignored. For example, "12" is applied
        ' to the selection as a size of 12.0.
        If IsNumeric(cmbFontSize.Text) AndAlso rtfEntry IsNot Nothing Then
            Dim fSize As Double = CDbl(cmbFontSize.Text)
            rtfEntry.Selection.ApplyPropertyValue(TextElement.FontSizeProperty, fSize)

        End If
    End Sub
    Private Sub ctlForeColorPick_ColorClicked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim br As New SolidColorBrush(ctlForeColorPick.SelectedColor)
        rtfEntry.Selection.ApplyPropertyValue(TextElement.ForegroundProperty, br)
    End Sub
    Private Sub ctlBackColorPick_ColorClicked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' GetPropertyValue returns UnsetValue when the selection mixes different backgrounds, and
        ' in that case no colour is applied.
        Dim oval = rtfEntry.Selection.GetPropertyValue(TextElement.BackgroundProperty)

        If oval Is DependencyProperty.UnsetValue Then
            Dim oRange As New TextRange(rtfEntry.Selection.Start, rtfEntry.Selection.Start)
            ' Text with no background gives Nothing, shown as an empty message.
            MessageBox.Show(Convert.ToString(oRange.GetPropertyValue(TextElement.BackgroundProperty)))

        Else

            Dim br As New SolidColorBrush(ctlBackColorPick.SelectedColor)
            rtfEntry.Selection.ApplyPropertyValue(TextElement.BackgroundProperty, br)
        End If

    End Sub

    Private Sub cmdBold_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' A selection with mixed weights yields UnsetValue and is left unchanged. A uniform weight
        ' toggles: Bold becomes Normal, and any other weight becomes Bold.
        Dim oval = rtfEntry.Selection.GetPropertyValue(TextElement.FontWeightProperty)

        If oval Is DependencyProperty.UnsetValue Then
            Dim oRange As New TextRange(rtfEntry.Selection.Start, rtfEntry.Selection.Start)
            MessageBox.Show(oRange.GetPropertyValue(TextElement.FontWeightProperty).ToString)
        Else
            Dim fwWeight As FontWeight = DirectCast(oval, FontWeight)

            If fwWeight = FontWeights.Bold Then
                fwWeight = FontWeights.Normal
            Else
                fwWeight = FontWeights.Bold
            End If


            rtfEntry.Selection.ApplyPropertyValue(TextElement.FontWeightProperty, fwWeight)

        End If

    End Sub

    Private Sub RichTextEditor_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        SetRTFSize()

    End Sub

    Private Sub rtfEntry_SelectionChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Keeps the formatting controls in step with whether any text is selected.
        Me.SetSelectionControls(Not rtfEntry.Selection.IsEmpty)

    End Sub

    Private Sub UserControl_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' LostFocus bubbles up from child elements. The document is written back to RTF only once
        ' focus has left the editor, because writing a changed RTF reloads the document and drops
        ' the selection that the toolbar works on.
        If Not Me.IsKeyboardFocusWithin Then RTF = GetRTF()
    End Sub

    ''' <summary>
    ''' Resizing the inner grid re-runs the container sizing, so the editor's height tracks the
    ''' space left after the edit bar.
    ''' </summary>
    Private Sub grdRTF_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs)
        SetSizeRTFToContainer()
    End Sub
End Class
