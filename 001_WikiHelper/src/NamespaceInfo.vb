' Holds a namespace's configured name and canonical name, which Json.NET reads from the JSON
' fields name and canonical; with opt-in serialization only these two marked fields are bound, and
' the properties just return them.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class NamespaceInfo
    ''' <summary>
    ''' 获取命名空间的用户设置名称。
    ''' </summary>
    <JsonProperty("name")>
    Private nsname As String
    ''' <summary>
    ''' 获取命名空间的默认名称。
    ''' </summary>
    <JsonProperty>
    Private canonical As String
    ''' <summary>
    ''' 获取当前命名空间的实际名称。
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Me.nsname
        End Get
    End Property
    ''' <summary>
    ''' 获取当前命名空间的默认名称。
    ''' </summary>
    Public ReadOnly Property DefaultName As String
        Get
            Return Me.canonical
        End Get
    End Property
End Class
