' Ribbon window that hosts the image-pack management control, hooking it to the main ribbon on
' load and shutting it down on close. Closing cancels the control's work, polls until it is no
' longer busy or two minutes pass, then disposes it. With a debugger attached, extra controls
' appear. These include an export button that writes each displayed image to a PNG file in a
' chosen folder.
Imports DevComponents.WpfRibbon
Imports System.Windows.Media
Partial Public Class wpfManageImagePacks
    Inherits RibbonWindow

#Region "Initialization"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Debugger.IsAttached Then
            Me.chkRALRAREXImagepack.Visibility = Windows.Visibility.Visible
            Me.cmdExportImages.Visibility = Windows.Visibility.Visible
        End If

    End Sub

#End Region

    Private Sub RibbonWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ctlManageImagePacks1.SetMainRibbonHandler()
    End Sub

    Private Sub RibbonWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ctlManageImagePacks1.CancelAnyWork()

        Dim ldtStart = Now()

        'wait until it is finished
        While ctlManageImagePacks1.IsBusy
            'Now watch for timeout:
            Dim ldtEnd As Date = Now()
            Dim datSpan As TimeSpan = New TimeSpan(ldtEnd.Ticks - ldtStart.Ticks)
            ' The wait is capped at two minutes; after that the control is disposed even if it
            ' still reports busy.
            If datSpan.TotalMinutes > 2 Then
                Exit While
            End If
            ' The sleep runs on the UI thread, so the window does not respond while this loop
            ' waits.
            System.Threading.Thread.Sleep(100)
        End While
        ctlManageImagePacks1.Dispose()

    End Sub

    Private Sub cmdExportImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim fdlgExportLocation As New System.Windows.Forms.FolderBrowserDialog

        If fdlgExportLocation.ShowDialog = Windows.Forms.DialogResult.OK Then

            For Each ci As ctlImage In Me.ctlManageImagePacks1.wpImages.Children

                Dim encoder As Imaging.PngBitmapEncoder = New Imaging.PngBitmapEncoder

                encoder.Frames.Add(Imaging.BitmapFrame.Create(ci.SLMImage.Image))

                ' The file is named after the image's Name plus .png, and File.Create overwrites
                ' any existing file of that name.
                Dim fs As System.IO.FileStream = System.IO.File.Create(fdlgExportLocation.SelectedPath & "\" & ci.SLMImage.Name & ".png")

                encoder.Save(fs)

                fs.Close()
                fs.Dispose()

            Next

        End If

    End Sub

End Class
