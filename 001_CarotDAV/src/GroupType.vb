Option Explicit On
Option Strict On

''' <summary>
''' Lists the grouping choices: none, by name, by type or by size.
''' </summary>
Public Enum GroupType
    None 'グルーピングなし
    Name
    Type
    Size
End Enum
