' Stand-in for the data-pull host's framework (namespace ErrorsAndEvents): only what the plug-in calls.
Namespace ErrorsAndEvents

    Public Class dcs_Stdio

        Public Enum dcsLogLevel
            minimal
            veryverbose
        End Enum

        ''' <summary>
        ''' Appends szStatus to logfile as one line stamped MM-dd-yy HH:mm:ss. With no log file
        ''' named it writes nothing.
        ''' </summary>
        Public Shared Sub AddStatusLog(ByVal szStatus As String, ByVal logfile As String, Optional ByVal LogLevel As dcsLogLevel = dcsLogLevel.minimal)
            If String.IsNullOrEmpty(logfile) Then
                Return
            End If
            File.AppendAllText(logfile, Date.Now.ToString("MM-dd-yy HH:mm:ss") & " | " & szStatus.Trim & Environment.NewLine)
        End Sub

    End Class

End Namespace
