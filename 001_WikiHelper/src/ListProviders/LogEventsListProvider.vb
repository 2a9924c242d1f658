' Wraps the wiki API's logevents list query and pages through its results. The public properties
' act as filters, and GetParameters turns them into request parameters, leaving out any that are
' unset or fail the site's title and user-name patterns. QueryAsync always fetches the first page.
' NextAsync fetches the page after it, using the stored lecontinue token. A continuation is used
' only if the filters still hash to the value stored with the last response; otherwise NextAsync
' starts over with QueryAsync.
Imports Newtonsoft.Json

Namespace ListProviders
Public Class LogEventsListProvider
    Implements IQueryContinuable
    ''' <summary>
    ''' Parameter hash taken after the last response. It is 0 after QueryAsync resets it, and
    ''' CanContinue compares it with the current ParametersHashCode.
    ''' </summary>
    Private paramhashcodelast As Double
    Private lelimit As Integer
    Private lesite As WikiSite
    Private lecontinue As String
    Sub New(ByVal site As WikiSite)
        If site Is Nothing Then Throw New ArgumentNullException(NameOf(site))
        site.ThrowIfUninitalized()
        lesite = site
        ' Default page size is 20 until Limit is set.
        lelimit = 20
    End Sub

    Private Function GetParameters(Optional ByVal iscontinued As Boolean = False) As ObjectModel.ReadOnlyDictionary(Of String, String)
        Dim params As New Dictionary(Of String, String) From {
                {"list", "logevents"},
                {"lelimit", lelimit.ToString},
                {"leprop", "ids|title|type|user|userid|timestamp|comment|parsedcomment|details"}
            }
        ' legaltitlechars is a character list over a title's UTF-8 bytes (\x80-\xFF stands for
        ' any other script), so the title is matched as those bytes read one to a character.
        Dim legaltitleregex As New Text.RegularExpressions.Regex("^[" & lesite.CurrentSiteInfo.LegalTitleExpression & "]+$")
        Dim titlebytes As String = Text.Encoding.GetEncoding(28591).GetString(Text.Encoding.UTF8.GetBytes(If(Title, "")))
        Dim invalidusernamereg As New Text.RegularExpressions.Regex(lesite.CurrentSiteInfo.InvalidUserNameExpression)

        ' A title with any byte outside the legal set is dropped without an error, so the query
        ' then runs with no title filter at all.
        If Not String.IsNullOrWhiteSpace(Title) AndAlso legaltitleregex.IsMatch(titlebytes) Then params.Add("letitle", Title)
        If Not String.IsNullOrWhiteSpace(LogType) Then params.Add("letype", LogType)
        ' Dates left at their default of Date.MinValue are not sent, so each bound is optional.
        If LogStart > Date.MinValue Then params.Add("lestart", ToIsoTimestamp(LogStart))
        If LogEnd > Date.MinValue Then params.Add("leend", ToIsoTimestamp(LogEnd))
        ' An executer name that matches the site's invalid-name pattern is left out, in the same
        ' way as an illegal title.
        If Not String.IsNullOrWhiteSpace(Executer) AndAlso Not invalidusernamereg.IsMatch(Executer) Then params.Add("leuser", Executer)

        If iscontinued Then params.Add("lecontinue", lecontinue)
        ' The site's own info parameters are added before the dictionary is made read-only.
        lesite.FillWithInfoParams(params)
        Return ToReadOnlyDictionary(params)
    End Function

    Public Property LogType As String

    Public Property LogStart As Date
    Public Property LogEnd As Date

    Public Property Executer As String
    Public Property Title As String

    Public Property Limit As Integer
        Get
            Return lelimit
        End Get
        Set(value As Integer)
            ' Zero and negative sizes are rejected, so lelimit is always at least 1.
            If value <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
            lelimit = value
        End Set
    End Property

    Private ReadOnly Property ParametersHashCode As Double Implements IQueryContinuable.ParametersHashCode
        Get
            ' Accumulated as a Double, so the repeated multiply never overflows. Null, empty and
            ' whitespace strings all add 0, so Title "" and "  " hash the same.
            Dim result As Double = 13
            result = result * 17 + GetParamHashCode(LogType)
            result = result * 17 + LogStart.GetHashCode
            result = result * 17 + LogEnd.GetHashCode
            result = result * 17 + GetParamHashCode(Executer)
            result = result * 17 + GetParamHashCode(Title)
            result = result * 17 + Limit.GetHashCode
            Return result
        End Get
    End Property

    Private Shared Function GetParamHashCode(ByVal param As String) As Integer
        If String.IsNullOrWhiteSpace(param) Then
            Return 0
        Else
            Return param.GetHashCode
        End If
    End Function

    Public ReadOnly Property CanContinue As Boolean Implements IQueryContinuable.CanContinue
        Get
            ' Changing any filter after a page (for example, setting LogType from "" to "block")
            ' changes the hash, and the next NextAsync then restarts from the first page.
            Return Not String.IsNullOrEmpty(lecontinue) AndAlso paramhashcodelast = ParametersHashCode
        End Get
    End Property

    Public Async Function QueryAsync(token As Threading.CancellationToken) As Task(Of ObjectModel.ReadOnlyCollection(Of LogEventEntry))
        ' State is cleared before the request, so if the request throws, CanContinue stays False.
        lecontinue = ""
        paramhashcodelast = 0
        Dim query As Newtonsoft.Json.Linq.JToken = Await lesite.BaseClient.GetAsync(lesite.ApiUri, "get-logs", "query", GetParameters(False), token)
        ' The last page has no continue object, which leaves lecontinue empty.
        lecontinue = CStr(query("continue")?("lecontinue"))
        paramhashcodelast = ParametersHashCode
        lesite.ManuallyUpdateInfo(query)
        Return JsonConvert.DeserializeObject(Of ObjectModel.ReadOnlyCollection(Of LogEventEntry))(query("query")("logevents").ToString, lesite.DefaultSerializerSettings)
    End Function

    Public Async Function QueryAsync() As Task(Of ObjectModel.ReadOnlyCollection(Of LogEventEntry))
        Return Await QueryAsync(Threading.CancellationToken.None)
    End Function

    Public Async Function NextAsync(token As Threading.CancellationToken) As Task(Of ObjectModel.ReadOnlyCollection(Of LogEventEntry))
        ' With no token or with changed filters, this silently returns a fresh first page instead
        ' of a continuation.
        If Not CanContinue Then Return Await QueryAsync(token)
        Dim query As Newtonsoft.Json.Linq.JToken = Await lesite.BaseClient.GetAsync(lesite.ApiUri, "get-logs-continued", "query", GetParameters(True), token)
        lecontinue = CStr(query("continue")?("lecontinue"))
        paramhashcodelast = ParametersHashCode
        Return JsonConvert.DeserializeObject(Of ObjectModel.ReadOnlyCollection(Of LogEventEntry))(query("query")("logevents").ToString, lesite.DefaultSerializerSettings)
    End Function

    Public Async Function NextAsync() As Task(Of ObjectModel.ReadOnlyCollection(Of LogEventEntry))
        Return Await NextAsync(Threading.CancellationToken.None)
    End Function

End Class
End Namespace
