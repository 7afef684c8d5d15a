''' <summary>
''' Contract for objects that offer an explicit ComDispose release method.
''' </summary>
Public Interface ICOMDisposeCheckable
   Sub ComDispose()
End Interface
