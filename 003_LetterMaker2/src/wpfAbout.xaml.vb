Imports System.Windows
Imports DevComponents.WpfRibbon
Partial Public Class wpfAbout
    Inherits AdvWindow

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The trial line shows whole days only, because TimeSpan.Days drops the rest. For example, 3
    ''' days 20 hours left shows 3, and 1.5 days past shows -1.
    ''' </summary>
    Private Sub AdvWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        tbCompany.Text = AssemblyCompany
        tbCopyRight.Text = AssemblyCopyright
        tbTitle.Text = AssemblyTitle
        tbVersion.Text = AssemblyVersion
        ' Only a value of 11 shows the trial countdown. Every other value shows the registered
        ' text, which reads the SerialNumber from My.Application.DXF.
        If My.Application.ivv = 11 Then
            Dim ts As TimeSpan = New TimeSpan(My.Application._dTDE.Ticks - DateTime.Now.Ticks)
            tbRegistration.Text = ts.Days.ToString & " of  30 day trial"
        Else
            tbRegistration.Text = "Registered Version. Serial#(" & My.Application.DXF.SerialNumber & ")"
        End If
    End Sub

    Private Sub lblWebSite_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Process.Start hands the URL to the shell's default handler. MouseDown fires for any
        ' mouse button, not only a left click.
        System.Diagnostics.Process.Start("http://www.letters.example/superletter.html")
    End Sub

    Private Sub lblSupportEmail_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        System.Diagnostics.Process.Start("mailto:support@letters.example")
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub


    Public ReadOnly Property AssemblyTitle() As String
        Get
            ' Get all Title attributes on this assembly
            Dim attributes() As Object = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyTitleAttribute), False)
            ' If there is at least one Title attribute
            If attributes.Length > 0 Then
                ' Select the first one
                Dim titleAttribute As System.Reflection.AssemblyTitleAttribute = CType(attributes(0), System.Reflection.AssemblyTitleAttribute)
                ' If it is not an empty string, return it
                If titleAttribute.Title <> "" Then
                    Return titleAttribute.Title
                End If
            End If
            ' If there was no Title attribute, or if the Title attribute was the empty string, return the .exe name
            Return System.IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        End Get
    End Property

    Public ReadOnly Property AssemblyVersion() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' These lookups read only the first matching attribute and return an empty string when there
    ''' is none, so the text blocks never receive Nothing.
    ''' </summary>
    Public ReadOnly Property AssemblyDescription() As String
        Get
            ' Get all Description attributes on this assembly
            Dim attributes() As Object = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyDescriptionAttribute), False)
            ' If there aren't any Description attributes, return an empty string
            If attributes.Length = 0 Then
                Return ""
            End If
            ' If there is a Description attribute, return its value
            Return CType(attributes(0), System.Reflection.AssemblyDescriptionAttribute).Description
        End Get
    End Property

    Public ReadOnly Property AssemblyProduct() As String
        Get
            ' Get all Product attributes on this assembly
            Dim attributes() As Object = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)
            ' If there aren't any Product attributes, return an empty string
            If attributes.Length = 0 Then
                Return ""
            End If
            ' If there is a Product attribute, return its value
            Return CType(attributes(0), System.Reflection.AssemblyProductAttribute).Product
        End Get
    End Property

    Public ReadOnly Property AssemblyCopyright() As String
        Get
            ' Get all Copyright attributes on this assembly
            Dim attributes() As Object = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyCopyrightAttribute), False)
            ' If there aren't any Copyright attributes, return an empty string
            If attributes.Length = 0 Then
                Return ""
            End If
            ' If there is a Copyright attribute, return its value
            Return CType(attributes(0), System.Reflection.AssemblyCopyrightAttribute).Copyright
        End Get
    End Property

    Public ReadOnly Property AssemblyCompany() As String
        Get
            ' Get all Company attributes on this assembly
            Dim attributes() As Object = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyCompanyAttribute), False)
            ' If there aren't any Company attributes, return an empty string
            If attributes.Length = 0 Then
                Return ""
            End If
            ' If there is a Company attribute, return its value
            Return CType(attributes(0), System.Reflection.AssemblyCompanyAttribute).Company
        End Get
    End Property

End Class
