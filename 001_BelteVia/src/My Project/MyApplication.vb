Namespace My
    ''' <summary>
    ''' My.Application for WPF: the running Application, whose Info property stands in
    ''' Application.xaml.vb.
    ''' </summary>
    <HideModuleName>
    Friend Module MyApplication
        Friend ReadOnly Property Application As Global.BelteVia.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.BelteVia.Application)
            End Get
        End Property
    End Module
End Namespace
