''' <summary>
''' Sequential pair of 32-bit signed extents, cx then cy.
''' </summary>
Public Structure SIZEL
   Public cx As Int32
   Public cy As Int32
End Structure
