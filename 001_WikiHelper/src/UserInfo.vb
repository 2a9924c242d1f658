' Holds one user's account details as Json.NET reads them from a MediaWiki API user-info reply,
' and exposes them as read-only members. Opt-in serialization fills only the marked members. Some
' keys go through write-only properties, which either accept two key names for one field or turn a
' string into a number or date with a fallback. Keys missing from the reply leave fields at their
' type defaults.
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)> Public Class UserInfo
    ''' <summary>
    ''' With no name given, Json.NET matches the property name case-insensitively, so a "userid" key
    ''' lands here. The "id" key feeds the same field below, and whichever of the two is read last
    ''' wins.
    ''' </summary>
    <JsonProperty>
    Private WriteOnly Property UserId As Integer
        Set(value As Integer)
            uid = value
        End Set
    End Property

    Private uid As Integer
    <JsonProperty("id")>
    Private WriteOnly Property CurrentUid As Integer
        Set(value As Integer)
            uid = value
        End Set
    End Property

    <JsonProperty("name")> Private userName As String
    <JsonProperty("groups")> Private groupNames As ReadOnlyCollection(Of String)
    <JsonProperty> Private rights As ReadOnlyCollection(Of String)
    <JsonProperty("editcount")> Private edits As Integer
    <JsonProperty> Private centralids As ReadOnlyDictionary(Of String, Integer)
    ''' <summary>
    ''' Has no JsonProperty of its own and is set only through WatchListUnreadCount, so it stays 0
    ''' when the reply has no unreadcount.
    ''' </summary>
    Private unreadmsgcount As Integer
    ''' <summary>
    ''' Like the user id, the registration date can arrive under either "registrationdate" or
    ''' "registration", and both keys write regdate.
    ''' </summary>
    <JsonProperty("registrationdate")>
    Private WriteOnly Property CurrentRegDate As DateTimeOffset
        Set(value As DateTimeOffset)
            regdate = value
        End Set
    End Property

    <JsonProperty("registration")> Private regdate As DateTimeOffset
    <JsonProperty("unreadcount")>
    Private WriteOnly Property WatchListUnreadCount As String
        Set(value As String)
            ' A value that is not a plain integer, for example "1000+", is stored as 1001 instead
            ' of failing deserialization.
            Dim count As Integer
            If Integer.TryParse(value, count) Then
                unreadmsgcount = count
            Else
                unreadmsgcount = 1001
            End If
        End Set
    End Property

    <JsonProperty("anon")> Private isanon As Boolean
    <JsonProperty> Private messages As Boolean
    <JsonProperty> Private blockid As Integer
    <JsonProperty("blockedby")> Private bby As String
    <JsonProperty("blockedbyid")> Private bbyid As Integer
    <JsonProperty("blockedtimestamp")> Private btimestamp As DateTimeOffset
    <JsonProperty("blockreason")> Private whytoblock As String
    <JsonProperty("blockexpiry")>
    Private WriteOnly Property BlockExpiryString As String
        Set(value As String)
            ' Text that does not parse as a date, for example "infinity", becomes
            ' DateTimeOffset.MaxValue, so a comparison with the current time treats the block as
            ' never ending. A missing key leaves the default MinValue.
            Dim time As DateTimeOffset
            If DateTimeOffset.TryParse(value, time) Then
                bexpiry = time
            Else
                bexpiry = DateTimeOffset.MaxValue
            End If
        End Set
    End Property

    Private bexpiry As DateTimeOffset
    <JsonProperty> Private emailable As Boolean
    Public ReadOnly Property Id() As Integer
        Get
            Return uid
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return userName
        End Get
    End Property

    Public Function IsInGroup(ByVal groupName As String) As Boolean
        ' groupNames is Nothing when the reply has no groups, and this then throws
        ' NullReferenceException. HasRight and GetCentralId depend on rights and centralids in the
        ' same way.
        Return groupNames.Contains(groupName)
    End Function

    Public Function HasRight(ByVal rightName As String) As Boolean
        Return rights.Contains(rightName)
    End Function

    Public Function CanPatrol() As Boolean
        Return HasRight("patrol")
    End Function

    Public ReadOnly Property EditCount() As Integer
        Get
            Return edits
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 both for an absent key and for a key stored as 0, so callers cannot tell these two
    ''' cases apart.
    ''' </summary>
    Public Function GetCentralId(ByVal id As String) As Integer
        If Not centralids.ContainsKey(id) Then
            Return 0
        End If
        Return centralids(id)
    End Function

    Public ReadOnly Property UnreadCount() As Integer
        Get
            Return unreadmsgcount
        End Get
    End Property

    Public ReadOnly Property RegistrationDate() As DateTimeOffset
        Get
            Return regdate
        End Get
    End Property

    Public ReadOnly Property IsAnonymous() As Boolean
        Get
            Return isanon
        End Get
    End Property

    Public ReadOnly Property HasMessages() As Boolean
        Get
            Return messages
        End Get
    End Property

    Public ReadOnly Property IsBlocked() As Boolean
        Get
            ' A missing blockid key leaves 0, which reads as not blocked.
            Return blockid > 0
        End Get
    End Property

    Public ReadOnly Property BlockedBy() As String
        Get
            Return bby
        End Get
    End Property

    Public ReadOnly Property BlockedById() As Integer
        Get
            Return bbyid
        End Get
    End Property

    Public ReadOnly Property BlockedAt() As DateTimeOffset
        Get
            Return btimestamp
        End Get
    End Property

    Public ReadOnly Property BlockReason() As String
        Get
            Return whytoblock
        End Get
    End Property

    Public ReadOnly Property BlockExpiry() As DateTimeOffset
        Get
            Return bexpiry
        End Get
    End Property

    Public ReadOnly Property IsEmailAvailable() As Boolean
        Get
            Return emailable
        End Get
    End Property

    Public ReadOnly Property Groups() As ReadOnlyCollection(Of String)
        Get
            Return groupNames
        End Get
    End Property
End Class
