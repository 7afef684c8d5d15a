' Converts between a managed data object and a native IDataObject interface pointer for interop
' calls that name this type as their custom marshaler. The runtime gets the single shared instance
' through GetInstance, whatever the cookie. It then calls MarshalManagedToNative or
' MarshalNativeToManaged for each crossing, and the matching CleanUp method afterwards.
Option Explicit
Option Strict

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Public Class DataObjectMarshaler
   Implements ICustomMarshaler

   Private Shared oneinstance As DataObjectMarshaler

   ''' <summary>
   ''' Returns the one instance built by the shared constructor; the cookie is ignored.
   ''' </summary>
   Public Shared Function GetInstance(ByVal cookie As String) As ICustomMarshaler
      Return DataObjectMarshaler.oneinstance
   End Function

   Shared Sub New()
      DataObjectMarshaler.oneinstance = New DataObjectMarshaler()
   End Sub

   Private Sub New()
      ' empty
   End Sub

   Public Sub CleanUpManagedData(ByVal ManagedObj As Object) Implements System.Runtime.InteropServices.ICustomMarshaler.CleanUpManagedData
      ' Anything other than a DataObject, Nothing included, is rejected before Dispose is called.
      If Not (TypeOf ManagedObj Is DataObject) Then
         Throw New InvalidOperationException()
      End If
      Dim mg As DataObject = DirectCast(ManagedObj, DataObject)
      mg.Dispose()
   End Sub

   Public Sub CleanUpNativeData(ByVal pNativeData As System.IntPtr) Implements System.Runtime.InteropServices.ICustomMarshaler.CleanUpNativeData
      ' Releases the reference the interface pointer carries; a zero pointer is skipped.
      If pNativeData <> IntPtr.Zero Then
         Marshal.Release(pNativeData)
      End If
   End Sub

   Public Function GetNativeDataSize() As Integer Implements System.Runtime.InteropServices.ICustomMarshaler.GetNativeDataSize
      Return 0
   End Function

   Public Function MarshalManagedToNative(ByVal ManagedObj As Object) As System.IntPtr Implements System.Runtime.InteropServices.ICustomMarshaler.MarshalManagedToNative
      Dim pUnknown As IntPtr = Marshal.GetComInterfaceForObject(ManagedObj, GetType(System.Runtime.InteropServices.ComTypes.IDataObject))
      Return pUnknown
   End Function

   Public Function MarshalNativeToManaged(ByVal pNativeData As System.IntPtr) As Object Implements System.Runtime.InteropServices.ICustomMarshaler.MarshalNativeToManaged
      Return Marshal.GetObjectForIUnknown(pNativeData)
   End Function
End Class
