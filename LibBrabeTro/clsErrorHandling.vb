''' <summary>
''' Reports errors: the text is written to gLog and shown to the user.
''' </summary>
Public Class clsErrorHandling

    ''' <summary>
    ''' Logs the error and shows it in a message box unless ClsGlobal.gNoMsgBox is set or the thread is being aborted.
    ''' </summary>
    Public Shared Sub HandleError(ByVal ex As Exception, Optional ByVal Where As String = "")
        Dim s As String = MakeErrText(ex, Where, False)
        Try
            ClsGlobal.gLog.WriteException(ex, TraceEventType.Error, s)
        Catch
        End Try
        If Not ClsGlobal.gNoMsgBox AndAlso TypeOf ex IsNot Threading.ThreadAbortException Then MsgBox(s, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")
    End Sub

    ''' <summary>
    ''' The place, the exception's type and message, those of its inner exceptions, and (unless
    ''' blnShort is set) the last status text and the stack trace.
    ''' </summary>
    Public Shared Function MakeErrText(ByVal ex As Exception, Optional ByVal Where As String = "", Optional ByVal blnShort As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        If Not String.IsNullOrEmpty(Where) Then sb.AppendLine("Error in " & Where)
        Dim e As Exception = ex
        While e IsNot Nothing
            sb.AppendLine(e.GetType.Name & ": " & e.Message)
            e = e.InnerException
        End While
        If Not blnShort Then
            sb.AppendLine("Status: " & ClsGlobal.gStatus)
            If ex IsNot Nothing Then sb.AppendLine(ex.StackTrace)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The same text for VB's Err object.
    ''' </summary>
    Public Shared Function MakeErrText(ByVal e As ErrObject) As String
        If e.GetException IsNot Nothing Then Return MakeErrText(e.GetException)
        Return "Error " & e.Number & ": " & e.Description & " (" & e.Source & ")"
    End Function
End Class
