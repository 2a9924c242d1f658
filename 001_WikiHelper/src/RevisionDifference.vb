' Holds a diff between two revisions as read by Json.NET. From, to and body are marked required,
' so reading an object that lacks any of them, or holds it as null, throws a
' JsonSerializationException instead of leaving defaults.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)>
Public Class RevisionDifference
    <JsonProperty("from")>
    <JsonRequired>
    Private fromrev As Integer
    <JsonProperty("to")>
    <JsonRequired>
    Private torev As Integer
    <JsonProperty("body")>
    <JsonRequired>
    Private body As String
    ''' <summary>
    ''' 原修订的修订Id值。
    ''' </summary>
    Public ReadOnly Property FromRevision As Integer
        Get
            Return Me.fromrev
        End Get
    End Property
    ''' <summary>
    ''' 新修订的修订Id值。
    ''' </summary>
    Public ReadOnly Property ToRevision As Integer
        Get
            Return Me.torev
        End Get
    End Property
    ''' <summary>
    ''' 获取两个指定修订之间的内容差异
    ''' </summary>
    Public ReadOnly Property Content As String
        Get
            Return Me.body
        End Get
    End Property
End Class
