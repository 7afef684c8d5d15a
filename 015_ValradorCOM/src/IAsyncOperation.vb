' COM import of an IUnknown-derived interface for setting, querying and bracketing asynchronous
' operations; member order fixes the vtable slots, so reordering or inserting members breaks calls
' into native implementers.
Imports System.Runtime.InteropServices

<ComImport(), Guid("3D8B0590-F691-11D2-8EA9-006097DF5BD4"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IAsyncOperation
   Sub SetAsyncMode( _
   <[In](), MarshalAs(UnmanagedType.Bool)> ByVal fDoOpAsync As Boolean)

   Sub GetAsyncMode( _
   <Out(), MarshalAs(UnmanagedType.Bool)> ByRef pfIsOpAsync As Boolean)

   Sub StartOperation( _
   <[In]()> ByVal pbcReserved As IntPtr)

   Sub InOperation( _
   <Out(), MarshalAs(UnmanagedType.Bool)> ByRef pfInAsyncOp As Boolean)

   Sub EndOperation( _
    <[In]()> ByVal hResult As IntPtr, _
    <[In]()> ByVal pbcReserved As IntPtr, _
    <[In]()> ByVal dwEffects As Int32)
End Interface
