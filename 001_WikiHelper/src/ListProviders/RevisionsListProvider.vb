' Builds MediaWiki query requests for page revisions, sends them through the site's client and
' turns the JSON answer into Revision objects, and can fetch the pages that follow. Either
' GetRevisionsAsync overload builds the parameters. QueryAsync then sends them and stores three
' things: the continue value, a hash of the filter properties and the parameter dictionary itself.
' ParseDataAsync reads query.pages from the answer. NextAsync resends that stored dictionary with
' the stored continue value, so it only does anything after a GetRevisionsAsync call and while
' CanContinue holds. This state lives on the instance, so calls that overlap share it and
' overwrite it.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace ListProviders
Public Class RevisionsListProvider
    Implements IQueryContinuable
    Private Const RvProp As String = "ids|timestamp|flags|comment|user|userid|parsedcomment|userid|size|tags"
    ''' <summary>
    ''' Default page size of 20. It is sent as rvlimit only when list options apply and UseMaxLimit
    ''' is off.
    ''' </summary>
    Private rvlimit As Integer = 20
    Private rvcontinue As String
    ''' <summary>
    ''' Hash of the filter properties, taken right after the last request. CanContinue compares it
    ''' with the current hash, so changing a filter ends continuation.
    ''' </summary>
    Private lastparamhash As Double
    ''' <summary>
    ''' The same dictionary that was sent last. NextAsync adds rvcontinue to it and sends it again,
    ''' so it keeps the parameters of the first request in the chain.
    ''' </summary>
    Private lastquery As Dictionary(Of String, String)
    Private site As WikiSite
    Public Property Limit As Integer
        Get
            Return Me.rvlimit
        End Get
        Set(value As Integer)
            ' Zero and negative sizes are refused. The setter checks no upper bound, and
            ' UseMaxLimit takes the place of this value when it is set.
            If value <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If
            Me.rvlimit = value
        End Set
    End Property
    Public Property UseMaxLimit As Boolean
    Public Property RevisionStart As Date
    Public Property RevisionEnd As Date
    Public Property StartId As Integer
    Public Property EndId As Integer
    Public Property IncludeUser As String
    Public Property ExcludeUser As String
    Public Sub New(site As WikiSite)
        Me.site = site
    End Sub
    ''' <summary>
    ''' MediaWiki takes the list options (limit, dates, ids, users) only for a single page: with
    ''' several titles or with revision ids it refuses them (invalidparammix).
    ''' </summary>
    Private ReadOnly Property CurrentParameters(listOptions As Boolean) As Dictionary(Of String, String)
        Get
            Dim params As New Dictionary(Of String, String) From {
                    {"prop", "revisions"},
                    {"rvprop", RvProp}
                }
            If Not listOptions Then Return params
            ' User names that match the site's invalid-name expression are silently left out
            ' instead of being sent.
            Dim userNameRegex As New Regex(Me.site.CurrentSiteInfo.InvalidUserNameExpression)
            ' With UseMaxLimit the literal max is sent in place of Limit.
            params.Add("rvlimit", If(Me.UseMaxLimit, "max", rvlimit.ToString()))
            ' A date left at its default, Date.MinValue, is not sent.
            If RevisionStart > Date.MinValue Then
                params.Add("rvstart", ToIsoTimestamp(RevisionStart))
            End If
            If RevisionEnd > Date.MinValue Then
                params.Add("rvend", ToIsoTimestamp(RevisionEnd))
            End If
            ' Ids of zero or less count as unset, so the default 0 values are never sent.
            If StartId > 0 Then
                params.Add("rvstartid", StartId.ToString)
            End If
            If EndId > 0 Then
                params.Add("rvendid", EndId.ToString())
            End If
            If Not String.IsNullOrEmpty(IncludeUser) AndAlso Not userNameRegex.IsMatch(IncludeUser) Then
                params.Add("rvuser", IncludeUser)
            End If
            If Not String.IsNullOrEmpty(ExcludeUser) AndAlso Not userNameRegex.IsMatch(ExcludeUser) Then
                params.Add("rvexcludeuser", ExcludeUser)
            End If
            Return params
        End Get
    End Property
    ''' <summary>
    ''' Covers only the six filters. A change to Limit or UseMaxLimit therefore keeps CanContinue
    ''' true, and NextAsync goes on with the limit already stored in lastquery. The two Date
    ''' arguments do not fit the Integer overload, so the ParamArray overload with base 13 and
    ''' multiplier 27 is used.
    ''' </summary>
    Private ReadOnly Property ParametersHashCode As Double Implements IQueryContinuable.ParametersHashCode
        Get
            Return ComputeHashForParams(RevisionStart, RevisionEnd, StartId, EndId, IncludeUser, ExcludeUser)
        End Get
    End Property
    Public ReadOnly Property CanContinue As Boolean Implements IQueryContinuable.CanContinue
        Get
            ' False when the last answer held no rvcontinue, which leaves the field Nothing. Also
            ' false when a filter property changed since that answer.
            Return Not String.IsNullOrEmpty(Me.rvcontinue) AndAlso Me.lastparamhash = Me.ParametersHashCode
        End Get
    End Property
    <JsonObject>
    Private Class RevisionQueryResult
        ''' <summary>
        ''' Json.NET matches these case-insensitively to the missing, title and revisions fields of
        ''' each page.
        ''' </summary>
        Public Property Missing As Boolean
        Public Property Title As String
        Public Property Revisions As ReadOnlyCollection(Of Revision)
    End Class
    ''' <summary>
    ''' Fetches the page after the last one with the query that got it; empty when there is none.
    ''' </summary>
    Public Async Function NextAsync(token As CancellationToken) As Task(Of ReadOnlyCollection(Of Revision))
        ' Also returns an empty collection, without a request, before any query has been made,
        ' because rvcontinue is then Nothing.
        If Not CanContinue Then Return New ReadOnlyCollection(Of Revision)(New List(Of Revision))
        ' Overwrites any rvcontinue left from the previous step in the stored dictionary.
        lastquery("rvcontinue") = rvcontinue
        Return Await QueryAsync(lastquery, token)
    End Function
    ''' <summary>
    ''' Sends a query and keeps it with the answer's continue value for NextAsync.
    ''' </summary>
    Private Async Function QueryAsync(params As Dictionary(Of String, String), token As CancellationToken) As Task(Of ReadOnlyCollection(Of Revision))
        Dim data = Await Me.site.BaseClient.GetAsync(Me.site.ApiUri, "get-revision", "query", ToReadOnlyDictionary(params), token)
        ' The null-conditional read gives Nothing when the answer has no continue object, which
        ' ends the chain.
        Me.rvcontinue = CStr(data("continue")?("rvcontinue"))
        Me.lastparamhash = Me.ParametersHashCode
        ' State is saved before parsing, so a parse error still leaves the new continue value in
        ' place.
        Me.lastquery = params
        Return Await Me.ParseDataAsync(data)
    End Function
    Public Async Function GetRevisionsAsync(token As CancellationToken, ParamArray pageNames As String()) As Task(Of ReadOnlyCollection(Of Revision))
        If pageNames Is Nothing Then
            Throw New ArgumentNullException(NameOf(pageNames))
        End If
        Dim result As New List(Of Revision)
        If pageNames.Length = 0 Then
            Return New ReadOnlyCollection(Of Revision)(result)
        End If
        ' List options are sent only when exactly one name is not blank. For A, a blank and B the
        ' count is 2, so they are left out; for A and an empty string the count is 1, so they are
        ' sent.
        Dim params = Me.CurrentParameters(pageNames.Count(Function(name) Not String.IsNullOrWhiteSpace(name)) = 1)
        ' Blank names are dropped here too. If every name is blank, titles is empty and the
        ' request is still sent.
        params.Add("titles", CombineValue(pageNames))
        Return Await Me.QueryAsync(params, token)
    End Function
    Public Async Function GetRevisionsAsync(token As CancellationToken, ParamArray revIds As Integer()) As Task(Of ReadOnlyCollection(Of Revision))
        If revIds Is Nothing Then
            Throw New ArgumentNullException(NameOf(revIds))
        End If
        Dim result As New List(Of Revision)
        If revIds.Length = 0 Then
            Return New ReadOnlyCollection(Of Revision)(result)
        End If
        ' With revids the filters are never sent, whatever the properties hold.
        Dim params = Me.CurrentParameters(False)
        params.Add("revids", CombineValue(revIds))
        Return Await Me.QueryAsync(params, token)
    End Function
    ''' <summary>
    ''' Expects query.pages to be a JSON array; missing pages are logged and left out of the result,
    ''' and a page with no revision inside the filters adds none.
    ''' </summary>
    Private Async Function ParseDataAsync(dataToken As JToken) As Task(Of ReadOnlyCollection(Of Revision))
        Dim pagesJson = dataToken("query")("pages").ToString()
        Dim result = New List(Of Revision)()
        ' Deserializing runs on the thread pool, so a large pages array does not hold the caller's
        ' thread.
        Dim queryPages = Await Task.Run(Function()
                                            Return JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of RevisionQueryResult))(pagesJson)
                                        End Function)
        For Each page In queryPages
            If page.Missing Then
                My.Application.Log.WriteEntry(page.Title & "页面不存在。")
                Continue For
            End If
            ' Revisions from all pages are appended in the order the pages arrive.
            If page.Revisions IsNot Nothing Then result.AddRange(page.Revisions)
        Next
        Return result.AsReadOnly()
    End Function
End Class
End Namespace
