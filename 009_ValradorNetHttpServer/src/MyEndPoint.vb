Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Wraps an IPEndPoint so it can be XML-serialized as one "host:port" text node. Equality and
''' hashing defer to the wrapped endpoint.
''' </summary>
<Diagnostics.DebuggerDisplay("{ToString()}")> _
Public Class MyEndPoint

    ''' <summary>
    ''' Defaults to loopback, port 0.
    ''' </summary>
    Public Sub New()
        Me.New(IPAddress.Loopback, 0)
    End Sub
    Public Sub New(ByVal address As IPAddress, ByVal port As Integer)
        IPEndPoint = New IPEndPoint(address, port)
    End Sub
    ''' <summary>
    ''' Parse throws ArgumentException when the text does not parse.
    ''' </summary>
    Public Sub New(ByVal str As String)
        IPEndPoint = MyEndPoint.Parse(str).IPEndPoint
    End Sub
    Public Sub New(ByVal ep As IPEndPoint)
        IPEndPoint = ep
    End Sub

    ''' <summary>
    ''' Excluded from XML. The endpoint round-trips through XmlText instead.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public IPEndPoint As IPEndPoint

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As MyEndPoint = TryCast(obj, MyEndPoint)
        If other Is Nothing Then Return False
        Return Me.IPEndPoint.Equals(other.IPEndPoint)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.IPEndPoint.GetHashCode()
    End Function

    <Xml.Serialization.XmlText()> _
    <ComponentModel.Browsable(False)> _
    Public Property XmlText() As String
        Get
            Return Me.ToString
        End Get
        Set(ByVal value As String)
            ' Parse throws on malformed text, so a bad XML value raises an error instead of
            ' silently leaving the old endpoint.
            Dim ep As MyEndPoint = MyEndPoint.Parse(value)
            Me.IPEndPoint = ep.IPEndPoint
        End Set
    End Property

    Public ReadOnly Property IsLoopback() As Boolean
        Get
            Return IPAddress.IsLoopback(Me.IPEndPoint.Address)
        End Get
    End Property

    Public ReadOnly Property Host() As String
        Get
            Return Me.IPEndPoint.Address.ToString
        End Get
    End Property

    Public ReadOnly Property Port() As Integer
        Get
            Return Me.IPEndPoint.Port
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim str As String = Me.IPEndPoint.Address.ToString
        ' IPv6 addresses are bracketed so the port colon stays unambiguous, matching what TryParse
        ' expects. Loopback becomes "[::1]:80".
        If Me.IPEndPoint.Address.AddressFamily = Sockets.AddressFamily.InterNetworkV6 Then
            str = "[" & str & "]"
        End If
        If Me.IPEndPoint.Port >= 0 Then
            str &= ":" & Me.IPEndPoint.Port.ToString
        End If
        Return str
    End Function

    Public Shared Function Parse(ByVal s As String) As MyEndPoint
        Dim result As MyEndPoint = Nothing
        If MyEndPoint.TryParse(s, result) Then
            Return result
        Else
            Throw New ArgumentException
        End If
    End Function

    ''' <summary>
    ''' Accepts only numeric addresses, written as "a.b.c.d:port" or "[ipv6]:port". An unbracketed
    ''' IPv6 address is split at its first colon, which cuts the host short.
    ''' </summary>
    Public Shared Function TryParse(ByVal s As String, ByRef result As MyEndPoint) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        s = s.Trim
        If s.Length < 2 Then Return False

        Dim hoststartpos As Integer
        Dim hostendpos As Integer
        Dim portstartpos As Integer

        ' Example: "[::1]:8080" has its ']' at index 4 and its ':' at 5, so the host is "::1"
        ' starting at index 1 and the port text starts at 6. "[::1]:" fails because the colon is
        ' the last character.
        If s.Chars(0) = "["c Then
            hoststartpos = 1
            hostendpos = s.LastIndexOf("]")
            If hostendpos < 0 Then
                Return False
            End If
            portstartpos = s.IndexOf(":", hostendpos)
            If portstartpos < 0 OrElse portstartpos >= s.Length - 1 Then
                Return False
            Else
                portstartpos += 1
            End If
        Else
            hoststartpos = 0
            hostendpos = s.IndexOf(":")
            If hostendpos < 0 OrElse hostendpos >= s.Length - 1 Then
                Return False
            Else
                portstartpos = hostendpos + 1
            End If
        End If

        Dim address As IPAddress = Nothing
        If Not IPAddress.TryParse(s.Substring(hoststartpos, hostendpos - hoststartpos), address) Then
            Return False
        End If

        Dim port As Integer
        If Not Integer.TryParse(s.Substring(portstartpos, s.Length - portstartpos), port) Then
            Return False
        End If
        ' Rejects values outside the port range 0 to 65535, including the negative numbers that
        ' Integer.TryParse accepts.
        If port < 0 OrElse port > 65535 Then Return False

        result = New MyEndPoint(address, port)
        Return True
    End Function
End Class
