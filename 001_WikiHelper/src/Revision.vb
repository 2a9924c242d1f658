' Holds one revision as Json.NET reads it from a MediaWiki revision object. Opt-in serialization
' binds only the marked private fields, and each read-only property returns one of them.
' RevisionsListProvider deserializes these in bulk from each page's revisions array. A field
' absent from the JSON keeps its type's default, so a property can return 0, False or Nothing when
' the request did not ask for that field.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class Revision
    ''' <summary>
    ''' An unnamed JsonProperty binds by field name, here revid. The same holds for minor, user,
    ''' userid, timestamp and diff.
    ''' </summary>
    <JsonProperty>
    Private revid As Integer
    ''' <summary>
    ''' Bound to the JSON parentid field.
    ''' </summary>
    <JsonProperty("parentid")>
    Private lastrevid As Integer
    <JsonProperty>
    Private minor As Boolean
    <JsonProperty>
    Private user As String
    <JsonProperty>
    Private userid As Integer
    ''' <summary>
    ''' DateTimeOffset keeps the offset given in the timestamp, so a trailing Z yields an offset of
    ''' zero.
    ''' </summary>
    <JsonProperty>
    Private timestamp As DateTimeOffset
    <JsonProperty("comment")>
    Private revcomment As String
    <JsonProperty("parsedcomment")>
    Private pcomment As String
    <JsonProperty("size")>
    Private revsize As Integer
    <JsonProperty("tags")>
    Private revtags As ReadOnlyCollection(Of String)
    ''' <summary>
    ''' Left Nothing unless the revision object has a diff member. When that member is present it
    ''' must hold from, to and body, or reading fails.
    ''' </summary>
    <JsonProperty>
    Private diff As RevisionDifference
    ''' <summary>
    ''' 获取当前修订的Id值。
    ''' </summary>
    Public ReadOnly Property Id As Integer
        Get
            Return Me.revid
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订的父修订Id值。
    ''' </summary>
    Public ReadOnly Property ParentId As Integer
        Get
            Return Me.lastrevid
        End Get
    End Property
    ''' <summary>
    ''' 指示当前修订是否是一个小编辑。
    ''' </summary>
    Public ReadOnly Property IsMinorEdit As Boolean
        Get
            Return Me.minor
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订的执行者名称。
    ''' </summary>
    Public ReadOnly Property Editor As String
        Get
            Return Me.user
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订执行者的Uid。
    ''' </summary>
    Public ReadOnly Property Uid As Integer
        Get
            Return Me.userid
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订的时间戳。
    ''' </summary>
    Public ReadOnly Property [Date] As DateTimeOffset
        Get
            Return Me.timestamp
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订的字节大小。
    ''' </summary>
    Public ReadOnly Property Size As Integer
        Get
            Return Me.revsize
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订的编辑用户输入的注释。
    ''' </summary>
    Public ReadOnly Property Comment As String
        Get
            Return Me.revcomment
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订的编辑用户输入的注释的Html形式（经过转换）。
    ''' </summary>
    Public ReadOnly Property ParsedComment As String
        Get
            Return Me.pcomment
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订的修订标记。
    ''' </summary>
    Public ReadOnly Property Tags As ReadOnlyCollection(Of String)
        Get
            Return Me.revtags
        End Get
    End Property
    ''' <summary>
    ''' 获取当前修订相对于指定修订的差异信息。
    ''' </summary>
    Public ReadOnly Property Difference As RevisionDifference
        Get
            Return Me.diff
        End Get
    End Property
End Class
