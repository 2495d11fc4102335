Namespace My.Resources
    ''' <summary>
    ''' The strings of Resources.resx, read for the current UI culture.
    ''' </summary>
    <HideModuleName>
    Friend Module Resources
        ''' <summary>
        ''' One manager, made when the module is first used, serves every property below; it reads
        ''' the table named BelteVia.Resources embedded in the assembly that holds the Application
        ''' type, so that name must match the compiled resource.
        ''' </summary>
        Private ReadOnly Manager As New Global.System.Resources.ResourceManager("BelteVia.Resources", GetType(Global.BelteVia.Application).Assembly)

        ''' <summary>
        ''' Each property asks the manager for the key of its own name, so renaming a key in
        ''' Resources.resx means changing the string here too.
        ''' </summary>
        Friend ReadOnly Property DefaultText As String
            Get
                Return Manager.GetString("DefaultText")
            End Get
        End Property

        ''' <summary>
        ''' BtConvert_Click shows this when the chosen worker is still busy, while MsgErrorGeneral
        ''' serves for an error, a cancel and a False result alike.
        ''' </summary>
        Friend ReadOnly Property MsgErrorBgwBusy As String
            Get
                Return Manager.GetString("MsgErrorBgwBusy")
            End Get
        End Property

        Friend ReadOnly Property MsgTitleError As String
            Get
                Return Manager.GetString("MsgTitleError")
            End Get
        End Property

        Friend ReadOnly Property MsgErrorGeneral As String
            Get
                Return Manager.GetString("MsgErrorGeneral")
            End Get
        End Property

        Friend ReadOnly Property MsgCompleted As String
            Get
                Return Manager.GetString("MsgCompleted")
            End Get
        End Property

        Friend ReadOnly Property MsgTitleCompleted As String
            Get
                Return Manager.GetString("MsgTitleCompleted")
            End Get
        End Property
    End Module
End Namespace
