''' <summary>
''' Lists the kinds of wiki token, with None as the zero default.
''' </summary>
Public Enum WikiTokenType
    None
    Csrf
    Login
    Patrol
    UserRights
    Watch
End Enum
