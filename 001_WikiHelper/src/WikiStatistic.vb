Imports Newtonsoft.Json
''' <summary>
''' OptIn means only fields marked JsonProperty are read or written; the public properties are
''' ignored by the serializer.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class WikiStatistic
    ''' <summary>
    ''' The JSON key comes from PropertyName, so renaming this field keeps the mapping.
    ''' </summary>
    <JsonProperty(PropertyName:="pages")> Private pagestat As Int32
    <JsonProperty(PropertyName:="articles")> Private artstat As Int32
    ''' <summary>
    ''' Without PropertyName, the field name is the JSON key, so renaming it breaks mapping.
    ''' </summary>
    <JsonProperty> Private edits As Int32
    <JsonProperty> Private users As Int32
    <JsonProperty> Private activeusers As Int32
    ''' <summary>
    ''' Counts missing from the JSON stay 0.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Total pages in wiki
    ''' </summary>
    Public ReadOnly Property TotalPages As Int32
        Get
            Return pagestat
        End Get
    End Property
    ''' <summary>
    ''' Total content pages in wiki
    ''' </summary>
    Public ReadOnly Property ArticlesCount As Int32
        Get
            Return artstat
        End Get
    End Property
    ''' <summary>
    ''' Total edits in wiki
    ''' </summary>
    Public ReadOnly Property TotalEdits As Int32
        Get
            Return edits
        End Get
    End Property
    ''' <summary>
    ''' Total registered users
    ''' </summary>
    Public ReadOnly Property TotalUsers As Int32
        Get
            Return users
        End Get
    End Property
    ''' <summary>
    ''' Active users
    ''' </summary>
    Public ReadOnly Property ActiveUsersCount As Int32
        Get
            Return activeusers
        End Get
    End Property
End Class
