' Maps entries of the wiki's recent-changes list into two read-only types that share
' IRecentChangeEntry: RecentChangeLogEntry for log actions and RecentChangeEntry for edits.
' Newtonsoft.Json fills only the private fields that carry JsonProperty. Each property then hands
' back one field, or a value derived from fields, such as the length change. A key missing from
' the JSON leaves its field at the type default: 0, False or Nothing. The hidden members at the
' end format values as text for display.
Imports Newtonsoft.Json
Namespace ListProviders
''' <summary>
''' With OptIn, the public properties are ignored by the serializer. A new field is read from the
''' JSON only if it also gets a JsonProperty attribute.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class RecentChangeLogEntry
    Implements IRecentChangeEntry

    ''' <summary>
    ''' A bare JsonProperty binds the JSON key spelled like the field itself, such as "ns", "revid"
    ''' or "old_revid". Renaming such a field changes the key it reads.
    ''' </summary>
    <JsonProperty>
    Private ns As Integer
    <JsonProperty("title")>
    Private pagetitle As String
    <JsonProperty("pageid")>
    Private pid As Integer
    <JsonProperty>
    Private revid As Integer
    <JsonProperty>
    Private old_revid As Integer
    <JsonProperty>
    Private rcid As Integer
    <JsonProperty("user")>
    Private username As String
    <JsonProperty("userid")>
    Private useridvalue As Integer
    <JsonProperty("comment")>
    Private logcomment As String
    <JsonProperty("parsedcomment")>
    Private logparsedcomment As String
    ''' <summary>
    ''' True only when the response carries the key with a true value. When the key is missing, the
    ''' field stays False.
    ''' </summary>
    <JsonProperty>
    Private unpatrolled As Boolean
    <JsonProperty>
    Private timestamp As DateTimeOffset
    <JsonProperty("logid")>
    Private log_id As Integer
    <JsonProperty("logtype")>
    Private log_type As String
    <JsonProperty("logaction")>
    Private log_action As String
    ''' <summary>
    ''' Values are kept as raw JToken, so callers convert each entry to whatever type they expect.
    ''' </summary>
    <JsonProperty>
    Private logparams As ObjectModel.ReadOnlyDictionary(Of String, Newtonsoft.Json.Linq.JToken)

    Public ReadOnly Property [Date] As DateTimeOffset Implements IRecentChangeEntry.Date
        Get
            Return timestamp
        End Get
    End Property

    ''' <summary>
    ''' A constant False lets code that only holds an IRecentChangeEntry tell log entries from edits
    ''' without a type check.
    ''' </summary>
    Public ReadOnly Property IsEdit As Boolean Implements IRecentChangeEntry.IsEdit
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' This is the recent-change id, not the log id. LogId is exposed separately.
    ''' </summary>
    Public ReadOnly Property Id As Integer Implements IRecentChangeEntry.Id
        Get
            Return rcid
        End Get
    End Property

    Public ReadOnly Property PageId As Integer Implements IRecentChangeEntry.PageId
        Get
            Return pid
        End Get
    End Property

    Public ReadOnly Property RevisionId As Integer Implements IRecentChangeEntry.RevisionId
        Get
            Return revid
        End Get
    End Property

    Public ReadOnly Property OldRevisionId As Integer Implements IRecentChangeEntry.OldRevisionId
        Get
            Return old_revid
        End Get
    End Property

    Public ReadOnly Property IsUnpatrolled As Boolean Implements IRecentChangeEntry.IsUnpatrolled
        Get
            Return unpatrolled
        End Get
    End Property

    Public ReadOnly Property Title As String Implements IRecentChangeEntry.Title
        Get
            Return pagetitle
        End Get
    End Property

    Public ReadOnly Property NamespaceIndex As Integer Implements IRecentChangeEntry.NamespaceIndex
        Get
            Return ns
        End Get
    End Property

    Public ReadOnly Property User As String Implements IRecentChangeEntry.User
        Get
            Return username
        End Get
    End Property

    Public ReadOnly Property UserId As Integer Implements IRecentChangeEntry.UserId
        Get
            Return useridvalue
        End Get
    End Property

    Public ReadOnly Property Comment As String Implements IRecentChangeEntry.Comment
        Get
            Return logcomment
        End Get
    End Property

    Public ReadOnly Property ParsedComment As String Implements IRecentChangeEntry.ParsedComment
        Get
            Return logparsedcomment
        End Get
    End Property

    ''' <summary>
    ''' LogType, LogId, Action and Parameters are not part of the interface, so they can be reached
    ''' only through this class.
    ''' </summary>
    Public ReadOnly Property LogType As String
        Get
            Return log_type
        End Get
    End Property

    Public ReadOnly Property LogId As Integer
        Get
            Return log_id
        End Get
    End Property

    Public ReadOnly Property Action As String
        Get
            Return log_action
        End Get
    End Property

    Public ReadOnly Property Parameters As ObjectModel.ReadOnlyDictionary(Of String, Newtonsoft.Json.Linq.JToken)
        Get
            Return logparams
        End Get
    End Property

End Class

''' <summary>
''' The edit form of a recent-change entry. It carries edit flags, page lengths and tags in place of
''' the log fields.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class RecentChangeEntry
    Implements IRecentChangeEntry

    <JsonProperty>
    Private ns As Integer
    <JsonProperty("title")>
    Private pagetitle As String
    <JsonProperty("pageid")>
    Private pid As Integer
    <JsonProperty>
    Private revid As Integer
    <JsonProperty>
    Private old_revid As Integer
    <JsonProperty>
    Private rcid As Integer
    <JsonProperty("user")>
    Private username As String
    <JsonProperty("userid")>
    Private useridvalue As Integer
    ''' <summary>
    ''' The anon, bot, new, minor and redirect flags are each False unless the response includes
    ''' them.
    ''' </summary>
    <JsonProperty>
    Private anon As Boolean
    <JsonProperty>
    Private bot As Boolean
    <JsonProperty("new")>
    Private isnew As Boolean
    <JsonProperty>
    Private minor As Boolean
    ''' <summary>
    ''' If either length is missing it stays 0, so LengthChanged then equals the other length, or
    ''' its negative.
    ''' </summary>
    <JsonProperty>
    Private oldlen As Integer
    <JsonProperty>
    Private newlen As Integer
    <JsonProperty("timestamp")>
    Private timestampoffset As DateTimeOffset
    <JsonProperty("comment")>
    Private editcomment As String
    <JsonProperty("parsedcomment")>
    Private editparsedcomment As String
    <JsonProperty>
    Private redirect As Boolean
    ''' <summary>
    ''' Stays Nothing when the response has no "tags" key, which is why HasTags checks for Nothing.
    ''' </summary>
    <JsonProperty("tags")>
    Private oritags As ObjectModel.ReadOnlyCollection(Of String)
    <JsonProperty>
    Private unpatrolled As Boolean

    ''' <summary>
    ''' Date returns the value read from the JSON "timestamp" key.
    ''' </summary>
    Public ReadOnly Property [Date] As DateTimeOffset Implements IRecentChangeEntry.Date
        Get
            Return timestampoffset
        End Get
    End Property

    Public ReadOnly Property IsEdit As Boolean Implements IRecentChangeEntry.IsEdit
        Get
            ' A constant True, the counterpart of RecentChangeLogEntry.IsEdit.
            Return True
        End Get
    End Property

    Public ReadOnly Property Id As Integer Implements IRecentChangeEntry.Id
        Get
            Return rcid
        End Get
    End Property

    Public ReadOnly Property NamespaceIndex As Integer Implements IRecentChangeEntry.NamespaceIndex
        Get
            Return ns
        End Get
    End Property

    Public ReadOnly Property Title As String Implements IRecentChangeEntry.Title
        Get
            Return pagetitle
        End Get
    End Property

    Public ReadOnly Property PageId As Integer Implements IRecentChangeEntry.PageId
        Get
            Return pid
        End Get
    End Property

    Public ReadOnly Property RevisionId As Integer Implements IRecentChangeEntry.RevisionId
        Get
            Return revid
        End Get
    End Property

    Public ReadOnly Property OldRevisionId As Integer Implements IRecentChangeEntry.OldRevisionId
        Get
            Return old_revid
        End Get
    End Property

    Public ReadOnly Property User As String Implements IRecentChangeEntry.User
        Get
            Return username
        End Get
    End Property

    Public ReadOnly Property UserId As Integer Implements IRecentChangeEntry.UserId
        Get
            Return useridvalue
        End Get
    End Property

    Public ReadOnly Property IsAnonymous As Boolean
        Get
            Return anon
        End Get
    End Property

    Public ReadOnly Property EditedByBot As Boolean
        Get
            Return bot
        End Get
    End Property

    Public ReadOnly Property IsNewPageCreated As Boolean
        Get
            Return isnew
        End Get
    End Property

    Public ReadOnly Property IsMinorEdit As Boolean
        Get
            Return minor
        End Get
    End Property

    Public ReadOnly Property LengthChanged As Integer
        Get
            ' Example: oldlen 1200 and newlen 1150 give -50. An entry with oldlen 0 and newlen 300
            ' gives 300.
            Return newlen - oldlen
        End Get
    End Property

    Public ReadOnly Property Comment As String Implements IRecentChangeEntry.Comment
        Get
            Return editcomment
        End Get
    End Property

    Public ReadOnly Property ParsedComment As String Implements IRecentChangeEntry.ParsedComment
        Get
            Return editparsedcomment
        End Get
    End Property

    Public ReadOnly Property IsRedirect As Boolean
        Get
            Return redirect
        End Get
    End Property

    Public ReadOnly Property Tags As ObjectModel.ReadOnlyCollection(Of String)
        Get
            Return oritags
        End Get
    End Property

    Public ReadOnly Property IsUnpatrolled As Boolean Implements IRecentChangeEntry.IsUnpatrolled
        Get
            Return unpatrolled
        End Get
    End Property

#Region "Internal Properties"
    ''' <summary>
    ''' EditorBrowsable Never only hides these members from IntelliSense. They stay public and can
    ''' still be called or bound to.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public ReadOnly Property HasTags As Boolean
        Get
            ' A Nothing list and an empty list both count as having no tags.
            Return Tags IsNot Nothing AndAlso Tags.Count <> 0
        End Get
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public ReadOnly Property LengthChangedString As String
        Get
            Dim change As Integer = LengthChanged
            ' Only positive values get an explicit "+": 50 gives "+50", 0 gives "0" and -50 gives
            ' "-50". Invariant culture keeps the sign and digits the same whatever the current
            ' culture is.
            If change > 0 Then Return "+" & change.ToString(Globalization.CultureInfo.InvariantCulture) Else Return change.ToString(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public ReadOnly Property TagString As String
        Get
            ' Returns an empty string, not Nothing, when there are no tags, so callers can use the
            ' result directly as text.
            If Not HasTags Then Return ""
            Dim tagText As String = ""
            For Each tag In Tags
                ' Each tag name is followed by a space: tags a and b give "a b ".
                tagText &= tag & " "
            Next
            Return tagText
        End Get
    End Property
#End Region
End Class
End Namespace
