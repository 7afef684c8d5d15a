''' <summary>
''' Makes a new stream over one virtual file for each receiver that asks for its contents.
''' Dispose releases every stream it made.
''' </summary>
Public Interface IStreamCreator
    Inherits IDisposable
    Function Create() As System.Runtime.InteropServices.ComTypes.IStream
End Interface
