Public Class AboutForm

    Private Sub AboutForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim app As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim productName, version, copyright As String


        version = app.GetName().Version.ToString(3)
        ' Index 0 needs the assembly to carry a product attribute; with none the array is empty
        ' and this throws.
        productName = DirectCast(app.GetCustomAttributes( _
                        GetType(System.Reflection.AssemblyProductAttribute), False)( _
                        0), System.Reflection.AssemblyProductAttribute).Product
        copyright = DirectCast(app.GetCustomAttributes( _
                        GetType(System.Reflection.AssemblyCopyrightAttribute), False)( _
                        0), System.Reflection.AssemblyCopyrightAttribute).Copyright


        lblSoftwareName.Text = productName & " " & version
        lblCopy.Text = copyright
        SupportLinkLabel.Text = "http://support.example/"
        EnvironmentLabel.Text = "running on .Net" & _
            System.Environment.Version.ToString()
        ' Pins the picture to the client area's bottom-right corner; a 400x300 client and 64x64
        ' picture give (336, 236).
        PictureBox1.Location = New System.Drawing.Point( _
            Me.ClientRectangle.Width - PictureBox1.Width, _
            Me.ClientRectangle.Height - PictureBox1.Height)
    End Sub

    Private Sub SupportLinkLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SupportLinkLabel.Click
        Me.SupportLinkLabel.LinkVisited = True
        ' Errors from launching the browser are swallowed, so a failed launch shows nothing.
        Try
            Valrador.Fs.UriUtil.OpenInBrowser(SupportLinkLabel.Text)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        Try
            ' The picture reuses the label's text as its target address.
            Valrador.Fs.UriUtil.OpenInBrowser(SupportLinkLabel.Text)
        Catch ex As Exception
        End Try
    End Sub
End Class
