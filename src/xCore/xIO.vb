Namespace Global.xCore
    Public Module xIO
        ''' <summary>
        ''' Runs fileName without the shell in workingDirectory and returns what it printed on
        ''' standard output. Waits at most timeout milliseconds, and ends the program past that.
        ''' Throws where the file cannot be started.
        ''' </summary>
        Public Function Process_Start(ByVal fileName As String, ByVal arguments As String, ByVal workingDirectory As String,
                                      ByVal timeout As Integer, ByVal showWindow As Boolean) As String
            Dim Output As New System.Text.StringBuilder
            Dim Info As New ProcessStartInfo(fileName, arguments) With {
                .WorkingDirectory = workingDirectory,
                .UseShellExecute = False,
                .CreateNoWindow = Not showWindow,
                .RedirectStandardOutput = True
            }
            Using Proc As Process = Process.Start(Info)
                AddHandler Proc.OutputDataReceived, Sub(sender, e)
                                                        If e.Data IsNot Nothing Then SyncLock Output : Output.AppendLine(e.Data) : End SyncLock
                                                    End Sub
                Proc.BeginOutputReadLine()
                If Not Proc.WaitForExit(timeout) Then Proc.Kill()
                ' Waiting again lets the output already read reach the handler.
                Proc.WaitForExit()
            End Using
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Function
    End Module
End Namespace
