''' <summary>
''' Declares named choices for copy or move, for answering a conflict or an error, for the sets of
''' choices an error prompt offers, and for kinds of conflict.
''' </summary>
Public Enum DestinationMethodType
    Copy
    Move
End Enum

Public Enum ConflictAction
    NoConfliction
    Overwrite
    OverwriteNewer
    ''' <summary>
    ''' The brackets are needed because Resume is a reserved Visual Basic keyword.
    ''' </summary>
    [Resume]
    Integrate
    DeleteTarget
    Retry
    AutoRetry
    ChangeName
    Skip
    CancelAll
End Enum

Public Enum ErrorAction
    Ignore
    Retry
    AutoRetry
    Cancel
End Enum

Public Enum ErrorPromptType
    RetryCancel
    IgnoreCancel
    IgnoreRetryCancel
    IgnoreAllIgnoreCancel
    IgnoreAllIgnoreRetryCancel
End Enum

Public Enum ConflictType
    NoConfliction
    FolderToFolder
    FolderToFile
    FileToFolder
    FileToFile
    Move
    Copy
End Enum
