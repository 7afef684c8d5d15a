''' <summary>
''' Tells the source of a drop or paste how it ended: the shell's drop-effect formats are written
''' into its data object, and its asynchronous extraction is ended.
''' </summary>
Public NotInheritable Class DataObjectHelper
    Private Sub New()
    End Sub

    Public Shared Sub SetPerformedDragEffect(ByVal dobj As IDataObject, ByVal effect As DragDropEffects)
        SetDWord(dobj, ShellClipboardFormats.PerformedDropEffect, CInt(effect))
    End Sub

    Public Shared Sub SetLogicalPerformedDragEffect(ByVal dobj As IDataObject, ByVal effect As DragDropEffects)
        SetDWord(dobj, ShellClipboardFormats.LogicalPerformedDropEffect, CInt(effect))
    End Sub

    Public Shared Sub SetPasteSucceeded(ByVal dobj As IDataObject, ByVal effect As DragDropEffects)
        SetDWord(dobj, ShellClipboardFormats.PasteSucceeded, CInt(effect))
    End Sub

    ''' <summary>
    ''' Calls IAsyncOperation.EndOperation with S_OK; a source without IAsyncOperation is left alone.
    ''' </summary>
    Public Shared Sub EndAsyncOperation(ByVal dobj As IDataObject, ByVal effect As DragDropEffects)
        Dim ao As IAsyncOperation = TryCast(GetSource(dobj), IAsyncOperation)
        If ao Is Nothing Then Exit Sub
        ao.EndOperation(IntPtr.Zero, IntPtr.Zero, CInt(effect))
    End Sub

    Private Shared Sub SetDWord(ByVal dobj As IDataObject, ByVal format As String, ByVal value As Integer)
        Dim cdo As Runtime.InteropServices.ComTypes.IDataObject = TryCast(GetSource(dobj), Runtime.InteropServices.ComTypes.IDataObject)
        ' Without OLE (Mono) or an OLE source, the value goes in through the managed SetData.
        If cdo Is Nothing OrElse Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            dobj.SetData(format, New IO.MemoryStream(BitConverter.GetBytes(value)))
            Exit Sub
        End If
        Dim fmt As Runtime.InteropServices.ComTypes.FORMATETC
        fmt.cfFormat = DataObject.MakecfFormat(format)
        fmt.dwAspect = Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT
        fmt.lindex = -1
        fmt.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        Dim medium As Runtime.InteropServices.ComTypes.STGMEDIUM
        medium.tymed = Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL
        medium.unionmember = Runtime.InteropServices.Marshal.AllocHGlobal(4)
        Runtime.InteropServices.Marshal.WriteInt32(medium.unionmember, value)
        ' release True hands the block to the source, which frees it.
        cdo.SetData(fmt, medium, True)
    End Sub

    ''' <summary>
    ''' A Windows Forms DataObject keeps the source's COM object in its private innerData (through
    ''' an OleConverter) and does not pass on IAsyncOperation, so the object is taken out of it.
    ''' </summary>
    Private Shared Function GetSource(ByVal dobj As Object) As Object
        Dim f As Reflection.FieldInfo = dobj.GetType().GetField("innerData", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        While f IsNot Nothing AndAlso f.GetValue(dobj) IsNot Nothing
            dobj = f.GetValue(dobj)
            f = dobj.GetType().GetField("innerData", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        End While
        Return dobj
    End Function
End Class
