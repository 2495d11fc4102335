''' <summary>
''' Exposes the running assembly's metadata by building a new AssemblyInfo on every read of Info;
''' the debugger does not step into the getter.
''' </summary>
Class Application
    <DebuggerHidden>
    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class
