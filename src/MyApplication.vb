Namespace My
    ''' <summary>
    ''' My.Application as a WPF program has it: the running Application.
    ''' </summary>
    Module MyWpfExtension
        Friend ReadOnly Property Application As Global.NorsaRo.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.NorsaRo.Application)
            End Get
        End Property
    End Module
End Namespace
