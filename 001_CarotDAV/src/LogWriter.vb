' Appends timestamped lines to one log file. The path and the on/off switch are shared fields
' guarded by a single lock. WriteException and WriteNotification go through WriteMessage, which
' adds a bracketed type and an invariant-culture timestamp before InternalWriteLine. That method
' writes nothing unless Enabled is true and a path is set, and it swallows write failures so
' logging never throws to callers.
Imports System.IO
Imports System.Text
Imports System.Globalization

''' <summary>
''' ログを書ã込むæ©Ÿèƒ½ã‚’æä¾›ã™ã‚‹ã€‚åŒæœŸåŒ–ã•ã‚Œã¦ã„ã‚‹ã€‚
''' </summary>
''' <remarks>
''' Enabledプロパティã‚’trueã«ã—ãªã„ã¨ç„¡åйã®ã¾ã¾ã€‚
''' </remarks>
Public NotInheritable Class LogWriter
    ''' <summary>
    ''' Nothing means there is no log target; the setter turns an empty string into Nothing.
    ''' </summary>
    Private Shared pLogFilePath As String
    Private Shared pEnabled As Boolean = False
    ''' <summary>
    ''' One lock guards both fields and serializes file appends, so lines from different threads are
    ''' not interleaved.
    ''' </summary>
    Private Shared ReadOnly pSyncObject As New Object()

    ''' <summary>
    ''' The private constructor prevents instances, because every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' é€ä¿¡ãƒ»å—ä¿¡çŠ¶æ³ã‚’è¨˜éŒ²ã™ã‚‹ãƒ•ã‚¡ã‚¤ãƒ«ã®ãƒ‘ã‚¹ã‚’å–å¾—ã€è¨å®šã™ã‚‹ã€‚
    ''' </summary>
    Public Shared Property LogFilePath As String
        Get
            SyncLock pSyncObject
                Return pLogFilePath
            End SyncLock
        End Get
        Set
            ' Treating an empty path as unset lets InternalWriteLine's single Nothing check cover
            ' both cases.
            If value IsNot Nothing AndAlso value.Length = 0 Then
                value = Nothing
            End If

            SyncLock pSyncObject
                pLogFilePath = value
            End SyncLock
        End Set
    End Property

    Public Shared Property Enabled As Boolean
        Get
            SyncLock pSyncObject
                Return pEnabled
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock pSyncObject
                pEnabled = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' ログをクリア(åé™¤)ã™ã‚‹ã€‚
    ''' </summary>
    Public Shared Sub ClearLog()
        Try
            ' Enabled is not checked here, and errors are ignored, including the one File.Delete
            ' raises when no path is set.
            File.Delete(LogFilePath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 例外情報をログã«æ›¸ãè¾¼ã‚€ã€‚
    ''' </summary>
    Public Shared Sub WriteException(ByVal ex As Exception)
        ' The exception text, message and stack trace are joined with "---" and a line break, so
        ' one entry can span several lines.
        WriteMessage("Exception", ex.ToString & "---" & ex.Message & vbCrLf & ex.StackTrace)
    End Sub
    ''' <summary>
    ''' 通知ã®æ–‡å—列をログã«æ›¸ãè¾¼ã‚€ã€‚
    ''' </summary>
    Public Shared Sub WriteNotification(ByVal message As String)
        WriteMessage("Notification", message)
    End Sub


    ''' <summary>
    ''' ログã«æ›¸ãè¾¼ã‚€ã€‚
    ''' </summary>
    ''' <param name="type">文字列ã®å…ˆé ã«ä»˜åŠ ã—ãŸã„æ–‡å—列</param>
    ''' <param name="message">テキスト</param>
    Public Shared Sub WriteMessage(ByVal type As String, ByVal message As String)
        ' The result has the shape "[Notification] yyyy/MM/dd HH:mm:ss text". Invariant culture
        ' keeps '/' and ':' as separators whatever the machine's locale.
        InternalWriteLine(String.Join("", New String() {"[", type, "]", " ", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture), " ", message}))
    End Sub

    Private Shared Sub InternalWriteLine(ByVal message As String)
        SyncLock pSyncObject
            ' The checks run inside the lock, so a concurrent change to Enabled or the path cannot
            ' land between the check and the write.
            If Not pEnabled Then
                Return
            End If

            If pLogFilePath Is Nothing Then
                Return
            End If

            Try
                ' The folder under the user's application data may not exist yet.
                Directory.CreateDirectory(Path.GetDirectoryName(pLogFilePath))
                ' The file is opened in append mode and closed after each line, so no handle stays
                ' open between writes.
                Using w As New StreamWriter(pLogFilePath, True, Encoding.UTF8)
                    w.WriteLine(message)
                End Using
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

End Class
