' Represents one log-type recent change as an IRecentChangeEntry, together with log details such
' as type, executer, action, up to two targets with their trailing text, and a reason. Most
' interface members are Private read-only properties over private fields, so other code reaches
' them only through an IRecentChangeEntry reference. IsEdit and IsUnpatrolled stay public. The log
' details are public read/write properties that the caller fills after construction.
' IsReasonNotEmpty is computed from Reason, and the source RecentChangeLogEntry can be kept in
' OriginalData.
Imports WikiHelper.ListProviders

Public Class LogViewEntry
    Implements IRecentChangeEntry

    ''' <summary>
    ''' Backs the interface Date member. It is separate storage from _DateTime, so setting the
    ''' public DateTime property does not change what IRecentChangeEntry.Date returns.
    ''' </summary>
    Private _Date As DateTimeOffset
    Private _Id As Integer
    Private _PageId As Integer
    Private _RevisionId As Integer
    Private _OldRevisionId As Integer
    Private _IsUnpatrolled As Boolean
    Private _Title As String
    Private _NamespaceIndex As Integer
    Private _User As String
    Private _UserId As Integer
    Private _Comment As String
    Private _ParsedComment As String
    Private _LogType As String
    Private _DateTime As DateTimeOffset
    Private _Executer As String
    Private _Action As String
    Private _Target As String
    Private _TextAfterTarget As String
    Private _Reason As String
    Private _IsTargetLinkUnavaliable As Boolean
    Private _SecondTarget As String
    Private _TextAfter2ndTarget As String
    Private _OriginalData As RecentChangeLogEntry

    ''' <summary>
    ''' Leaves every field at its default, so IsUnpatrolled reports False.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The only way to set a field behind an interface member from outside the class, and
    ''' IsUnpatrolled reports the value.
    ''' </summary>
    Public Sub New(unpatrolled As Boolean)
        _IsUnpatrolled = unpatrolled
    End Sub

    ''' <summary>
    ''' Named with a trailing underscore because Date is a Visual Basic keyword. Being Private, it
    ''' is reachable only as IRecentChangeEntry.Date.
    ''' </summary>
    Private ReadOnly Property Date_ As DateTimeOffset Implements WikiHelper.ListProviders.IRecentChangeEntry.Date
        Get
            Return _Date
        End Get
    End Property
    ''' <summary>
    ''' Fixed to False for every instance, marking it as a non-edit entry to code that reads the
    ''' interface.
    ''' </summary>
    ReadOnly Property IsEdit As Boolean Implements WikiHelper.ListProviders.IRecentChangeEntry.IsEdit
        Get
            Return False
        End Get
    End Property
    Private ReadOnly Property Id As Integer Implements WikiHelper.ListProviders.IRecentChangeEntry.Id
        Get
            Return _Id
        End Get
    End Property
    Private ReadOnly Property PageId As Integer Implements WikiHelper.ListProviders.IRecentChangeEntry.PageId
        Get
            Return _PageId
        End Get
    End Property
    Private ReadOnly Property RevisionId As Integer Implements WikiHelper.ListProviders.IRecentChangeEntry.RevisionId
        Get
            Return _RevisionId
        End Get
    End Property
    Private ReadOnly Property OldRevisionId As Integer Implements WikiHelper.ListProviders.IRecentChangeEntry.OldRevisionId
        Get
            Return _OldRevisionId
        End Get
    End Property
    ReadOnly Property IsUnpatrolled As Boolean Implements WikiHelper.ListProviders.IRecentChangeEntry.IsUnpatrolled
        Get
            Return _IsUnpatrolled
        End Get
    End Property
    Private ReadOnly Property Title As String Implements WikiHelper.ListProviders.IRecentChangeEntry.Title
        Get
            Return _Title
        End Get
    End Property
    Private ReadOnly Property NamespaceIndex As Integer Implements WikiHelper.ListProviders.IRecentChangeEntry.NamespaceIndex
        Get
            Return _NamespaceIndex
        End Get
    End Property
    Private ReadOnly Property User As String Implements WikiHelper.ListProviders.IRecentChangeEntry.User
        Get
            Return _User
        End Get
    End Property
    Private ReadOnly Property UserId As Integer Implements WikiHelper.ListProviders.IRecentChangeEntry.UserId
        Get
            Return _UserId
        End Get
    End Property
    Private ReadOnly Property Comment As String Implements WikiHelper.ListProviders.IRecentChangeEntry.Comment
        Get
            Return _Comment
        End Get
    End Property
    Private ReadOnly Property ParsedComment As String Implements WikiHelper.ListProviders.IRecentChangeEntry.ParsedComment
        Get
            Return _ParsedComment
        End Get
    End Property
    ''' <summary>
    ''' Plain pass-through properties with no validation; none of them feeds an interface member.
    ''' </summary>
    Property LogType As String
        Get
            Return _LogType
        End Get
        Set(value As String)
            _LogType = value
        End Set
    End Property
    Property DateTime As DateTimeOffset
        Get
            Return _DateTime
        End Get
        Set(value As DateTimeOffset)
            _DateTime = value
        End Set
    End Property
    Property Executer As String
        Get
            Return _Executer
        End Get
        Set(value As String)
            _Executer = value
        End Set
    End Property
    Property Action As String
        Get
            Return _Action
        End Get
        Set(value As String)
            _Action = value
        End Set
    End Property
    Property Target As String
        Get
            Return _Target
        End Get
        Set(value As String)
            _Target = value
        End Set
    End Property
    Property TextAfterTarget As String
        Get
            Return _TextAfterTarget
        End Get
        Set(value As String)
            _TextAfterTarget = value
        End Set
    End Property
    Property Reason As String
        Get
            Return _Reason
        End Get
        Set(value As String)
            _Reason = value
        End Set
    End Property
    Property IsTargetLinkUnavaliable As Boolean
        Get
            Return _IsTargetLinkUnavaliable
        End Get
        Set(value As Boolean)
            _IsTargetLinkUnavaliable = value
        End Set
    End Property
    Property SecondTarget As String
        Get
            Return _SecondTarget
        End Get
        Set(value As String)
            _SecondTarget = value
        End Set
    End Property
    Property TextAfter2ndTarget As String
        Get
            Return _TextAfter2ndTarget
        End Get
        Set(value As String)
            _TextAfter2ndTarget = value
        End Set
    End Property
    ''' <summary>
    ''' True only when Reason has at least one non-whitespace character, so Nothing, "" and "   "
    ''' all give False.
    ''' </summary>
    ReadOnly Property IsReasonNotEmpty As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Reason)
        End Get
    End Property

    ''' <summary>
    ''' Holds whatever RecentChangeLogEntry the caller assigns. This class never reads it.
    ''' </summary>
    Property OriginalData As RecentChangeLogEntry
        Get
            Return _OriginalData
        End Get
        Set(value As RecentChangeLogEntry)
            _OriginalData = value
        End Set
    End Property
End Class
