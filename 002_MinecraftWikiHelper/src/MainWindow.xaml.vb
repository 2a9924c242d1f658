' Runs the main window of a WPF app built on MahApps Metro, which connects to the Chinese
' Minecraft Wiki through a WikiHelper WikiSite and answers the window's routed commands. On
' Loaded, the window sets its icon and awaits Connect. Connect either fills AppSite and RcInstance
' or records the error in ExceptionInfo, and in both cases it clears IsLoading. After that, a
' DispatcherTimer is stored under "rc-timer" in the application properties, where the interval
' slider and the on/off switch find it. The account, logout and navigation commands work on the
' connected site field mwSite and on AppFrame.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports WikiHelper

Public Class MainWindow
    ''' <summary>
    ''' 获取或设置窗口是否处于加载状态。
    ''' </summary>
    Public Shared ReadOnly IsLoadingProperty As DependencyProperty = DependencyProperty.Register("IsLoading", GetType(Boolean), GetType(MainWindow), New PropertyMetadata(True))

    ''' <summary>
    ''' Starts as True from the property metadata and is only set to False in Connect's Finally
    ''' block.
    ''' </summary>
    Public Property IsLoading As Boolean
        Get
            Return GetValue(IsLoadingProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsLoadingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' 获取或设置内部异常信息。
    ''' </summary>
    Public Shared ReadOnly ExceptionInfoProperty As DependencyProperty = DependencyProperty.Register("ExceptionInfo", GetType(String), GetType(MainWindow), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Holds the message of the last failed connection; Reconnect reads it to decide whether it can
    ''' run.
    ''' </summary>
    Public Property ExceptionInfo As String
        Get
            Return GetValue(ExceptionInfoProperty)
        End Get
        Set(value As String)
            SetValue(ExceptionInfoProperty, value)
        End Set
    End Property

#Region "全局命令"

    Private Sub Reconnect_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Reconnect is enabled only when a connection attempt has left a non-blank message.
        e.CanExecute = Not String.IsNullOrWhiteSpace(ExceptionInfo)
    End Sub

    Private Sub Account_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

#End Region

    ''' <summary>
    ''' The key stays private, so only this class can set RcInstance, by calling SetValue with the
    ''' key; other code sees only the public RcInstanceProperty.
    ''' </summary>
    Private Shared ReadOnly RcInstancePropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("RcInstance", GetType(ListProviders.RecentChangesListProvider), GetType(MainWindow), New PropertyMetadata(Nothing))
    Public Shared ReadOnly RcInstanceProperty As DependencyProperty = RcInstancePropertyKey.DependencyProperty

    Public ReadOnly Property RcInstance As ListProviders.RecentChangesListProvider
        Get
            Return GetValue(RcInstanceProperty)
        End Get
    End Property

    ''' <summary>
    ''' The slider value is read as seconds, so a value of 45 gives a 45-second interval. Until
    ''' MainWindow_Loaded stores the timer, the lookup yields Nothing and the change is ignored.
    ''' </summary>
    Private Sub RcIntervalSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        Dim rcTimer As Threading.DispatcherTimer = My.Application.Properties("rc-timer")
        If rcTimer IsNot Nothing Then
            rcTimer.Interval = TimeSpan.FromSeconds(e.NewValue)
        End If
    End Sub

    Private Sub RcIntervalSwitch_IsCheckedChanged(sender As Object, e As EventArgs)
        Dim rcTimer As Threading.DispatcherTimer = My.Application.Properties("rc-timer")
        If rcTimer IsNot Nothing Then
            rcTimer.IsEnabled = RcIntervalSwitch.IsChecked
        End If
    End Sub

    ''' <summary>
    ''' Used to release the GDI bitmap handle that Bitmap.GetHbitmap creates.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32.dll" (hObject As IntPtr) As Boolean

    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' GetHbitmap creates a new GDI bitmap, and the caller has to free its handle.
        Dim grassHandle = My.Resources.Grass.GetHbitmap
        Dim grassImage = Imaging.CreateBitmapSourceFromHBitmap(grassHandle, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
        ' The image holds its own copy, so the GDI bitmap is freed at once.
        DeleteObject(grassHandle)
        Icon = grassImage
        ' Connect catches its own errors, so the timer below is made whether or not the connection
        ' succeeded.
        Await Connect()
        ' A new DispatcherTimer starts disabled, so it only runs once RcIntervalSwitch turns it
        ' on; 30 seconds is the interval until the slider changes it.
        Dim rcTimer As New Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(30)}
        My.Application.Properties("rc-timer") = rcTimer
    End Sub

    Private Shared ReadOnly AppSitePropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("AppSite", GetType(WikiSite), GetType(MainWindow), New PropertyMetadata(Nothing))
    Public Shared ReadOnly AppSiteProperty As DependencyProperty = AppSitePropertyKey.DependencyProperty

    Public ReadOnly Property AppSite As WikiSite
        Get
            Return GetValue(AppSiteProperty)
        End Get
    End Property

    ''' <summary>
    ''' Shared by MainWindow_Loaded and Reconnect_Executed, so it can run more than once.
    ''' </summary>
    Private Async Function Connect() As Task
        My.Log.WriteEntry("正在连接中文 Minecraft Wiki...")
        Try
            ' If CreateAsync throws, none of the following lines run, so AppSite and RcInstance
            ' keep whatever values they had before.
            mwSite = Await WikiSite.CreateAsync(mwClient, New Uri("https://minecraft-zh.gamepedia.com/api.php?"))
            My.Log.WriteEntry("连接成功。")
            SetValue(AppSitePropertyKey, mwSite)
            ' The same provider object goes under the "rc" application property and into
            ' RcInstance.
            My.Application.Properties("rc") = New ListProviders.RecentChangesListProvider(mwSite)
            SetValue(RcInstancePropertyKey, My.Application.Properties("rc"))
        Catch ex As Exception
            ExceptionInfo = ex.Message
            My.Log.WriteEntry("连接失败，" & ex.Message, TraceEventType.Error)
        Finally
            ' Runs after success and after failure alike, so the loading state always ends.
            IsLoading = False
        End Try
    End Function

    Private Sub Logout_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub GoBack_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If AppFrame IsNot Nothing Then
            ' Going back is blocked on the main page, in either form of its URI, even when history
            ' exists. If AppFrame is Nothing, CanExecute stays False.
            e.CanExecute = AppFrame.NavigationService.CanGoBack AndAlso AppFrame.CurrentSource <> New Uri("MainPage.xaml", UriKind.Relative) AndAlso AppFrame.CurrentSource <> New Uri("MinecraftWikiHelper;component/MainPage.xaml", UriKind.Relative)
        End If
    End Sub
    ''' <summary>
    ''' Relies on GoBack_CanExecute, which confirmed that AppFrame exists and has back history.
    ''' </summary>
    Private Sub GoBack_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        AppFrame.NavigationService.GoBack()
    End Sub

    ''' <summary>
    ''' Disabled while the frame already shows the main page, in either form of its relative URI. If
    ''' AppFrame is Nothing, the command stays disabled.
    ''' </summary>
    Private Sub ToHomePage_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If AppFrame IsNot Nothing Then
            e.CanExecute = AppFrame.CurrentSource <> New Uri("MainPage.xaml", UriKind.Relative) AndAlso AppFrame.CurrentSource <> New Uri("MinecraftWikiHelper;component/MainPage.xaml", UriKind.Relative)
        End If
    End Sub
    Private Sub ToHomePage_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        AppFrame.Navigate(New Uri("MainPage.xaml", UriKind.Relative))
    End Sub

    Private Async Sub Reconnect_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Await Connect()
    End Sub

    Private Async Sub Account_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Does nothing until a connection has produced an initialized site.
        If mwSite IsNot Nothing AndAlso mwSite.IsInitalized Then
            If mwSite.CurrentUserInfo.IsAnonymous Then
                Dim loginOptions As New LoginDialogSettings With {
                    .AffirmativeButtonText = "登录",
                    .NegativeButtonText = "取消",
                    .UsernameWatermark = "机器人用户名",
                    .PasswordWatermark = "机器人密码",
                    .DefaultButtonFocus = MessageDialogResult.Affirmative,
                    .NegativeButtonVisibility = Visibility.Visible
                }
                Dim loginDialog As LoginDialogData
                My.Log.WriteEntry("正在登录...")
                loginDialog = Await DialogManager.ShowLoginAsync(Me, "登录", "要使用帐户功能，请登录。", loginOptions)

                ' ShowLoginAsync returns Nothing when the dialog is cancelled, so the empty branch
                ' means cancelling does nothing.
                If loginDialog Is Nothing Then
                Else
                    Try
                        Await mwSite.LoginAsync(loginDialog.Username, loginDialog.Password)
                        My.Log.WriteEntry("登录成功。用户名称：" & mwSite.CurrentUserInfo.Name)
                    Catch ex As Exception
                        My.Log.WriteEntry("登录失败，" & ex.Message, TraceEventType.Error)
                        ' ShowMsgAsync is an Async Sub, so the error dialog is started without
                        ' being awaited.
                        ShowMsgAsync("登录失败", ex.Message)
                    End Try

                End If
            Else
                ' Closing the popup and then opening it makes it open again even if it was already
                ' open.
                CurrentUserInfoPopup.IsOpen = False
                CurrentUserInfoPopup.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a message dialog with a single OK button. Because it is an Async Sub, callers cannot
    ''' await it.
    ''' </summary>
    Private Async Sub ShowMsgAsync(title As String, message As String)
        Await DialogManager.ShowMessageAsync(Me, title, message, MessageDialogStyle.Affirmative, New MetroDialogSettings() With {.AffirmativeButtonText = "确定"})
    End Sub

    Private Async Sub Logout_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            My.Log.WriteEntry("正在退出登录...")
            ' The user info popup is closed before the logout request is awaited.
            CurrentUserInfoPopup.IsOpen = False
            Await mwSite.LogOutAsync
            My.Log.WriteEntry("已退出登录。")
        Catch ex As Exception
            ShowMsgAsync("退出登录时遇到错误", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the extra data passed to Navigate onto the new page's Tag so the page can read it.
    ''' </summary>
    Private Sub AppFrame_Navigated(sender As Object, e As Navigation.NavigationEventArgs) Handles AppFrame.Navigated
        If e.ExtraData IsNot Nothing Then
            ' DirectCast requires the navigated content to be a Page whenever extra data is
            ' supplied.
            DirectCast(e.Content, Page).Tag = e.ExtraData
        End If
    End Sub

End Class
