''' <summary>
''' Sequential value layout: an Int32, a POINTL point, two Boolean flags.
''' </summary>
Public Structure DropFiles
   Public pFiles As Int32
   Public pt As POINTL
   Public fNC As Boolean
   Public fWide As Boolean
End Structure
