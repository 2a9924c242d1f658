Imports System.Windows.Input

''' <summary>
''' The routed commands of the app's pages. Each page binds them to its handlers in its
''' CommandBindings.
''' </summary>
Public NotInheritable Class AppCommands
    ''' <summary>
    ''' Each command gets its display text, its name and its owner type; all of them are created
    ''' once as shared properties, so every page binds the same instances.
    ''' </summary>
    Public Shared ReadOnly Property OpenRcPage As New RoutedUICommand("最近更改", NameOf(OpenRcPage), GetType(AppCommands))
    Public Shared ReadOnly Property ShowRcOption As New RoutedUICommand("选项", NameOf(ShowRcOption), GetType(AppCommands))
    Public Shared ReadOnly Property ReloadRcPage As New RoutedUICommand("刷新", NameOf(ReloadRcPage), GetType(AppCommands))
    Public Shared ReadOnly Property RcEntryTarget As New RoutedUICommand("打开日志目标", NameOf(RcEntryTarget), GetType(AppCommands))
    Public Shared ReadOnly Property RcTarget As New RoutedUICommand("打开页面", NameOf(RcTarget), GetType(AppCommands))
    Public Shared ReadOnly Property ViewDiff As New RoutedUICommand("差异", NameOf(ViewDiff), GetType(AppCommands))
    ''' <summary>
    ''' This is the last command; a page handles only the commands it lists in its CommandBindings,
    ''' and a command with no binding there stays disabled on that page.
    ''' </summary>
    Public Shared ReadOnly Property UploadPatrol As New RoutedUICommand("巡查上传", NameOf(UploadPatrol), GetType(AppCommands))
End Class
