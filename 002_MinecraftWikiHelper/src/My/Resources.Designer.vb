Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The strongly typed resources of My/Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("MinecraftWikiHelper.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The grass block the main window shows as its icon.
        ''' </summary>
        Friend ReadOnly Property Grass() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Grass"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
