Namespace Valrador.Fs
    ' PLACEHOLDER (being written): see issue 22
    Public Class EncryptFs
        Inherits FsBase
        Public Overrides ReadOnly Property Ability As FsAbility
            Get
                Return Nothing
            End Get
        End Property
        Public Sub New(ByVal fs As FsBase, ByVal key As String, ByVal escape As String, ByVal hidefile As Boolean, ByVal hidedirectory As Boolean)
            MyBase.New(fs.ConnectionSetting)
            Throw New NotImplementedException
        End Sub
        Public Overrides Function GetInfo(ByVal targeturi As Uri) As ResourceInfo
            Throw New NotImplementedException
        End Function
        Public Overrides Function GetEntries(ByVal id As ResourceId) As ResourceInfo()
            Throw New NotImplementedException
        End Function
        Public Overrides Function CreateCollection(ByVal parentid As ResourceId, ByVal name As String) As ReturnedInfo
            Throw New NotImplementedException
        End Function
        Public Overrides Sub Delete(ByVal id As ResourceId)
            Throw New NotImplementedException
        End Sub
        Public Overrides Function Move(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
            Throw New NotImplementedException
        End Function
        Public Overrides Function Copy(ByVal id As ResourceId, ByVal newparentid As ResourceId, ByVal newname As String, ByVal overwrite As Boolean) As ReturnedInfo
            Throw New NotImplementedException
        End Function
        Public Overrides Function SetResourceInfo(ByVal info As ResourceInfo, original As ResourceInfo) As ReturnedInfo
            Throw New NotImplementedException
        End Function
        Public Overrides Function SetProperties(ByVal id As ResourceId, prop As ResourceProperties) As ReturnedInfo
            Throw New NotImplementedException
        End Function
        Public Overrides Function OpenRead(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
            Throw New NotImplementedException
        End Function
        Public Overrides Function OpenWrite(ByVal parentid As ResourceId, ByVal name As String, ByVal length As Long, prop As ResourceProperties) As System.IO.Stream
            Throw New NotImplementedException
        End Function
        Public Overrides Function OpenWriteOver(ByVal id As ResourceId, ByVal length As Long) As System.IO.Stream
            Throw New NotImplementedException
        End Function
        Public Overrides Function OpenWriteResume(ByVal id As ResourceId, ByRef start As Long, ByRef length As Long) As System.IO.Stream
            Throw New NotImplementedException
        End Function
        Public Overrides Function CloseWrite(ByVal st As System.IO.Stream) As ReturnedInfo
            Throw New NotImplementedException
        End Function
        Public Overrides Function GetLock(ByVal id As ResourceId, ByVal owner As String, ByVal timeoutseconds As Integer, ByVal scope As LockScope) As String
            Throw New NotImplementedException
        End Function
        Public Overrides Sub ReleaseLock(ByVal id As ResourceId, ByVal locktoken As String)
            Throw New NotImplementedException
        End Sub
        Public Class EncryptId
            Inherits ResourceId
            Public Encrypted As Boolean
            Public Sub New(ByVal u As Uri, ByVal fs As FsBase)
                MyBase.New(u, fs)
            End Sub
        End Class
    End Class
End Namespace
