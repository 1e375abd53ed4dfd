Namespace My
    ''' <summary>My.Application: with MyType Custom the compiler makes none.</summary>
    <HideModuleName>
    Friend Module MyApplicationModule
        Friend ReadOnly Property Application As Global.GaldeLio.AudioMonitor6.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.AudioMonitor6.Application)
            End Get
        End Property
    End Module
End Namespace

Partial Class Application
    ''' <summary>The title, product, versions and the like of this assembly.</summary>
    Public ReadOnly Property Info As New ApplicationServices.AssemblyInfo(GetType(Application).Assembly)
End Class
