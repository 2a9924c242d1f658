' Shows the wiki diff for one RecentChangeEntry that arrives through Tag, and offers undo, edit
' and patrol actions on it. On Loaded the Tag is copied into the RcEntry dependency property. Its
' change callback starts an IP location lookup for anonymous edits, and then CompareViaRc fetches
' the diff text into ShowDiff, putting any error message in ExceptionInfo. Undo and Edit ask for
' confirmation before opening a browser, while Patrol calls mwSite.PatrolAsync. The compare and
' patrol paths each create revSource and dispose it in Finally, and Unloaded disposes it unless
' sourceDisposed is set.
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports WikiHelper.ListProviders
Imports MinecraftWikiHelper.Module1
Imports WikiHelper

Public Class DiffViewPage
    ''' <summary>
    ''' Registering the change callback means every assignment to RcEntry, not only the one in
    ''' Loaded, starts the IP lookup.
    ''' </summary>
    Public Shared ReadOnly RcEntryProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(RcEntry), GetType(RecentChangeEntry), GetType(DiffViewPage), New PropertyMetadata(Nothing, AddressOf RcEntry_ValueChanged))

    ''' <summary>
    ''' Stays Nothing until the Tag check or the comparison fails, and then holds the message to
    ''' show.
    ''' </summary>
    Public Shared ReadOnly ExceptionInfoProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ExceptionInfo), GetType(String), GetType(DiffViewPage),
            New PropertyMetadata(Nothing))
    Public Shared ReadOnly IpLocationProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IpLocation), GetType(String), GetType(DiffViewPage),
            New PropertyMetadata(Nothing))
    ''' <summary>
    ''' True only while a patrol request is awaited, and Patrol_CanExecute reads it to disable the
    ''' command.
    ''' </summary>
    Public Shared ReadOnly IsPatrolWorkingProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IsPatrolWorking), GetType(Boolean), GetType(DiffViewPage),
            New PropertyMetadata(False))

    Public Property RcEntry As RecentChangeEntry
        Get
            Return GetValue(RcEntryProperty)
        End Get
        Set(value As RecentChangeEntry)
            SetValue(RcEntryProperty, value)
        End Set
    End Property

    Public Property ExceptionInfo As String
        Get
            Return GetValue(ExceptionInfoProperty)
        End Get
        Set(value As String)
            SetValue(ExceptionInfoProperty, value)
        End Set
    End Property

    Public Property IpLocation As String
        Get
            Return GetValue(IpLocationProperty)
        End Get
        Set(value As String)
            SetValue(IpLocationProperty, value)
        End Set
    End Property

    Public Property IsPatrolWorking As Boolean
        Get
            Return GetValue(IsPatrolWorkingProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsPatrolWorkingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Replaced by each compare or patrol run, and each run disposes it in its Finally, so after
    ''' either finishes it refers to a disposed source.
    ''' </summary>
    Dim revSource As CancellationTokenSource
    ''' <summary>
    ''' Set before the patrol request is awaited and never reset, so patrol runs at most once per
    ''' page even when the request fails.
    ''' </summary>
    Dim patrolled As Boolean
    ''' <summary>
    ''' Set only at the end of Patrol_Executed, and Unloaded skips disposing when it is True.
    ''' </summary>
    Dim sourceDisposed As Boolean

    ''' <summary>
    ''' CompareViaRc assigns revSource just before reading this, so in that path it returns a live
    ''' token, not the logged None fallback.
    ''' </summary>
    Private ReadOnly Property DiffToken As CancellationToken
        Get
            If revSource Is Nothing Then
                My.Log.WriteEntry("[Diff] Empty cancellation token provided.")
                Return CancellationToken.None
            Else
                Return revSource.Token
            End If
        End Get
    End Property

    Private Async Sub DiffViewPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A missing Tag shows a generic error and skips the comparison entirely.
        If Tag Is Nothing Then
            ExceptionInfo = "发生了未知错误"
            Return
        End If
        ' The assignment runs RcEntry_ValueChanged up to its first Await, so the IP lookup runs
        ' alongside the diff request.
        RcEntry = CType(Tag, RecentChangeEntry)
        Await CompareViaRc()
    End Sub

    Private Sub DiffViewPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            If revSource IsNot Nothing AndAlso Not sourceDisposed Then revSource.Dispose()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Async Function CompareViaRc() As Task
        revSource = New CancellationTokenSource
        Try
            My.Log.WriteEntry($"正在比较{RcEntry.OldRevisionId.ToString()}与{RcEntry.RevisionId.ToString()}之间的差异...")
            Dim result = Await mwSite.CompareAsync(RcEntry.OldRevisionId, RcEntry.RevisionId, DiffToken)
            ShowDiff.DifferenceText = result
            My.Log.WriteEntry("比较完成。")
        Catch ex As Exception
            My.Log.WriteEntry(ex.ToString(), TraceEventType.Error)
            ExceptionInfo = ex.Message
        Finally
            revSource.Dispose()
        End Try
    End Function

    Private Sub Undo_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub Edit_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub Patrol_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Stays disabled after the first attempt because patrolled is never cleared.
        e.CanExecute = Not IsPatrolWorking AndAlso Not patrolled
    End Sub

    ''' <summary>
    ''' Runs on every RcEntry change, including the assignment in Loaded. For anonymous edits,
    ''' User holds the address passed to GetIpInfo.
    ''' </summary>
    Private Shared Async Sub RcEntry_ValueChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim page As DiffViewPage = sender
        Dim entry As RecentChangeEntry = e.NewValue

        ' Registered users get no lookup, so IpLocation keeps its previous value.
        If Not entry.IsAnonymous Then Return
        My.Log.WriteEntry($"正在获取{entry.User}的归属地...")
        Try
            Dim ipinfo = Await GetIpInfo(entry.User)
            page.IpLocation = ipinfo.Addr
            My.Log.WriteEntry("IP归属地获取成功。")
        Catch ex As HttpRequestException
            My.Log.WriteEntry("遇到网络错误，IP归属地获取失败。")
        End Try
    End Sub

    ''' <summary>
    ''' The URL passes undoafter as the old revision and undo as the new one. Uri.EscapeDataString
    ''' keeps titles with spaces or ampersands intact, for example "A B" becomes "A%20B".
    ''' </summary>
    Private Async Sub Undo_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim msg = Await DialogManager.ShowMessageAsync(AppMainWindow, "需要打开外部程序", "撤销此更改需要打开外部浏览器，是否继续？",
                                                       MessageDialogStyle.AffirmativeAndNegative, New MetroDialogSettings With {
                                                           .AffirmativeButtonText = "是",
                                                           .NegativeButtonText = "否"
                                                       })
        If msg = MessageDialogResult.Affirmative Then
            AppStartProcess(
                $"https://minecraft-zh.gamepedia.com/index.php?title={Uri.EscapeDataString(RcEntry.Title)}&action=edit&undoafter={RcEntry.OldRevisionId.ToString()}&undo={RcEntry.RevisionId.ToString()}")
        End If
    End Sub

    Private Async Sub Edit_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim msg = Await DialogManager.ShowMessageAsync(AppMainWindow, "需要打开外部程序", "编辑该页面需要打开外部浏览器，是否继续？",
                                                       MessageDialogStyle.AffirmativeAndNegative, New MetroDialogSettings With {
                                                           .AffirmativeButtonText = "是",
                                                           .NegativeButtonText = "否"
                                                       })
        If msg = MessageDialogResult.Affirmative Then
            ' The oldid parameter opens the editor at the revision this entry created.
            AppStartProcess(
                $"https://minecraft-zh.gamepedia.com/index.php?title={Uri.EscapeDataString(RcEntry.Title)}&action=edit&oldid={RcEntry.RevisionId.ToString()}")
        End If
    End Sub

    Private Async Sub Patrol_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If patrolled Then Return
        IsPatrolWorking = True
        ' The button is hidden and patrolled is set before awaiting, so a second click cannot
        ' start another request, and a failed attempt leaves the button hidden.
        PatrolBtn.Visibility = Visibility.Collapsed
        patrolled = True

        revSource = New CancellationTokenSource
        Try
            Await mwSite.PatrolAsync(RcEntry.Id, revSource.Token)
        Catch ex As Exception
            ShowErrMsg(ex.Message)
        Finally
            revSource.Dispose()
            IsPatrolWorking = False
            ' Records the disposal so that Unloaded does not dispose this source again.
            sourceDisposed = True
        End Try
    End Sub

    ''' <summary>
    ''' Because this is an Async Sub, callers continue without waiting for the dialog to close.
    ''' </summary>
    Private Async Sub ShowErrMsg(msg As String)
        Await DialogManager.ShowMessageAsync(AppMainWindow, "错误", msg)
    End Sub
End Class
