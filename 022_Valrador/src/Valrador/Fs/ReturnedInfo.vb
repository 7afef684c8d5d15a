Imports System.ComponentModel

Namespace Valrador.Fs

    ''' <summary>
    ''' Base class for returned object from an FS. For example, ResourceId, ResourceInfo ... etc.
    ''' <para>返される情報を表すクラス.</para>
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ReturnedInfo

    End Class

    ''' <summary>
    ''' クラウド上の一意のリソースIDを表すクラス.
    ''' </summary>
    <Serializable(), DebuggerDisplay("{DebuggerString}")> _
    Public Class ResourceId
        Inherits ReturnedInfo

        ''' <summary>
        ''' Copied from the FS at construction and used by Equals and the operators, so comparison
        ''' keeps the rule of the FS that produced the id.
        ''' </summary>
        Private pUri As Uri
        Private pTag As String
        Private pIsCaseSensitive As Boolean
        Private pHash As String

        ''' <summary>
        ''' Create new instance.
        ''' </summary>
        ''' <param name="target">Target uri.</param>
        ''' <param name="fs">FS.</param>
        Public Sub New(ByVal target As Uri, ByVal fs As FsBase)
            ' Tag becomes an empty string and Hash stays Nothing.
            Me.New(target, "", fs)
        End Sub

        ''' <summary>
        ''' Create new instance.
        ''' </summary>
        ''' <param name="target">Target uri.</param>
        ''' <param name="tag">Tag.</param>
        ''' <param name="fs">FS.</param>
        Public Sub New(ByVal target As Uri, ByVal tag As String, ByVal fs As FsBase)
            pUri = target
            pTag = tag
            ' fs must not be Nothing, because its flag is read here. Nothing else from fs is kept.
            pIsCaseSensitive = fs.IsCaseSensitiveFs
            pHash = Nothing
        End Sub

        ''' <summary>
        ''' Create new instance.
        ''' </summary>
        ''' <param name="target">Target uri.</param>
        ''' <param name="tag">Tag.</param>
        ''' <param name="hash">Hash value.</param>
        ''' <param name="fs">FS.</param>
        Public Sub New(ByVal target As Uri, ByVal tag As String, ByVal hash As String, ByVal fs As FsBase)
            pUri = target
            pTag = tag
            pIsCaseSensitive = fs.IsCaseSensitiveFs
            pHash = hash
        End Sub

        ''' <summary>
        ''' Target uri.
        ''' </summary>
        Public ReadOnly Property Uri() As Uri
            Get
                Return pUri
            End Get
        End Property

        ''' <summary>
        ''' Tag.
        ''' </summary>
        Public ReadOnly Property Tag() As String
            Get
                Return pTag
            End Get
        End Property

        ''' <summary>
        ''' Hash value.
        ''' </summary>
        Public ReadOnly Property Hash() As String
            Get
                Return pHash
            End Get
        End Property

        ''' <summary>
        ''' Indicates the target resource is collection.
        ''' </summary>
        Public ReadOnly Property IsCollection() As Boolean
            Get
                ' Worked out from the stored uri on each call. Nothing else is kept for it.
                Return UriUtil.EndWithSlash(pUri)
            End Get
        End Property

        ''' <summary>
        ''' Convert to string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return pUri.ToString
        End Function

        ''' <summary>
        ''' Compare.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim id As ResourceId = TryCast(obj, ResourceId)
            If id Is Nothing Then Return False

            ' Only the uri is compared, not Tag or Hash. The case rule comes from this instance,
            ' so a.Equals(b) and b.Equals(a) can differ when a and b came from FSs with different
            ' flags.
            Return UriUtil.UriEquals(Me.Uri, id.Uri, pIsCaseSensitive)
        End Function

        ''' <summary>
        ''' Hidden from IntelliSense. It exists for the DebuggerDisplay attribute on the class.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public ReadOnly Property DebuggerString() As String
            Get
                Return ToString()
            End Get
        End Property

        ''' <summary>
        ''' Compare.
        ''' </summary>
        Public Shared Operator =(ByVal id1 As ResourceId, ByVal id2 As ResourceId) As Boolean
            ' Both operands must be non-Nothing. The case rule of the left operand decides.
            Return UriUtil.UriEquals(id1.Uri, id2.Uri, id1.pIsCaseSensitive)
        End Operator

        ''' <summary>
        ''' Compare.
        ''' </summary>
        Public Shared Operator <>(ByVal id1 As ResourceId, ByVal id2 As ResourceId) As Boolean
            Return Not UriUtil.UriEquals(id1.Uri, id2.Uri, id1.pIsCaseSensitive)
        End Operator

    End Class

End Namespace
