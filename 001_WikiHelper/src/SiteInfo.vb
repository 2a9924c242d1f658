' Holds a wiki's site information as Json.NET reads it from a MediaWiki API reply, and exposes
' each value through a read-only property. Opt-in serialization fills only the members marked with
' JsonProperty, so a key missing from the reply leaves its field at the type default: Nothing,
' False or 0. The time offset arrives as minutes and becomes a TimeSpan as it is set.
Option Strict On

Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)> Public Class SiteInfo
    <JsonProperty("logo")> Private logourl As String
    <JsonProperty("generator")> Private mwver As String
    <JsonProperty("legaltitlechars")> Private legaltitlec As String
    <JsonProperty("invalidusernamechars")> Private invalidusernamec As String
    <JsonProperty("readonly")> Private sitereadonly As Boolean
    <JsonProperty> Private writeapi As Boolean
    <JsonProperty("articlepath")> Private artpath As String
    <JsonProperty("server")> Private serverpath As String
    <JsonProperty> Private sitename As String
    <JsonProperty> Private wikiid As String
    ''' <summary>
    ''' Both sizes are kept exactly as the reply gives them, with no unit conversion, and are 0 when
    ''' the key is absent.
    ''' </summary>
    <JsonProperty("maxuploadsize")> Private uploadsize As Integer
    <JsonProperty("minuploadchunksize")> Private uploadchunksize As Integer
    <JsonProperty("favicon")> Private iconuri As Uri
    ''' <summary>
    ''' Write-only so Json.NET can pass in the minutes during deserialization while callers see only
    ''' TimeOffset; 480 becomes a span of 8 hours, and -330 becomes minus 5 hours 30 minutes.
    ''' </summary>
    <JsonProperty("timeoffset")>
    Private WriteOnly Property TOffset As Integer
        Set(value As Integer)
            toffsetspan = New TimeSpan(hours:=0, minutes:=value, seconds:=0)
        End Set
    End Property

    ''' <summary>
    ''' Set only through TOffset, since this field has no JsonProperty of its own; it stays
    ''' TimeSpan.Zero when the reply has no timeoffset key.
    ''' </summary>
    Private toffsetspan As TimeSpan
    Public ReadOnly Property Logo() As String
        Get
            Return logourl
        End Get
    End Property

    Public ReadOnly Property MediaWikiVersion() As String
        Get
            Return mwver
        End Get
    End Property

    Public ReadOnly Property LegalTitleExpression() As String
        Get
            Return legaltitlec
        End Get
    End Property

    Public ReadOnly Property InvalidUserNameExpression() As String
        Get
            Return invalidusernamec
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return sitereadonly
        End Get
    End Property

    Public ReadOnly Property WriteApiEnabled() As Boolean
        Get
            Return writeapi
        End Get
    End Property

    Public ReadOnly Property ArticlePath() As String
        Get
            Return artpath
        End Get
    End Property

    Public ReadOnly Property Server() As String
        Get
            Return serverpath
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return sitename
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return wikiid
        End Get
    End Property

    Public ReadOnly Property MaxUploadSize() As Integer
        Get
            Return uploadsize
        End Get
    End Property

    Public ReadOnly Property MinUploadChunkSize() As Integer
        Get
            Return uploadchunksize
        End Get
    End Property

    Public ReadOnly Property Favicon() As Uri
        Get
            Return iconuri
        End Get
    End Property

    Public ReadOnly Property TimeOffset() As TimeSpan
        Get
            Return toffsetspan
        End Get
    End Property
End Class
