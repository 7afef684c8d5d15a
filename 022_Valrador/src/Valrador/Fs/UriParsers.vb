Imports System.Reflection

Namespace Valrador.Fs

    ''' <summary>
    ''' Makes the http, https and ftp parsers keep escaped dots and slashes (%2E, %2F) and dot
    ''' segments in paths, so that every resource name stays one segment of its own.
    ''' </summary>
    Public NotInheritable Class UriParserFixer
        Private Const UnEscapeDotsAndSlashes As Integer = &H2000000
        Private Const CompressPath As Integer = &H800000
        Private Shared pRegistered As Boolean = False

        Public Shared Sub Register()
            If pRegistered Then Return
            pRegistered = True
            Dim getsyntax As MethodInfo = GetType(UriParser).GetMethod("GetSyntax", BindingFlags.Static Or BindingFlags.NonPublic)
            Dim flags As FieldInfo = GetType(UriParser).GetField("m_Flags", BindingFlags.Instance Or BindingFlags.NonPublic)
            If getsyntax Is Nothing OrElse flags Is Nothing Then Return
            For Each scheme As String In New String() {"http", "https", "ftp"}
                Dim parser As UriParser = TryCast(getsyntax.Invoke(Nothing, New Object() {scheme}), UriParser)
                If parser IsNot Nothing Then
                    flags.SetValue(parser, CInt(flags.GetValue(parser)) And Not (UnEscapeDotsAndSlashes Or CompressPath))
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Parser for schemes whose URIs have no host and a rooted path (dropbox:/folder/file).
    ''' </summary>
    Public Class NoHostRootedUriParser
        Inherits GenericUriParser

        Public Shared Sub Register(ByVal scheme As String, ByVal defaultport As Integer)
            ' Mono's parsers all want an authority, while its parsing of an unknown scheme
            ' already gives the empty host and rooted path, so nothing is registered there.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Return
            SyncLock GetType(NoHostRootedUriParser)
                If Not UriParser.IsKnownScheme(scheme) Then
                    UriParser.Register(New NoHostRootedUriParser, scheme, defaultport)
                End If
            End SyncLock
        End Sub

        Public Sub New()
            MyBase.New(GenericUriParserOptions.AllowEmptyAuthority Or GenericUriParserOptions.NoUserInfo Or _
                       GenericUriParserOptions.NoPort Or GenericUriParserOptions.DontUnescapePathDotsAndSlashes Or _
                       GenericUriParserOptions.Idn Or GenericUriParserOptions.IriParsing)
        End Sub
    End Class

End Namespace
