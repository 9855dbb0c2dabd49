Partial Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    <DebuggerHidden>
    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        Get
            ' Builds a new AssemblyInfo on each access, describing the assembly that holds this
            ' code.
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
