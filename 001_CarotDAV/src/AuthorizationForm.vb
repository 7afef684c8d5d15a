Public Class AuthorizationForm

    Private pUserName, pPassword As String
    Private pRemember, pRememberEnable As Boolean
    Private pUri As Uri

    ''' <summary>authentication username</summary>
    Public Property UserName() As String
        Get
            Return pUserName
        End Get
        Set(ByVal value As String)
            pUserName = value
        End Set
    End Property

    ''' <summary>password associated with the username</summary>
    Public Property Password() As String
        Get
            Return pPassword
        End Get
        Set(ByVal value As String)
            pPassword = value
        End Set
    End Property

    ''' <summary>remember username and password</summary>
    ''' <value>set to true to remember user name and password</value>
    Public Property Remember() As Boolean
        Get
            Return pRemember
        End Get
        Set(ByVal value As Boolean)
            pRemember = value
        End Set
    End Property

    ''' <summary>set enable the 'Remember' checkbox when show this form.</summary>
    ''' <returns>if set true; the user can change a state of the 'Remember' checkbox</returns>
    Public Property EnableRememberCheckBox() As Boolean
        Get
            Return pRememberEnable
        End Get
        Set(ByVal value As Boolean)
            pRememberEnable = value
        End Set
    End Property

    Public Property TargetUri() As Uri
        Get
            Return pUri
        End Get
        Set(ByVal value As Uri)
            pUri = value
        End Set
    End Property

    ''' <summary>Initialize this form with username, password and targetURI</summary>
    ''' <param name="username">a username for authentication</param>
    ''' <param name="password">a password for authentication</param>
    ''' <param name="target">a URI of a server as target</param>
    Public Sub Initialize(ByVal username As String, ByVal password As String, ByVal target As Uri)
        ' Remember and EnableRememberCheckBox are not touched here and keep their earlier values.
        pUserName = username
        pPassword = password
        pUri = target
    End Sub

    Private Sub AuthorizationForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UserNameTextBox.Text = UserName
        PasswordTextBox.Text = Password
        RememberCheckBox.Checked = Remember
        RememberCheckBox.Enabled = EnableRememberCheckBox
        ' TargetUri must be set to a non-null Uri, through Initialize or the property, before the
        ' form loads, or ToString here throws.
        UriTextBox.Text = pUri.ToString
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        UserName = UserNameTextBox.Text
        Password = PasswordTextBox.Text
        ' A disabled checkbox still reports Checked, so Remember follows the box even when
        ' EnableRememberCheckBox is false.
        pRemember = RememberCheckBox.Checked
        ' OKButton has no DialogResult of its own, so this assignment is what closes a modal
        ' dialog with OK; Cancel leaves UserName, Password and Remember unchanged.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
