''' <summary>
''' Carries the details of an error to event handlers: a message, a target, a prompt type, the
''' exception and a retry count, all fixed at construction and read-only afterwards. Result is the
''' only writable member, so a handler answers by replacing or changing it. It starts as Ignore with
''' ToAll false, so if no handler changes it, the raiser gets "ignore this one error".
''' </summary>
Public Class ExceptionOccurredEventArgs
    Inherits EventArgs

    Private pMessage As String
    Private pTarget As String
    Private pException As Exception
    Private pType As ErrorPromptType
    Private pResult As ErrorPromptFormResult
    Private pUserRetryCount As Integer

    ''' <summary>
    ''' No argument is checked; Nothing for message, target or ex is stored and returned as given.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal target As String, ByVal type As ErrorPromptType, ByVal ex As Exception, ByVal userretrycount As Integer)
        pMessage = message
        pException = ex
        pType = type
        pTarget = target

        pResult = New ErrorPromptFormResult
        pResult.ToAll = False
        pResult.Action = ErrorAction.Ignore

        ' The retry count is stored exactly as passed and only read back.
        pUserRetryCount = userretrycount
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return pMessage
        End Get
    End Property

    Public ReadOnly Property Target() As String
        Get
            Return pTarget
        End Get
    End Property

    Public ReadOnly Property Type() As ErrorPromptType
        Get
            Return pType
        End Get
    End Property

    Public ReadOnly Property Exception() As Exception
        Get
            Return pException
        End Get
    End Property

    Public Property Result() As ErrorPromptFormResult
        Get
            Return pResult
        End Get
        Set(ByVal value As ErrorPromptFormResult)
            pResult = value
        End Set
    End Property


    Public ReadOnly Property UserRetryCount() As Integer
        Get
            Return pUserRetryCount
        End Get
    End Property
End Class
