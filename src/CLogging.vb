' Appends each message to the file given to SetLogFilePath, opening it in append mode as UTF-8 and
' closing it again each time. Every line is indented by two spaces. SpannedMsgToLog wraps the
' message in span tags before writing it.
Imports System.IO
Imports System.Text
Class CLogging
    Private m_sLogFilePath As String
    Public Sub _Log(ByVal logMessage As String, ByVal w As TextWriter)
        w.WriteLine("  {0}", logMessage)
    End Sub
    Public Sub SetLogFilePath(ByVal str As String)
        m_sLogFilePath = str
    End Sub
    Public Sub MsgToConsole(ByVal msg As String)
        System.Console.WriteLine(msg)
    End Sub
    Public Sub TextMsgToLog(ByVal msg As String)
        ' A path of "no" or "*" turns logging off. Any write failure, including a path that was
        ' never set, is swallowed, so logging never throws into its callers.
        If m_sLogFilePath = "no" Or m_sLogFilePath = "*" Then Exit Sub
        Try
            Using w As StreamWriter = New StreamWriter(m_sLogFilePath, True, System.Text.Encoding.UTF8)
                _Log(msg, w)
            End Using
        Catch ex As Exception
        End Try
    End Sub
    Public Sub SpannedMsgToLog(ByVal msg As String)
        TextMsgToLog("<span>" & msg & "</span>")
    End Sub
End Class
