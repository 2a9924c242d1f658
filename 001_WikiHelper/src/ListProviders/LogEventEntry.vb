' Holds one log event that Json.NET deserializes and exposes each field through a read-only
' property. With OptIn member serialization, only the private fields marked JsonProperty are
' filled, and a name given in the attribute is the JSON key for that field. No property has a
' setter, so values come only from deserialization. Fields whose key is absent keep their
' defaults: zero ids, Nothing strings and the default DateTimeOffset.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Collections.ObjectModel

Namespace ListProviders
<JsonObject(MemberSerialization.OptIn)>
Public Class LogEventEntry
    <JsonProperty>
    Dim user As String
    <JsonProperty>
    Dim userid As Integer
    <JsonProperty("comment")>
    Dim logcomment As String
    <JsonProperty("parsedcomment")>
    Dim logparsedcomment As String
    <JsonProperty("timestamp")>
    Dim timestamp As DateTimeOffset
    <JsonProperty("logid")>
    Dim logid As Integer
    <JsonProperty("type")>
    Dim log_type As String
    <JsonProperty("action")>
    Dim log_action As String
    ''' <summary>
    ''' Each parameter value stays an untyped JToken, so entries of any JSON shape deserialize, and
    ''' callers must convert each value by key through Parameters.
    ''' </summary>
    <JsonProperty>
    Dim params As ReadOnlyDictionary(Of String, JToken)
    <JsonProperty("title")>
    Dim pagetitle As String
    <JsonProperty("pageid")>
    Dim pid As Integer
    ReadOnly Property Id As Integer
        Get
            Return logid
        End Get
    End Property
    ReadOnly Property Title As String
        Get
            Return pagetitle
        End Get
    End Property
    ReadOnly Property Parameters As ReadOnlyDictionary(Of String, JToken)
        Get
            Return params
        End Get
    End Property
    ReadOnly Property LogType As String
        Get
            Return log_type
        End Get
    End Property
    ReadOnly Property LogAction As String
        Get
            Return log_action
        End Get
    End Property
    ReadOnly Property Executer As String
        Get
            Return user
        End Get
    End Property
    ReadOnly Property Uid As Integer
        Get
            Return userid
        End Get
    End Property
    ReadOnly Property [Date] As DateTimeOffset
        Get
            Return timestamp
        End Get
    End Property
    ReadOnly Property Comment As String
        Get
            Return logcomment
        End Get
    End Property
    ReadOnly Property ParsedComment As String
        Get
            Return logparsedcomment
        End Get
    End Property
    ReadOnly Property PageId As Integer
        Get
            Return pid
        End Get
    End Property
End Class
End Namespace
