''' <summary>
''' Writes one line to a log view; MainForm passes it to Invoke from worker threads.
''' </summary>
Public Delegate Sub WriteLineLogDel(ByVal str As String)
