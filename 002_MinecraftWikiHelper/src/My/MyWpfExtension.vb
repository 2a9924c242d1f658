Namespace My
    ''' <summary>
    ''' The My members of this WPF app (MyType Custom): My.Application is the app's own Application
    ''' class, My.Computer gives the file system, and My.Log is one log for the whole app.
    ''' </summary>
    <HideModuleName()>
    Module MyWpfExtension
        Private ReadOnly computerObject As New Global.Microsoft.VisualBasic.Devices.ServerComputer
        Private ReadOnly logObject As New Global.Microsoft.VisualBasic.Logging.Log

        Friend ReadOnly Property Application As Global.MinecraftWikiHelper.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.MinecraftWikiHelper.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.ServerComputer
            Get
                Return computerObject
            End Get
        End Property

        Friend ReadOnly Property Log As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return logObject
            End Get
        End Property
    End Module
End Namespace
