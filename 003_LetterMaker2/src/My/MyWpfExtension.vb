Namespace My
    ''' <summary>
    ''' My.Application: the running WPF Application of this program.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MyWpfExtension
        Friend ReadOnly Property Application As Global.LetterMaker2.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.LetterMaker2.Application)
            End Get
        End Property
    End Module
End Namespace

Partial Class Application
    Private ReadOnly _Info As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

    ''' <summary>
    ''' The program's folder, product name and version.
    ''' </summary>
    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return _Info
        End Get
    End Property
End Class
