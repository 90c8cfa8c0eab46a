Namespace Global.xCore
    ''' <summary>
    ''' Writes to the program's log file, Updater.log in the folder the Updater runs in.
    ''' </summary>
    Public Module Logger
        Public Const LogFile As String = "Updater.log"

        ''' <summary>Appends a line with the time and the calling method's name.</summary>
        Public Sub Log(ByVal message As String, <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal caller As String = "")
            System.IO.File.AppendAllText(LogFile, F("{0:yyyy-MM-dd HH:mm:ss.fff} {1}: {2}{3}", Date.Now, caller, message, Environment.NewLine))
        End Sub

        ''' <summary>Logs the exception and shows its message in an error message box.</summary>
        Public Sub LogException(ByVal ex As Exception, ByVal message As String, <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal caller As String = "")
            LogException_LogOnly(ex, message, caller)
            MessageBox.Show(ex.Message, "Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>Logs the exception only.</summary>
        Public Sub LogException_LogOnly(ByVal ex As Exception, ByVal message As String, <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal caller As String = "")
            Log(F("{0} {1}", message, ex.ToString).Trim, caller)
        End Sub
    End Module
End Namespace
