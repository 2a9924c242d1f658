' Defines a read-only view of one recent-change record: its timestamp, edit and patrol flags, page
' and namespace, revision pair, user, and comment in raw and parsed forms.
Namespace ListProviders
Public Interface IRecentChangeEntry
    ReadOnly Property [Date] As DateTimeOffset
    ReadOnly Property IsEdit As Boolean
    ReadOnly Property Id As Integer
    ReadOnly Property PageId As Integer
    ReadOnly Property RevisionId As Integer
    ReadOnly Property OldRevisionId As Integer
    ReadOnly Property IsUnpatrolled As Boolean
    ReadOnly Property Title As String
    ReadOnly Property NamespaceIndex As Integer
    ReadOnly Property User As String
    ReadOnly Property UserId As Integer
    ReadOnly Property Comment As String
    ReadOnly Property ParsedComment As String
End Interface
End Namespace
