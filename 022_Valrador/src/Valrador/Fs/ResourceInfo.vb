' Describes one resource returned by a file system. Its id, size, times, attributes, error state
' and permission flags are public fields, while named extra properties and type strings are kept
' in two lists that every constructor creates. PropertyCollection adds lookup by name on top of a
' list of ResourceProperty entries. Clone gives the copy its own lists, and ToString provides the
' debugger display.
Namespace Valrador.Fs

    ''' <summary>
    ''' Resource information.
    ''' </summary>
    <Serializable(), DebuggerDisplay("{DebuggerString}")> _
    Public Class ResourceInfo
        Inherits ReturnedInfo
        Implements System.ICloneable

        Public Id As ResourceId
        Public Size As Long
        Public LastModifiedTime As Date
        Public IsCollection As Boolean

        Public CreationTime As Date
        Public LastAccessTime As Date
        Public Attribute As System.IO.FileAttributes

        Public StatusDescription As String
        Public HasError As Boolean

        Public CanRename As Boolean
        Public CanMove As Boolean
        Public CanCopy As Boolean
        Public CanDelete As Boolean
        Public CanSetInfo As Boolean

        Public IsEncrypted As Boolean
        Public IsSplitted As Boolean
        Public IsMinor As Boolean

        ''' <summary>
        ''' Name lookups scan the list in order and act on the first match. The Add overload does
        ''' not check whether the name already exists, so duplicate names can occur.
        ''' </summary>
        <Serializable()> _
        Public Class PropertyCollection
            Inherits System.Collections.Generic.List(Of ResourceProperty)

            ''' <summary>
            ''' Throws ArgumentOutOfRangeException when no entry has the name, instead of returning
            ''' Nothing; call Contains first to avoid the exception.
            ''' </summary>
            Default Public Overloads ReadOnly Property Item(ByVal name As String) As ResourceProperty
                Get
                    Dim index As Integer = IndexOf(name)
                    If index >= 0 Then Return MyBase.Item(index)
                    Throw New ArgumentOutOfRangeException
                End Get
            End Property

            Public Overloads Function IndexOf(ByVal name As String) As Integer
                For i As Integer = 0 To Count - 1
                    If MyBase.Item(i).Name = name Then Return i
                Next
                Return -1
            End Function

            Public Overloads Sub Add(ByVal name As String, ByVal value As String, ByVal statedescription As String, ByVal haserror As Boolean)
                MyBase.Add(New ResourceProperty(name, value, statedescription, haserror))
            End Sub

            ''' <summary>
            ''' Removes only the first entry with the name, and throws ArgumentException when no
            ''' entry has it.
            ''' </summary>
            Public Overloads Sub Remove(ByVal name As String)
                Dim index As Integer = IndexOf(name)
                If index < 0 Then Throw New ArgumentException
                RemoveAt(index)
            End Sub

            Public Overloads Function Contains(ByVal name As String) As Boolean
                Return IndexOf(name) >= 0
            End Function

        End Class

        Private pProperties As PropertyCollection
        Private pTypes As List(Of String)
        Public ReadOnly Property Properties() As PropertyCollection
            Get
                Return pProperties
            End Get
        End Property

        Public ReadOnly Property Types() As List(Of String)
            Get
                Return pTypes
            End Get
        End Property

        <Serializable()> _
        Public Class ResourceProperty

            Public Name As String
            Public Value As String
            Public StateDescription As String
            Public HasError As Boolean

            Public Sub New(ByVal name As String, ByVal value As String, ByVal statedescription As String, ByVal haserror As Boolean)
                Me.Name = name
                Me.Value = value
                Me.StateDescription = statedescription
                Me.HasError = haserror
            End Sub

        End Class

        Public Sub New()
            ' Id is Nothing here, and ToString prints that as NoId.
            Me.New(Nothing, False, 0, Date.MinValue, Date.MinValue, Date.MinValue)
        End Sub

        Public Sub New(ByVal id As ResourceId, ByVal iscollection As Boolean, ByVal size As Long, ByVal lastmodified As Date)
            Me.New(id, iscollection, size, lastmodified, Date.MinValue, Date.MinValue)
        End Sub

        ''' <summary>
        ''' Every instance built here gets new Properties and Types lists, so those properties do
        ''' not return Nothing for such objects.
        ''' </summary>
        Public Sub New(ByVal id As ResourceId, ByVal iscollection As Boolean, ByVal size As Long, _
                       ByVal lastmodified As Date, ByVal creation As Date, ByVal lastaccess As Date)
            Me.Id = id
            Me.IsCollection = iscollection
            Me.Size = size
            Me.LastModifiedTime = lastmodified
            Me.CreationTime = creation
            Me.LastAccessTime = lastaccess
            pProperties = New PropertyCollection
            pTypes = New List(Of String)
            Me.HasError = False
        End Sub

        ''' <summary>
        ''' MemberwiseClone shares every field, so the lists are replaced to let the copy add or
        ''' remove entries on its own. The ResourceProperty objects and the Id are still shared, so
        ''' changing an entry's Value shows up in both objects.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim c As ResourceInfo = DirectCast(Me.MemberwiseClone, ResourceInfo)
            c.pProperties = New PropertyCollection
            c.pProperties.AddRange(Me.pProperties)
            c.pTypes = New List(Of String)
            c.pTypes.AddRange(Me.pTypes)
            Return c
        End Function

        Public ReadOnly Property DebuggerString() As String
            Get
                Return ToString()
            End Get
        End Property

        ''' <summary>
        ''' Example: no Id, not a collection and size 1024 gives "NoId &lt;FILE&gt; 1024".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim buf As String = ""
            If Id Is Nothing Then
                buf &= "NoId"
            Else
                buf &= Id.ToString
            End If
            If Me.IsCollection Then
                buf &= " <COLL> "
            Else
                buf &= " <FILE> "
            End If
            buf &= Me.Size.ToString
            Return buf
        End Function

    End Class

End Namespace
