Namespace Valrador.Fs

''' <summary>
''' Indicates a type of proxy.
''' </summary>
Public Enum ProxyType

    ''' <summary>
    ''' Use a default proxy.
    ''' </summary>
    [Default]

    ''' <summary>
    ''' Use a specify proxy.
    ''' </summary>
    [Specify]

    ''' <summary>
    ''' Do not use proxy.
    ''' </summary>
    NoProxy

End Enum

''' <summary>
''' Indicates a file encryption type.
''' </summary>
Public Enum SecureType

    ''' <summary>
    ''' Indicates a plain text type.
    ''' </summary>
    None

    ''' <summary>
    ''' Indicates a family trust and encrypted type.
    ''' </summary>
    Secure

    ''' <summary>
    ''' Indicates a protection type that based on the machine key.
    ''' </summary>
    Warning

End Enum

''' <summary>
''' Indicates a text normalize type.
''' </summary>
Public Enum UCSNormalization

    ''' <summary>
    ''' None.
    ''' </summary>
    None

    ''' <summary>
    ''' Use NFC.
    ''' </summary>
    NFC

    ''' <summary>
    ''' Use NFD.
    ''' </summary>
    NFD

    ''' <summary>
    ''' Use NFKC.
    ''' </summary>
    NFKC = 5

    ''' <summary>
    ''' Use NFKD.
    ''' </summary>
    NFKD

End Enum

''' <summary>
''' Indicates a file system ability.
''' </summary>
<Flags()> _
Public Enum FsAbility

    ''' <summary>
    ''' Has no ability.
    ''' </summary>
    None = &H0

    ''' <summary>
    ''' Has file listing ability.
    ''' </summary>
    Listing = &H1

    ''' <summary>
    ''' Has file read ability.
    ''' </summary>
    Read = &H2

    ''' <summary>
    ''' Has file write ability.
    ''' </summary>
    Write = &H4

    ''' <summary>
    ''' Has file delete ability.
    ''' </summary>
    [Delete] = &H8

    ''' <summary>
    ''' Has collection create ability.
    ''' </summary>
    CreateCollection = &H10

    ''' <summary>
    ''' Has entry copy ability.
    ''' </summary>
    Copy = &H20

    ''' <summary>
    ''' Has entry moving ability.
    ''' </summary>
    Move = &H40

    ''' <summary>
    ''' Has entry renaming ability.
    ''' </summary>
    Rename = &H80

    ''' <summary>
    ''' Has entry locking ability.
    ''' </summary>
    [Lock] = &H100

    ''' <summary>
    ''' Has file over write ability.
    ''' </summary>
    OverWriteFile = &H200

    ''' <summary>
    ''' Has entry moving ability that will over write.
    ''' </summary>
    MoveOver = &H400

    ''' <summary>
    ''' Has entry copying ability that will over write.
    ''' </summary>
    CopyOver = &H800

    ''' <summary>
    ''' Has entry last modified time modify ability.
    ''' </summary>
    LastModifiedTime = &H1000

    ''' <summary>
    ''' Has entry creation time modify ability.
    ''' </summary>
    CreationTime = &H2000

    ''' <summary>
    ''' Has entry last access time modify ability.
    ''' </summary>
    LastAccessTime = &H4000

    ''' <summary>
    ''' Has entry attribute query and modify ability.
    ''' </summary>
    Attribute = &H8000

    ''' <summary>
    ''' Has partial file read ability.
    ''' </summary>
    PartialRead = &H10000

    ''' <summary>
    ''' Has partial file write ability.
    ''' </summary>
    PartialWrite = &H20000

    ''' <summary>
    ''' Has file additional property modify ability(Currently, Exif is supported).
    ''' </summary>
    [Property] = &H100000

    ''' <summary>
    ''' Has data integrity check(hash checksum) ability.
    ''' </summary>
    HashCheck = &H200000

    ''' <summary>
    ''' Has entry ignore case sensitive ability.
    ''' </summary>
    IgnoreCase = &H1000000

    ''' <summary>
    ''' Has entry ignore same name when write ability.
    ''' </summary>
    IgnoreSameName = &H2000000

    ''' <summary>
    ''' Has force overwrite ability.
    ''' </summary>
    ForceOverwrite = &H4000000

    ''' <summary>
    ''' These composites are masks of several bits. A test such as (ability And ReadWrite) =
    ''' ReadWrite needs every bit present, while a non-zero result only means at least one is
    ''' present. ReadOnly is &amp;H3.
    ''' </summary>
    [ReadOnly] = Read Or Listing
    ''' <summary>
    ''' ReadWrite is &amp;H7 and does not include Delete.
    ''' </summary>
    ReadWrite = Read Or Listing Or Write
    ''' <summary>
    ''' BaseFs is &amp;H1F, the five lowest bits.
    ''' </summary>
    BaseFs = Read Or Write Or [Delete] Or Listing Or CreateCollection
    ''' <summary>
    ''' AdvancedFs is &amp;H2FF. It skips Lock (&amp;H100) and the overwriting MoveOver and
    ''' CopyOver.
    ''' </summary>
    AdvancedFs = BaseFs Or Copy Or Move Or Rename Or OverWriteFile
    ''' <summary>
    ''' BasicProp is &amp;HF000, the four bits for changing timestamps and attributes.
    ''' </summary>
    BasicProp = LastModifiedTime Or CreationTime Or LastAccessTime Or Attribute
    ''' <summary>
    ''' All equals &amp;H13FFFF. It leaves out HashCheck, IgnoreCase, IgnoreSameName and
    ''' ForceOverwrite, so a backend reporting All still has to add those bits on its own.
    ''' </summary>
    All = AdvancedFs Or BasicProp Or [Property] Or PartialRead Or PartialWrite Or [Lock] Or MoveOver Or CopyOver

End Enum
End Namespace
