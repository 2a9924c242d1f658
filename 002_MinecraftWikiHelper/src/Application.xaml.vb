' Handles the application's lifetime: startup sets up rolling log files, reads command-line
' switches, restores saved wiki cookies into a new shared client and fetches local IP information.
' Exit writes the cookies back or deletes the saved file, then disposes the client. Exceptions
' that reach the dispatcher are logged and shown either as a message box followed by shutdown, or
' as a dialog on the main window. Unobserved task exceptions are only logged, through a handler
' registered at startup and removed at exit.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports MahApps.Metro.Controls.Dialogs
Imports System.Threading.Tasks
Imports System.Net
Imports Newtonsoft.Json
Imports WikiHelper

Public Class Application

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        Dim jsonData As String
        ' Cookies are saved for a logged-in user, and saved again as loaded when the wiki was never
        ' reached; an anonymous session deletes any saved file so the next start cannot restore an
        ' old login.
        If mwSite Is Nothing OrElse mwSite.CurrentUserInfo.IsAnonymous = False Then
            '序列化Cookies
            jsonData = JsonConvert.SerializeObject(mwClient.Cookies.GetCookies(New Uri("https://minecraft-zh.gamepedia.com")))
            ' This runs before the client is disposed below, because it reads the client's cookie
            ' container.
            My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "UserData.json"), jsonData, False)
        Else
            If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "UserData.json")) = True Then
                IO.File.Delete(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "UserData.json"))
            End If
        End If
        mwClient.Dispose()
        My.Log.WriteEntry("中文 Minecraft Wiki 辅助程序已结束。")
        ' Removes the handler registered during startup.
        RemoveHandler TaskScheduler.UnobservedTaskException, AddressOf Me.Application_UnobservedTaskException
    End Sub

    ''' <summary>
    ''' Before the main window exists, no dialog can be shown, so the client is disposed, a message
    ''' box is shown and shutdown is queued; otherwise the error goes to a dialog and the program
    ''' keeps running.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        My.Log.WriteEntry(e.Exception.ToString(), TraceEventType.Verbose)
        If AppMainWindow Is Nothing Then
            mwClient.Dispose()
            MessageBox.Show("程序捕获到一个无法处理的重大错误：" & vbCrLf & e.Exception.Message & vbCrLf & "点击确认后程序将会关闭。", "错误", MessageBoxButton.OK, MessageBoxImage.Error)
            e.Handled = True
            e.Dispatcher.BeginInvokeShutdown(System.Windows.Threading.DispatcherPriority.Normal)
        Else
            ShowErrMsg(e.Exception.Message)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' 处理 Task 中出现的异常。
    ''' </summary>
    Private Sub Application_UnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        ' Marking the exception as observed means it is only logged and not raised again by the
        ' task system.
        e.SetObserved()
        My.Log.WriteEntry(e.Exception.ToString, TraceEventType.Verbose)
    End Sub

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHiddenAttribute()>
        Get
            ' Each read builds a fresh AssemblyInfo for the executing assembly.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

    ''' <summary>
    ''' 程序开始时的必要操作
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        '程序日志
        Dim newListener As New Essential.Diagnostics.RollingFileTraceListener("{DateTime:yyyy-MM-dd}.log") With {.Template = "[{LocalDateTime:yyyy-MM-dd HH:mm:ss}][{EventType}] {Message}"}
        ' Clearing first sends log entries only to the rolling file.
        My.Log.TraceSource.Listeners.Clear()
        My.Log.TraceSource.Listeners.Add(newListener)
        '清理多余的日志文件
        Dim folder As New IO.DirectoryInfo(My.Application.Info.DirectoryPath)
        Dim files As IEnumerable(Of IO.FileInfo) = folder.EnumerateFiles("*.log")
        ' With ten or more log files, every one is deleted, not just the oldest; with nine, none
        ' are.
        If files.Count >= 10 Then
            Parallel.ForEach(files, Sub(info As IO.FileInfo)
                                        info.Delete()
                                    End Sub)
        End If
        'Deal with the parameters
        If e.Args.Contains("-usechrome") = True Then
            ' Shared flag that other code reads when opening external links.
            UseChromeBrowser = True
            My.Log.WriteEntry("检测到usechrome命令行选项，现在程序会默认使用 Chrome Browser 打开外部链接。")
        End If
        '写入开始日志
        My.Log.WriteEntry("中文 Minecraft Wiki 辅助程序已启动。")
        Dim cookies As CookieCollection = Nothing
        'Load cookies
        Dim jsonfile As String = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "UserData.json")
        If My.Computer.FileSystem.FileExists(jsonfile) = True Then
            ' The exit handler serialized a cookie collection, which is read back here as a list
            ' and copied into a CookieCollection.
            Dim cookiesCol As ObjectModel.ReadOnlyCollection(Of Cookie) = JsonConvert.DeserializeObject(Of ObjectModel.ReadOnlyCollection(Of Cookie))(My.Computer.FileSystem.ReadAllText(jsonfile))
            cookies = New CookieCollection
            For Each savedCookie As Cookie In cookiesCol
                cookies.Add(savedCookie)
            Next
        End If
        ' The client is created even when no cookie file exists; it then starts with no saved
        ' cookies.
        mwClient = New WikiClient()
        '写入Cookies
        If cookies IsNot Nothing Then
            mwClient.Cookies.Add(cookies)
        End If
        '设置Task处理函数
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf Me.Application_UnobservedTaskException
        '获取本机Ip信息
        My.Log.WriteEntry("正在获取本机IP信息...")
        ' Startup is an Async Sub, so the handler returns here and the window can appear before
        ' CurrentIpInfo is set.
        Dim ipInfoTask As Task(Of IpInfo) = GetIpInfo("")
        CurrentIpInfo = Await ipInfoTask
        My.Log.WriteEntry("获取完成。")
    End Sub

    ''' <summary>
    ''' 在窗口上弹出一个对话框根据错误信息显示错误。
    ''' </summary>
    ''' <param name="msg">错误信息。</param>
    Private Async Sub ShowErrMsg(msg As String)
        Try
            ' The dialog is attached to the main window, so this path is only taken once that
            ' window exists.
            Await DialogManager.ShowMessageAsync(AppMainWindow, "错误", msg)
        Catch ex As InvalidOperationException
            ' Catching this exception is a dirty but good way to handle the InvalidOperationException
            ' that an async dialog task invoked at the wrong time can throw here.
        End Try
    End Sub

End Class
