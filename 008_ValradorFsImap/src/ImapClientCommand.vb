''' <summary>
''' Holds the IMAP command names as shared read-only strings, grouped by the connection state in
''' which each command is valid: any state, not authenticated, authenticated and selected, with
''' NAMESPACE kept apart. Each value is the upper-case keyword itself, so it can be compared against
''' the Code that ImapCommand splits out of a client line. The class is NotInheritable and has only
''' these fields, so it acts as a fixed set of names.
''' </summary>
Public NotInheritable Class ImapClientCommand
    'Any State
    Public Shared ReadOnly Capability As String = "CAPABILITY"
    Public Shared ReadOnly Noop As String = "NOOP"
    Public Shared ReadOnly Logout As String = "LOGOUT"
    'NotAuthenticated State
    Public Shared ReadOnly StartTls As String = "STARTTLS"
    Public Shared ReadOnly Authenticate As String = "AUTHENTICATE"
    Public Shared ReadOnly Login As String = "LOGIN"
    'Authenticated State
    Public Shared ReadOnly [Select] As String = "SELECT"
    Public Shared ReadOnly Examine As String = "EXAMINE"
    Public Shared ReadOnly Create As String = "CREATE"
    Public Shared ReadOnly Delete As String = "DELETE"
    Public Shared ReadOnly Rename As String = "RENAME"
    Public Shared ReadOnly Subscribe As String = "SUBSCRIBE"
    Public Shared ReadOnly Unsubscribe As String = "UNSUBSCRIBE"
    Public Shared ReadOnly List As String = "LIST"
    Public Shared ReadOnly Lsub As String = "LSUB"
    Public Shared ReadOnly Status As String = "STATUS"
    Public Shared ReadOnly Append As String = "APPEND"
    'Selected State
    Public Shared ReadOnly Check As String = "CHECK"
    Public Shared ReadOnly Close As String = "CLOSE"
    Public Shared ReadOnly Expunge As String = "EXPUNGE"
    Public Shared ReadOnly Search As String = "SEARCH"
    Public Shared ReadOnly Fetch As String = "FETCH"
    Public Shared ReadOnly Store As String = "STORE"
    Public Shared ReadOnly Copy As String = "COPY"
    Public Shared ReadOnly Uid As String = "UID"

    'RFC2342
    Public Shared ReadOnly [Namespace] As String = "NAMESPACE"
End Class
