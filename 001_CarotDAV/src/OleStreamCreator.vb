' Builds OleStream instances for one remote resource, each wired to the same client and error
' manager. It forwards every stream's ExceptionOccurred to its own event and disposes all streams
' it created.
Imports System.Runtime.InteropServices.ComTypes
Imports Valrador.Com
Imports Valrador.Fs

Public Class OleStreamCreator
	Implements IStreamCreator

	Private pName As String
	Private pResourceInfo As Valrador.Fs.ResourceInfo
	Private pClient As Valrador.Fs.FsBase
	Private pErrorManager As ErrorPromptManager
	Private Streams As New List(Of OleStream)

	Public Sub New(ri As Valrador.Fs.ResourceInfo, name As String, client As Valrador.Fs.FsBase, errormanager As ErrorPromptManager)
		pResourceInfo = ri
		pName = name
		pClient = client
		pErrorManager = errormanager
	End Sub

	Public Function Create() As System.Runtime.InteropServices.ComTypes.IStream Implements IStreamCreator.Create
		Dim s = New OleStream(pResourceInfo, pName, pClient, pErrorManager)
		AddHandler s.ExceptionOccurred, AddressOf OnExceptionOccurred
		Streams.Add(s)
		Return s
	End Function

	''' <summary>
	''' Passes the original stream as sender, so handlers can tell which stream failed.
	''' </summary>
	Protected Sub OnExceptionOccurred(sender As Object, e As ExceptionOccurredEventArgs)
		RaiseEvent ExceptionOccurred(sender, e)
	End Sub

	''' <summary>
	''' Also disposes clones, since each OleStream disposes its own clone list.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		For i As Integer = 0 To Streams.Count - 1
			Streams(i).Dispose()
		Next
	End Sub

	Public Event ExceptionOccurred As EventHandler(Of ExceptionOccurredEventArgs)
End Class
