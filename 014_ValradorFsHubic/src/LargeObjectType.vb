' Kinds of segmented storage for large objects, including no segmentation.
#Region "  SDK Internal Used  "


Public Enum LargeObjectType
    None
    ''' <summary>ユーザーが各セグメントを管理する</summary>
    SLO
    ''' <summary>セグメントはプレフィックス符号で管理、つまり中身が複数あることが偽装できる</summary>
    DLO
End Enum
#End Region
