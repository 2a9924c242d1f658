' Shows the wiki's recent changes on a WPF page, grouped either by local calendar date or by user
' depending on a radio button in the main window. A refresh pulls entries from the provider stored
' in the application properties and groups them. The nested LogViewProcess turns each log entry
' into a LogViewEntry whose pieces read as one Chinese sentence, while other entries are added as
' they are. Refreshes come from page load, the Refresh command and a shared timer's Tick, and a
' SpinLock makes any refresh that overlaps a running one return at once. Command handlers open
' diffs, open targets in an external browser after a confirm dialog, and patrol uploads under a
' second lock.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WikiHelper.ListProviders
Imports MahApps.Metro.Controls.Dialogs
Imports WikiHelper.Logging
Imports HtmlAgilityPack
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports MahApps.Metro.Controls
Imports Newtonsoft.Json

''' <summary>
''' RecentChangesPage.xaml 的交互逻辑
''' </summary>
Public Class RecentChangesPage : Inherits Page

    ''' <summary>
    ''' Maps a RecentChangeLogEntry to a LogViewEntry whose Action, Target, TextAfterTarget,
    ''' SecondTarget and TextAfter2ndTarget pieces form one sentence when read in that order, e.g.
    ''' 移动页面, the old title, 至, the new title, then 保留重定向.
    ''' </summary>
    Private Class LogViewProcess
        ''' <summary>
        ''' One signature is shared by every formatter so that all of them fit in one dictionary
        ''' keyed by log type.
        ''' </summary>
        Private Delegate Function LogViewProceed(data As RecentChangeLogEntry) As LogViewEntry

        ''' <summary>
        ''' One element of the oldmetadata or newmetadata array of a rights log entry; Newtonsoft
        ''' matches the group and expiry keys to these properties by name, ignoring case.
        ''' </summary>
        <JsonObject>
        Private Class RightsMetaData
            Property Group As String
            Property Expiry As String
            ''' <summary>
            ''' Derived from Expiry, so it is kept out of JSON.
            ''' </summary>
            <JsonIgnore>
            ReadOnly Property ExpiryValue As DateTimeOffset
                Get
                    Dim val As DateTimeOffset
                    If DateTimeOffset.TryParse(Expiry, val) Then
                        Return val
                    End If
                    ' An expiry that is missing or not a date becomes MaxValue, which
                    ' RightsProceed reads as a group with no end date.
                    Return DateTimeOffset.MaxValue
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Keys are the log type strings of the entries. Proceed looks the formatter up here, so a
        ''' new log type needs both a formatter and an entry in this table. The delegates are bound
        ''' to instance methods, so each LogViewProcess gets its own table.
        ''' </summary>
        Private deldict As New Dictionary(Of String, LogViewProceed) From {
            {"rights", AddressOf RightsProceed},
            {"upload", AddressOf UploadProceed},
            {"curseprofile", AddressOf CurseProfileProceed},
            {"protect", AddressOf ProtectProceed},
            {"abusefilter", AddressOf AbuseFilterProceed},
            {"block", AddressOf BlockProceed},
            {"delete", AddressOf DeleteProceed},
            {"import", AddressOf ImportProceed},
            {"move", AddressOf MoveProceed}
        }

        ''' <summary>
        ''' Builds "已将 &lt;user&gt; 的用户组从 A、B 更改至 C" by comparing the old and new group arrays, with
        ''' an end date after any group that has one.
        ''' </summary>
        Private Function RightsProceed(data As RecentChangeLogEntry) As LogViewEntry
            Dim oldRights = data.Parameters("oldmetadata")
            Dim newRights = data.Parameters("newmetadata")
            ' The parameter token is written back out as JSON text and then read into typed
            ' objects; for example, an element with group "bot" and no expiry prints as 机器人 with
            ' no term.
            Dim oldGroups = JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of RightsMetaData))(oldRights.ToString)
            Dim newGroups = JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of RightsMetaData))(newRights.ToString)
            Dim sbOld As New Text.StringBuilder
            Dim sbNew As New Text.StringBuilder
            Dim needRemove As Boolean
            ' Target drops the "User:" prefix so that a bare user name is shown;
            ' RcEntryTarget_Executed goes back to the full title when it builds the link.
            Dim LogPage As New LogViewEntry With {
                .LogType = "用户权限日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Action = "已将",
                .Target = data.Title.Replace("User:", ""),
                .Reason = data.ParsedComment
            }
            sbOld.Append("的用户组从")
            ' An empty array prints 无, giving text such as "的用户组从无更改至管理员".
            If oldGroups.Count = 0 Then
                sbOld.Append("无")
            Else
                For Each grp In oldGroups
                    sbOld.Append(UserGroupLocalized(grp.Group))
                    ' A term is added only for a real date, shown as the local long date followed
                    ' by the short time.
                    If grp.ExpiryValue <> DateTimeOffset.MaxValue Then
                        sbOld.Append("（任期至" & grp.ExpiryValue.LocalDateTime.ToLongDateString & grp.ExpiryValue.LocalDateTime.ToShortTimeString & "）")
                    End If
                    needRemove = True
                    ' Every group is followed by 、 and the last one is removed below, so [sysop,
                    ' bot] gives 管理员、机器人.
                    sbOld.Append("、")
                Next
                If needRemove Then
                    sbOld.Remove(sbOld.Length - 1, 1)
                End If
            End If

            sbNew.Append("更改至")
            ' Same rules as the old groups, appended after 更改至.
            If newGroups.Count = 0 Then
                sbNew.Append("无")
            Else
                For Each grp In newGroups
                    sbNew.Append(UserGroupLocalized(grp.Group))
                    If grp.ExpiryValue <> DateTimeOffset.MaxValue Then
                        sbNew.Append("（任期至" & grp.ExpiryValue.LocalDateTime.ToLongDateString & grp.ExpiryValue.LocalDateTime.ToShortTimeString & "）")
                    End If
                    needRemove = True
                    sbNew.Append("、")
                Next
                If needRemove Then
                    sbNew.Remove(sbNew.Length - 1, 1)
                End If
            End If
            ' The two halves are concatenated into one piece that follows the user name.
            LogPage.TextAfterTarget = sbOld.ToString & sbNew.ToString
            Return LogPage
        End Function

        ''' <summary>
        ''' IsUnpatrolled goes to the constructor, and UploadPatrol_CanExecute later relies on
        ''' OriginalData.LogType being "upload".
        ''' </summary>
        Private Function UploadProceed(data As RecentChangeLogEntry) As LogViewEntry
            Dim LogPage As New LogViewEntry(data.IsUnpatrolled) With {
                .LogType = "上传日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Action = "上传了",
                .Target = data.Title,
                .Reason = data.ParsedComment
            }
            ' Only the "upload" action counts as a first upload; any other action under this log
            ' type is described as a new version of the file.
            If data.Action <> "upload" Then
                LogPage.TextAfterTarget = "的新版本"
            End If
            Return LogPage
        End Function

        Private Function CurseProfileProceed(data As RecentChangeLogEntry) As LogViewEntry
            Dim LogPage As New LogViewEntry With {
                .LogType = "用户资料日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Reason = data.ParsedComment
            }
            ' profile-edited has no target. An action not listed here leaves Action unset, and the
            ' entry still returns with its type, time, user and reason.
            Select Case data.Action
                Case "profile-edited"
                    LogPage.Action = "编辑了他的个人资料"
                Case "comment-created"
                    LogPage.Action = "在"
                    LogPage.Target = data.Title
                    LogPage.TextAfterTarget = "留言了"
                Case "comment-edited"
                    LogPage.Action = "在"
                    LogPage.Target = data.Title
                    LogPage.TextAfterTarget = "修改了一条留言"
                Case "comment-replied"
                    LogPage.Action = "回复了在"
                    LogPage.Target = data.Title
                    LogPage.TextAfterTarget = "上面的一条留言"
                Case "comment-deleted"
                    LogPage.Action = "删除了"
                    LogPage.Target = data.Title
                    LogPage.TextAfterTarget = "上的一条留言"
            End Select
            Return LogPage
        End Function

        Private Function ProtectProceed(data As RecentChangeLogEntry) As LogViewEntry
            Dim LogPage As New LogViewEntry With {
                .LogType = "保护日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Target = data.Title,
                .Reason = data.ParsedComment
            }
            ' protect and modify put the description parameter, passed through LocalizedReplace,
            ' after the title.
            Select Case data.Action
                Case "protect"
                    Dim desc = CStr(data.Parameters("description"))
                    desc = LocalizedReplace(desc)
                    LogPage.Action = "保护了"
                    LogPage.TextAfterTarget = desc
                Case "unprotect"
                    LogPage.Action = "移除了对"
                    LogPage.TextAfterTarget = "的保护"
                Case "modify"
                    LogPage.Action = "更改了对"
                    LogPage.TextAfterTarget = "的保护等级" + LocalizedReplace(data.Parameters("description").ToString)
                Case "move_prot"
                    LogPage.Action = "将保护设置从"
                    ' For a move of protection settings, the first target is the old title and the
                    ' entry's own title is the destination.
                    LogPage.Target = CStr(data.Parameters("oldtitle_title"))
                    LogPage.TextAfterTarget = "移动到"
                    LogPage.SecondTarget = data.Title
            End Select
            Return LogPage
        End Function

        Private Function AbuseFilterProceed(data As RecentChangeLogEntry) As LogViewEntry
            ' No reason or action is set, and the target link is disabled.
            Dim LogPage As New LogViewEntry With {
                .LogType = "滥用过滤器日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Target = data.Title,
                .IsTargetLinkUnavaliable = True
            }
            Return LogPage
        End Function

        Private Function BlockProceed(data As RecentChangeLogEntry) As LogViewEntry
            Dim LogPage As New LogViewEntry With {
                .LogType = "封禁日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Target = data.Title.Replace("User:", ""),
                .Reason = data.ParsedComment
            }
            ' block and reblock build the same duration and flag text; unblock sets only the
            ' action.
            Dim flags As ReadOnlyCollection(Of String)
            Select Case data.Action
                Case "block"
                    LogPage.Action = "封禁了"
                    Dim expiry As DateTimeOffset
                    ' An indefinite block has no "expiry" parameter, which becomes an empty token, so
                    ' TryParse fails and the block is described as indefinite, as is any value that
                    ' is not a date.
                    If DateTimeOffset.TryParse(CStr(If(data.Parameters.ContainsKey("expiry"), data.Parameters("expiry"), CType("", Newtonsoft.Json.Linq.JToken))), expiry) Then
                        ' The span is measured from the time of the log entry, so it is the
                        ' duration the block was given however late it is viewed.
                        Dim span = expiry - data.Date
                        ' For example, an expiry 3 days and 2 hours after the log time gives
                        ' "，持续时间为3天2时".
                        LogPage.TextAfterTarget = "，持续时间为" & LocalizedBanExpiry(span)
                    Else
                        LogPage.TextAfterTarget = "，持续时间为无限期"
                    End If
                    ' flags is a JSON array; it is always wrapped in full-width parentheses, so a
                    ' block with no flags ends in "（）".
                    flags = JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of String))(data.Parameters("flags").ToString)
                    LogPage.TextAfterTarget += "（" & LocalizedBlockOption(flags) & "）"

                Case "reblock"
                    LogPage.Action = "更改了"
                    LogPage.TextAfterTarget = "的封禁设置，"
                    Dim expiry As DateTimeOffset
                    ' Same duration rules as block, appended after "的封禁设置，".
                    If DateTimeOffset.TryParse(CStr(If(data.Parameters.ContainsKey("expiry"), data.Parameters("expiry"), CType("", Newtonsoft.Json.Linq.JToken))), expiry) Then
                        Dim span = expiry - data.Date
                        LogPage.TextAfterTarget += "持续时间为" & LocalizedBanExpiry(span)
                    Else
                        LogPage.TextAfterTarget += "持续时间为无限期"
                    End If
                    flags = JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of String))(data.Parameters("flags").ToString)
                    LogPage.TextAfterTarget += "（" & LocalizedBlockOption(flags) & "）"

                Case "unblock"
                    LogPage.Action = "解封了"
            End Select
            Return LogPage
        End Function

        Private Function DeleteProceed(data As RecentChangeLogEntry) As LogViewEntry
            ' The target link starts disabled, and only the restore case turns it back on.
            Dim LogPage As New LogViewEntry With {
                .LogType = "删除日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Reason = data.ParsedComment,
                .Target = data.Title,
                .IsTargetLinkUnavaliable = True
            }
            Select Case data.Action
                Case "delete"
                    LogPage.Action = "删除页面"
                Case "delete_redir"
                    LogPage.Action = "通过覆盖删除重定向"
                Case "restore"
                    LogPage.Action = "还原页面"
                    ' count is an object holding the restored revision and file counts. For
                    ' example, 3 and 0 give "（3个版本）", 3 and 2 give "（3个版本和2个文件）", and 0 and 0
                    ' leave TextAfterTarget unset.
                    Dim revCount = CInt(data.Parameters("count")("revisions"))
                    Dim fileCount = CInt(data.Parameters("count")("files"))
                    ' The counts that are not zero go in parentheses, joined by 和 when both are.
                    If revCount > 0 Then
                        LogPage.TextAfterTarget += revCount.ToString & "个版本"
                    End If
                    If fileCount > 0 Then
                        LogPage.TextAfterTarget += If(revCount > 0, "和", "") & fileCount.ToString & "个文件"
                    End If
                    If revCount > 0 OrElse fileCount > 0 Then LogPage.TextAfterTarget = "（" & LogPage.TextAfterTarget & "）"
                    LogPage.IsTargetLinkUnavaliable = False
                Case "revision"
                    LogPage.Action = "更改了"
                    LogPage.TextAfterTarget = "一个或多个版本的可见性"
            End Select
            Return LogPage
        End Function

        Private Function ImportProceed(data As RecentChangeLogEntry) As LogViewEntry
            Return New LogViewEntry With {
                .LogType = "导入日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Action = "通过上传导入了",
                .Target = data.Title,
                .Reason = data.ParsedComment
            }
        End Function

        Private Function MoveProceed(data As RecentChangeLogEntry) As LogViewEntry
            ' Reason takes the plain Comment here, while the other formatters use ParsedComment.
            Dim LogPage As New LogViewEntry With {
                .LogType = "移动日志",
                .DateTime = data.Date,
                .Executer = data.User,
                .Action = "移动页面",
                .Target = data.Title,
                .TextAfterTarget = "至",
                .SecondTarget = CStr(data.Parameters("target_title")),
                .Reason = data.Comment
            }
            ' With suppressredirect set, no redirect is left at the old title, so the link to that
            ' title is disabled.
            If CBool(data.Parameters("suppressredirect")) Then
                LogPage.TextAfter2ndTarget = "，不留重定向"
                LogPage.IsTargetLinkUnavaliable = True
            Else
                LogPage.TextAfter2ndTarget = "，保留重定向"
            End If
            Return LogPage
        End Function

        ''' <summary>
        ''' Matching ignores case; an unknown group name is returned as given.
        ''' </summary>
        Private Shared Function UserGroupLocalized(group As String) As String
            Select Case group.ToLowerInvariant
                Case "patrol"
                    Return "巡查员"
                Case "bureaucrat"
                    Return "行政员"
                Case "sysop"
                    Return "管理员"
                Case "autoconfirmed"
                    Return "自动确认用户"
                Case "checkuser"
                    Return "用户核查员"
                Case "bot"
                    Return "机器人"
                Case Else
                    Return group
            End Select
        End Function

        ''' <summary>
        ''' Plain substring replacement applied in a fixed order. For example, "[edit=sysop]"
        ''' becomes "[编辑=仅允许管理员]". The Chinese text that is inserted cannot match the later English
        ''' keys.
        ''' </summary>
        Private Shared Function LocalizedReplace(text As String) As String
            Return text.Replace("autoconfirmed", "仅允许" & UserGroupLocalized("autoconfirmed")).Replace("sysop", "仅允许" & UserGroupLocalized("sysop")).Replace("edit", "编辑").Replace("move", "移动").Replace("create", "创建").Replace("upload", "上传")
        End Function

        ''' <summary>
        ''' Builds a custom TimeSpan format from the parts that are above zero, with quoted literal
        ''' units. For example, 1 day, 0 hours and 30 minutes gives the format "d'天'm'分'" and the
        ''' text "1天30分". Seconds are never shown.
        ''' </summary>
        Private Shared Function LocalizedBanExpiry(span As TimeSpan) As String
            Dim f As New Text.StringBuilder
            If span.Days > 0 Then
                f.Append("d'天'")
            End If
            If span.Hours > 0 Then
                f.Append("h'时'")
            End If
            If span.Minutes > 0 Then
                f.Append("m'分'")
            End If
            Return span.ToString(f.ToString)
        End Function

        ''' <summary>
        ''' Known flags are translated and any other flag is printed raw, all joined by 、; for
        ''' example, ["nocreate","autoblock"] gives "禁止注册帐户、自动封禁".
        ''' </summary>
        Private Shared Function LocalizedBlockOption(flags As ReadOnlyCollection(Of String)) As String
            If flags.Count = 0 Then
                Return ""
            End If
            Dim sb As New Text.StringBuilder
            For Each flag In flags
                Select Case flag
                    Case "nocreate"
                        sb.Append("禁止注册帐户")
                    Case "anononly"
                        sb.Append("仅限匿名用户")
                    Case "noemail"
                        sb.Append("禁止发送电子邮件")
                    Case "autoblock"
                        sb.Append("自动封禁")
                    Case "allowusertalk"
                        sb.Append("允许编辑自己的讨论页")
                    Case Else
                        sb.Append(flag)
                End Select
                sb.Append("、")
            Next
            ' The empty case has already returned, so there is always a trailing 、 to remove.
            sb.Remove(sb.Length - 1, 1)
            Return sb.ToString
        End Function

        Private Shared Function LocalizedRevOption(oldOption As ReadOnlyDictionary(Of String, Boolean), newOption As ReadOnlyDictionary(Of String, Boolean)) As String
            Dim sb As New Text.StringBuilder
            If oldOption("content") = newOption("content") Then
                sb.Append(If(newOption("content"), "隐藏", "显示"))
                sb.Append("内容、")
            End If
            If oldOption("comment") = newOption("comment") Then
                sb.Append(If(newOption("content"), "隐藏", "显示"))
                sb.Append("摘要、")
            End If
            If oldOption("user") = newOption("user") Then
                sb.Append(If(newOption("content"), "隐藏", "显示"))
                sb.Append("编辑者")
            End If

            Dim str = sb.ToString
            If str.EndsWith("、") Then
                str = str.Remove(str.Length - 1)
            End If
            Return str
        End Function

        ''' <summary>
        ''' Returns Nothing for a null entry, for a log type with no formatter (logged at Verbose),
        ''' and for any formatter exception (logged at Error); callers skip Nothing. OriginalData is
        ''' kept so that commands can later read LogType, Title and Id.
        ''' </summary>
        Public Function Proceed(data As RecentChangeLogEntry) As LogViewEntry
            If data Is Nothing Then
                Return Nothing
            End If
            Try
                Dim entry = deldict(data.LogType).Invoke(data)
                entry.OriginalData = data
                Return entry
            Catch ex As KeyNotFoundException
                My.Log.WriteEntry("[RecentChange] 没有找到处理" & data.LogType & "类型的处理程序。", TraceEventType.Verbose)
                Return Nothing
            Catch ex1 As Exception
                My.Log.WriteEntry(ex1.ToString, TraceEventType.Error)
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Bound as RcDataView's ItemsSource on load; each RcEntriesList is one heading with its rows.
    ''' </summary>
    Private obdata As New ObjectModel.ObservableCollection(Of RcEntriesList)
    ''' <summary>
    ''' Read when the page is constructed, so the "rc" property must already be set by then.
    ''' </summary>
    Private rcInstance As RecentChangesListProvider = My.Application.Properties("rc")
    ''' <summary>
    ''' SpinLock is a structure, so it stays a mutable field. Marking it ReadOnly or copying it
    ''' would make TryEnter and Exit work on copies. It is used only through TryEnter with no
    ''' timeout, as a guard that never waits.
    ''' </summary>
    Private rcLock As New SpinLock
    Private updPatrolLock As New SpinLock
    ''' <summary>
    ''' Created for each patrol and disposed in that patrol's Finally block or when the page
    ''' unloads.
    ''' </summary>
    Private updPatrolSource As CancellationTokenSource

    ''' <summary>
    ''' The timer handler added here is removed in Unloaded, so each load and unload pair leaves at
    ''' most one subscription.
    ''' </summary>
    Private Async Sub RecentChangesPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RcDataView.ItemsSource = obdata
        AddHandler DirectCast(My.Application.Properties("rc-timer"), System.Windows.Threading.DispatcherTimer).Tick, AddressOf RcTimer_Tick
        Await RefreshRcListAsync()
    End Sub

    Private Async Function RefreshRcListAsync() As Task
        ' IsHeld is a quick exit; TryEnter below still decides who actually runs.
        If rcLock.IsHeld Then
            Exit Function
        End If
        Dim lockTaken As Boolean
        ' With no timeout, TryEnter returns at once and reports false if another refresh holds the
        ' lock.
        Call rcLock.TryEnter(lockTaken)
        If Not lockTaken Then
            Exit Function
        End If
        Try
            My.Log.WriteEntry("正在拉取最近更改...")
            Dim changes = Await rcInstance.PullRecentChangesAsync
            ' The list is cleared only once the lock is taken and the pull has succeeded, so a
            ' skipped or failed refresh leaves the current entries on screen.
            obdata.Clear()
            ' Typed Object because the two queries produce different anonymous types; the loop
            ' below reads groupname, count and results through late binding.
            Dim data As Object
            ' Date groups use the local calendar date, labelled with the pattern yyyy年M月d日;
            ' otherwise entries are grouped by user name.
            If AppMainWindow.SortByTimeRB.IsChecked Then
                data = From entry In changes
                       Group entry By gn = entry.Date.LocalDateTime.Date Into res = Group
                       Select results = res, count = res.Count, groupname = gn.ToString("yyyy年M月d日")

            Else
                data = From entry In changes
                       Group entry By gn = entry.User Into res = Group
                       Select results = res, count = res.Count, groupname = gn
            End If
            My.Log.WriteEntry("拉取最近更改完成。")
            Dim processor As New LogViewProcess
            For Each group In data
                ' The count covers every entry in the group, including log entries that Proceed
                ' drops, so a heading such as "<user>（12条记录）" can exceed the rows shown under it.
                Dim newgroup As New RcEntriesList With {
                    .GroupName = group.groupname + "（" + group.count.ToString + "条记录）"
                }
                For Each entry In group.results
                    ' Log entries are converted by the processor, and all other entries are added
                    ' as IRecentChangeEntry.
                    If TypeOf entry Is RecentChangeLogEntry Then
                        Dim logEntry = DirectCast(entry, RecentChangeLogEntry)
                        Dim viewEntry = processor.Proceed(logEntry)
                        If viewEntry IsNot Nothing Then
                            newgroup.Add(viewEntry)
                        End If
                    Else
                        newgroup.Add(DirectCast(entry, IRecentChangeEntry))
                    End If
                Next
                obdata.Add(newgroup)
            Next
        Catch ex As Exception
            ' Only the message is logged, and a failure partway through leaves the groups that
            ' were already added on screen.
            My.Log.WriteEntry(ex.Message, TraceEventType.Error)
        Finally
            ' Released on every path, so a failed pull does not block later refreshes.
            rcLock.Exit()
        End Try
    End Function

    Private Sub RcSetting_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Settings cannot be opened while a refresh is running.
        e.CanExecute = Not rcLock.IsHeld
    End Sub

    Private Sub RcSetting_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        AppMainWindow.RcOptionFlyout.IsOpen = True
    End Sub

    Private Async Sub Refresh_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Await RefreshRcListAsync()
    End Sub

    Private Sub Refresh_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' A manual refresh is allowed only when no refresh is running and RcIntervalSwitch is off.
        e.CanExecute = If(rcLock.IsHeld, False, Not AppMainWindow.RcIntervalSwitch.IsChecked)
    End Sub

    Private Sub RcEntryTarget_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' CanExecute stays false when the parameter is null or is not a LogViewEntry; the failed
        ' cast is swallowed.
        If e.Parameter IsNot Nothing Then
            Try
                Dim entry = DirectCast(e.Parameter, LogViewEntry)
                e.CanExecute = Not entry.IsTargetLinkUnavaliable
            Catch ex As InvalidCastException
            End Try
        End If
    End Sub

    Private Sub RcTarget_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub ViewDiff_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Try
            ' DirectCast of Nothing gives Nothing, hence the null check; entries that create a new
            ' page have no diff to show.
            Dim para = DirectCast(e.Parameter, RecentChangeEntry)
            If para Is Nothing OrElse para.IsNewPageCreated Then
                Exit Sub
            End If
            e.CanExecute = True
        Catch ex As InvalidCastException
        End Try
    End Sub

    Private Sub ViewDiff_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim para = DirectCast(e.Parameter, RecentChangeEntry)
        Dim targetpage As New Uri("DiffViewPage.xaml", UriKind.Relative)
        ' The entry is passed as navigation extra data to DiffViewPage.
        NavigationService.Navigate(targetpage, para)
    End Sub

    Private Sub RecentChangesPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Stops the shared timer from refreshing this page once it is hidden.
        RemoveHandler DirectCast(My.Application.Properties("rc-timer"), System.Windows.Threading.DispatcherTimer).Tick, AddressOf RcTimer_Tick
        Try
            If updPatrolSource IsNot Nothing Then
                updPatrolSource.Dispose()
            End If
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub UploadPatrol_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Reads the grid's selected item rather than the command parameter; the command is enabled
        ' only for an upload log entry, while no patrol is running and the current user can
        ' patrol.
        If TypeOf RcDataView.SelectedItem Is LogViewEntry Then
            Try
                Dim data = DirectCast(RcDataView.SelectedItem, LogViewEntry)
                If data.OriginalData.LogType = "upload" Then
                    e.CanExecute = Not updPatrolLock.IsHeld AndAlso mwSite.CurrentUserInfo.CanPatrol
                End If
            Catch ex As InvalidCastException
            End Try
        End If
    End Sub

    Private Async Sub UploadPatrol_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Same non-waiting lock pattern as RefreshRcListAsync.
        If updPatrolLock.IsHeld Then
            Exit Sub
        End If
        Dim lockTaken As Boolean
        Dim data As LogViewEntry
        Call updPatrolLock.TryEnter(lockTaken)
        If lockTaken Then
            ' The selection is captured once the lock is taken, so changing the selection during
            ' the await does not change which entry is patrolled.
            data = DirectCast(RcDataView.SelectedItem, LogViewEntry)
            updPatrolSource = New CancellationTokenSource
        Else
            Exit Sub
        End If
        Try
            ' Patrols by the recent-change Id of the underlying entry, and both outcomes are
            ' reported in a dialog.
            Await mwSite.PatrolAsync(data.OriginalData.Id, updPatrolSource.Token)
            ShowMessage("完成", data.OriginalData.Id.ToString & "巡查完成。")
        Catch ex As Exception
            My.Log.WriteEntry("巡查失败，" & ex.Message, TraceEventType.Error)
            ShowMessage("失败", "巡查" & data.OriginalData.Id.ToString & "失败，" & ex.Message)
        Finally
            ' The source is disposed before the lock is released, so the next patrol always
            ' creates a fresh one.
            updPatrolSource.Dispose()
            updPatrolLock.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub, so callers continue without waiting for the dialog to close.
    ''' </summary>
    Private Async Sub ShowMessage(title As String, message As String)
        Await DialogManager.ShowMessageAsync(AppMainWindow, title, message)
    End Sub

    ''' <summary>
    ''' Asks for confirmation with 是 and 否 buttons, then opens the target in an external browser.
    ''' </summary>
    Private Async Sub RcEntryTarget_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim para = DirectCast(e.Parameter, LogViewEntry)
        Dim targetTitle = para.Target
        ' Block and rights entries show the user name without its namespace; the link opens the
        ' user page.
        If para.OriginalData.LogType = "block" OrElse para.OriginalData.LogType = "rights" Then targetTitle = para.OriginalData.Title
        Dim settings As New MetroDialogSettings With {
            .AffirmativeButtonText = "是",
            .NegativeButtonText = "否"
        }
        Dim result = Await DialogManager.ShowMessageAsync(AppMainWindow, "打开外部程序", My.Application.Info.Title & "需要打开外部浏览器以查看" & targetTitle & vbCrLf & "是否继续？", MessageDialogStyle.AffirmativeAndNegative, settings)
        If result = MessageDialogResult.Affirmative Then
            ' EscapeDataString keeps spaces, slashes and non-ASCII characters in the title intact
            ' inside the query string.
            AppStartProcess("http://minecraft-zh.gamepedia.com/index.php?title=" & Uri.EscapeDataString(targetTitle))
        End If
    End Sub

    Private Async Sub RcTarget_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Same flow as RcEntryTarget_Executed, but for non-log entries, using their Title
        ' directly.
        Dim para = DirectCast(e.Parameter, RecentChangeEntry)
        Dim targetTitle = para.Title
        Dim settings As New MetroDialogSettings With {
            .AffirmativeButtonText = "是",
            .NegativeButtonText = "否"
        }
        Dim result = Await DialogManager.ShowMessageAsync(AppMainWindow, "打开外部程序", My.Application.Info.Title & "需要打开外部浏览器以查看" & targetTitle & vbCrLf & "是否继续？", MessageDialogStyle.AffirmativeAndNegative, settings)
        If result = MessageDialogResult.Affirmative Then
            AppStartProcess("http://minecraft-zh.gamepedia.com/index.php?title=" & Uri.EscapeDataString(targetTitle))
        End If
    End Sub

    ''' <summary>
    ''' A tick that arrives while a refresh is running is skipped by the lock in RefreshRcListAsync.
    ''' </summary>
    Private Async Sub RcTimer_Tick(sender As Object, e As EventArgs)
        Await RefreshRcListAsync()
    End Sub
End Class
