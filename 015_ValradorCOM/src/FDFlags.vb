''' <summary>
''' FILEDESCRIPTOR dwFlags: which fields of a descriptor hold valid values.
''' </summary>
<Flags()> _
Public Enum FDFlags
    FD_CLSID = &H1
    FD_SIZEPOINT = &H2
    FD_ATTRIBUTES = &H4
    FD_CREATETIME = &H8
    FD_ACCESSTIME = &H10
    FD_WRITESTIME = &H20
    FD_FILESIZE = &H40
    FD_PROGRESSUI = &H4000
    FD_LINKUI = &H8000
End Enum
