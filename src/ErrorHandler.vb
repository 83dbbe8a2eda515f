Imports System.IO

Module ErrorHandler
    ''' <summary>
    ''' Appends the time, class, method and message to ErrorLog.txt beside the program when
    ''' bWriteLog is set, and shows the message when bShowMessage is set.
    ''' </summary>
    Public Sub WriteErrorLog(ByVal strMessage As String, ByVal bWriteLog As Boolean, ByVal strClass As String, ByVal strMethod As String, ByVal bShowMessage As Boolean, Optional ByVal strDetail As String = "")
        If bWriteLog Then
            File.AppendAllText(Path.Combine(apppath, "ErrorLog.txt"), Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & strClass & vbTab & strMethod & vbTab & strMessage & " " & strDetail & vbNewLine)
        End If
        If bShowMessage Then MsgBox(strMessage, MsgBoxStyle.Exclamation)
    End Sub
End Module
