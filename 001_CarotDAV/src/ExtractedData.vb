''' <summary>
''' What MainForm.ExtractDataObject found in clipboard or drag data.
''' </summary>
Public Class ExtractedData
    Public Enum DataType
        ''' <summary>Resources of a CarotDAVDataObject (this or another connection).</summary>
        CarotDAV
        ''' <summary>Local files and folders.</summary>
        FileDrop
    End Enum

    Public Type As DataType
    Public DataObject As CarotDAVDataObject
    Public Files() As String
    Public AllowedEffect As DragDropEffects
    ''' <summary>
    ''' The effect the source asks for (Move for a cut), None when it names none.
    ''' </summary>
    Public PreferredEffect As DragDropEffects
End Class
