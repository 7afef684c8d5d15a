''' <summary>
''' Names three connection states, valued 0, 1 and 2 in order.
''' </summary>
Public Enum ImapConnectionStateType
    NotAuthenticated
    Authenticated
    Logout
End Enum
