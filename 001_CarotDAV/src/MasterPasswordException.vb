''' <summary>
''' Thrown by XmlSettingManager.LoadSetting when the settings are encrypted and no password, or a
''' wrong one, was given.
''' </summary>
<Serializable()> _
Public Class MasterPasswordException
    Inherits Exception

    Private pWrongPassword As Boolean

    Public Sub New(ByVal wrongpassword As Boolean)
        MyBase.New(If(wrongpassword, "Master password is wrong.", "Master password is required."))
        pWrongPassword = wrongpassword
    End Sub

    Public ReadOnly Property WrongPassword() As Boolean
        Get
            Return pWrongPassword
        End Get
    End Property
End Class
