' Builds a MediaWiki "list=recentchanges" query from filter properties, sends it through the
' site's client and turns the returned array into typed entries. CurrentParameters is rebuilt on
' every pull, so property changes apply to the next request. The site must be initialized before
' construction, and its current user info decides whether the patrol flag and property are
' requested. A private converter picks the entry class per JSON object, and DeserializeData
' applies it to each element of the array.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq

Namespace ListProviders
Public Class RecentChangesListProvider
    ''' <summary>
    ''' Site used for the user's rights and name, the API address and the HTTP client.
    ''' </summary>
    Dim rcsite As WikiSite
    Dim rclimit As Integer
    Public Sub New(site As WikiSite)
        If site Is Nothing Then Throw New ArgumentNullException(NameOf(site))
        site.ThrowIfUninitalized()
        rcsite = site
        ' Default page size; the Limit setter keeps later values in range.
        rclimit = 50
    End Sub

    Public Property IncludeOnly As String
    Public Property ExcludeUser As String
    Public Property Limit As Integer
        Get
            Return rclimit
        End Get
        Set(value As Integer)
            ' Accepts 1 through 500 only, so 0 or 501 throws and the previous value stays.
            If value <= 0 OrElse value > 500 Then Throw New ArgumentOutOfRangeException(NameOf(value))
            rclimit = value
        End Set
    End Property
    Public Property IncludeUnpatrolledOnly As Boolean
    Public Property IsAnonymousExcluded As Boolean
    Public Property IsMinorEditsExcluded As Boolean
    ''' <summary>
    ''' Bot edits are hidden unless the caller clears this.
    ''' </summary>
    Public Property IsBotEditsExcluded As Boolean = True
    Public Property IsMyEditsExcluded As Boolean
    Private ReadOnly Property RcShow As String
        Get
            Dim unpatrolled As String = ""
            Dim anonymous As String = ""
            Dim minor As String = ""
            Dim bot As String = ""
            If Me.IncludeUnpatrolledOnly AndAlso
                Me.rcsite.CurrentUserInfo.CanPatrol Then
                unpatrolled = "!patrolled"
            End If
            If Me.IsAnonymousExcluded Then
                anonymous = "!anon"
            End If
            If Me.IsMinorEditsExcluded Then
                minor = "!minor"
            End If
            If Me.IsBotEditsExcluded Then
                bot = "!bot"
            End If
            ' A flag that is off contributes an empty string, so with every flag cleared no rcshow
            ' filter is added below.
            Return CombineValue(unpatrolled, anonymous, minor, bot)
        End Get
    End Property
    Private ReadOnly Property CurrentParameters As ReadOnlyDictionary(Of String, String)
        Get
            Dim rd As New Dictionary(Of String, String) From {
                {"list", "recentchanges"},
                {"rclimit", Me.Limit.ToString}, {"rctype", "edit|new|log"}}
            ' The patrolled property is asked for only when the user can patrol.
            If Me.rcsite.CurrentUserInfo.CanPatrol Then
                rd.Add("rcprop", "title|timestamp|ids|user|userid|comment|parsedcomment|flags|sizes|redirect|loginfo|patrolled")
            Else
                rd.Add("rcprop", "title|timestamp|ids|user|userid|comment|parsedcomment|flags|sizes|redirect|loginfo")
            End If
            Dim rcs As String = RcShow
            If rcs <> "" Then
                rd.Add("rcshow", rcs)
            End If
            ' The current user stands in for ExcludeUser while the flag is set; the property itself
            ' is left as the caller set it.
            Dim excluded As String = Me.ExcludeUser
            If Me.IsMyEditsExcluded Then
                excluded = Me.rcsite.CurrentUserInfo.Name
            End If
            ' The excluded user takes precedence, and IncludeOnly is sent only when no user is
            ' excluded.
            If excluded <> "" Then
                rd.Add("rcexcludeuser", excluded)
            ElseIf Me.IncludeOnly <> "" Then
                rd.Add("rcuser", Me.IncludeOnly)
            End If
            ' Site-level info parameters are merged into the same dictionary before it is frozen
            ' as read-only.
            Me.rcsite.FillWithInfoParams(rd)
            Return rd.ToReadOnlyDictionary
        End Get
    End Property
    Private Class RecentChangeItemCreator
        Inherits CustomCreationConverter(Of IRecentChangeEntry)
        Public Overloads Overrides Function Create(objectType As Type) As IRecentChangeEntry
            Throw New NotImplementedException()
        End Function
        ''' <summary>
        ''' Reads the "type" field of the raw object, so "new" and "edit" share one class and "log"
        ''' rows get the log class; any other type stops deserialization with an exception.
        ''' </summary>
        Public Overloads Function Create(objectType As Type, jobj As JObject) As IRecentChangeEntry
            Dim entryType As String = jobj.Property("type")
            Dim entry As IRecentChangeEntry
            Select Case entryType
                Case "new", "edit"
                    entry = New RecentChangeEntry
                Case "log"
                    entry = New RecentChangeLogEntry
                Case Else
                    Throw New NotSupportedException($"不支持类型为{entryType}的数据。")
            End Select
            Return entry
        End Function
        ''' <summary>
        ''' Loads the whole object first so its type can be inspected before a concrete instance
        ''' exists.
        ''' </summary>
        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim jobj = JObject.Load(reader)

            Dim target As IRecentChangeEntry = Me.Create(objectType, jobj)

            ' Populate fills the chosen instance directly, so this converter is not asked again
            ' for the same object.
            serializer.Populate(jobj.CreateReader, target)

            Return target
        End Function
    End Class
    Public Async Function PullRecentChangesAsync(token As Threading.CancellationToken) As Task(Of ReadOnlyCollection(Of IRecentChangeEntry))
        Dim resp As JToken = Await Me.rcsite.BaseClient.GetAsync(Me.rcsite.ApiUri, "pull-recent-changes", "query", Me.CurrentParameters, token)
        ' The full response is handed back to the site before the list is extracted.
        Me.rcsite.ManuallyUpdateInfo(resp)
        ' Expects the entries under query.recentchanges in the response.
        Return Await Me.DeserializeData(resp("query")("recentchanges"))
    End Function
    Public Async Function PullRecentChangesAsync() As Task(Of ReadOnlyCollection(Of IRecentChangeEntry))
        Return Await Me.PullRecentChangesAsync(Threading.CancellationToken.None)
    End Function
    Private Async Function DeserializeData(token As JToken) As Task(Of ReadOnlyCollection(Of IRecentChangeEntry))
        Dim creator As New RecentChangeItemCreator
        ' The token is written back to JSON text and parsed on a thread-pool task; the converter
        ' handles each element because the element type is the interface.
        Return Await Task.Run(Function() JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of IRecentChangeEntry))(token.ToString, creator))
    End Function

End Class
End Namespace
