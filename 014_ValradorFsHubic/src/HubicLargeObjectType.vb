''' <summary>
''' Three-valued integer tag, where None is zero and so the default value of any unset variable.
''' </summary>
Public Enum HubicLargeObjectType
    None = 0
    SLO = 1
    DLO = 2
End Enum
