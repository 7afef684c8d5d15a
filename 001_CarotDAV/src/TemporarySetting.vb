' Captures a file system object's credentials, its context and, if it supports certificate
' validation, the ignored SSL policy errors, so they can later be written back with SetTo. The
' constructor copies them in through SetFrom, and SetTo applies the same values in reverse.
Imports Valrador.Fs

''' <summary>一時設定を表します。</summary>
<Serializable()> _
Public Class TemporarySetting

#Region "プロパティ"
    Private CertErrorIgnores As Net.Security.SslPolicyErrors
    Private Password As String
    Private Username As String
    Private Context As Object
#End Region

#Region "コンストラクタ"
    ''' <summary>一時設定を初期化します。</summary>
    ''' <param name="fs">設定の取得元とするFsBaseから派生したオブジェクトを指定します。</param>
    Public Sub New(ByVal fs As FsBase)
        SetFrom(fs)
    End Sub
#End Region

#Region "関数"
    Private Sub SetFrom(ByVal fs As FsBase)
        ' Only file systems that implement the certificate-validation interface carry ignored
        ' errors; for other file systems the field keeps its default here and nothing is written
        ' back in SetTo.
        Dim icv As IWebRequestCertificateValidationable = TryCast(fs, IWebRequestCertificateValidationable)

        If (icv IsNot Nothing) Then
            Me.CertErrorIgnores = icv.CertErrorIgnores
        End If

        Me.Password = fs.Password
        Me.Username = fs.UserName
        Me.Context = fs.Context
    End Sub

    ''' <summary>すべての設定を反映させます。</summary>
    ''' <param name="fs">設定の反映先とするFsBaseから派生したオブジェクトを指定します。</param>
    Public Sub SetTo(ByVal fs As FsBase)
        Dim icv As IWebRequestCertificateValidationable = TryCast(fs, IWebRequestCertificateValidationable)

        If (icv IsNot Nothing) Then
            icv.CertErrorIgnores = Me.CertErrorIgnores
        End If

        fs.Password = Me.Password
        fs.UserName = Me.Username
        fs.Context = Me.Context
    End Sub
#End Region

End Class
