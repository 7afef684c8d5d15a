''' <summary>
''' Sequential pair of 32-bit signed coordinates, x then y.
''' </summary>
Public Structure POINTL
   Public x As Int32
   Public y As Int32
End Structure
