' Log appends timestamped messages to text files in the executable's folder and echoes each one to
' the console. InitializeLog runs first: it takes EmailEngine.ServerName with slashes removed as
' the file prefix and deletes earlier matching logs. Both LogError overloads write under one lock
' or, when rethrow is set, throw instead. EmailError marks exceptions so the exception overload
' logs only their message. Setting Logging to False turns off writing and rethrowing alike.
Imports System.IO
Imports System.Threading

Public Class Log
    ''' <summary>
    ''' Holds the directory of the executing assembly and also serves as the lock for every write.
    ''' </summary>
    Private Shared LogFolder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
    Public Shared Logging As Boolean = True
    Private Shared ServerName As String = ""

    Public Shared Sub InitializeLog()
        Try
            ' remove only log files with ServerName
            ServerName = EmailEngine.ServerName.Replace("\", "").Replace("/", "")
            If Not String.IsNullOrEmpty(ServerName) Then
                Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(LogFolder, FileIO.SearchOption.SearchTopLevelOnly, ServerName & "???.txt")
                For Each filename As String In files
                    ' A file another process holds open fails to delete; the empty Catch skips it
                    ' and the loop goes on.
                    Try
                        ' Should delete all old logs, unless in use.
                        My.Computer.FileSystem.DeleteFile(filename)
                    Catch
                    End Try
                Next filename
            End If
        Catch
        End Try
    End Sub
    Public Shared Sub LogError(ByVal msg As String, Optional ByVal rethrow As Boolean = False)
        If Not Logging Then
            Return
        End If
        If Not rethrow Then
            ' primitive file logging
            SyncLock (LogFolder)
                msg = String.Format("[{0}] - {1}", Date.Now.ToString("MM/dd/yy HH:mm:ss"), msg)
                ' One file per server and thread: server "SQL01" on a thread named "Send" writes
                ' SQL01-Send.txt. An unnamed thread's Nothing equals "" in Visual Basic, so it
                ' gets no suffix.
                Dim file As String = LogFolder & "\" & EmailEngine.IsBlank(ServerName, "Log") & IIf(Thread.CurrentThread.Name = "", "", "-" & Thread.CurrentThread.Name) & ".txt"
                My.Computer.FileSystem.WriteAllText(file, msg & vbCrLf, True)
                Console.WriteLine(msg)
            End SyncLock
        Else
            Throw EmailError(msg)
        End If
    End Sub
    Public Shared Sub LogError(ByVal ex As Exception, Optional ByVal rethrow As Boolean = False)
        If Not Logging Then
            Return
        End If
        If Not rethrow Then
            ' primitive file logging
            SyncLock (LogFolder)
                ' An empty message writes nothing; Return inside SyncLock still releases the lock.
                If ex.Message = String.Empty Then
                    Return
                End If
                Dim file As String = LogFolder & "\" & EmailEngine.IsBlank(ServerName, "Log") & IIf(Thread.CurrentThread.Name = "", "", "-" & Thread.CurrentThread.Name) & ".txt"
                Dim msg As String = ""
                ' Exceptions built by EmailError log just their message, without type and stack
                ' trace.
                If ex.Data.Contains("Custom") Then
                    msg = String.Format("[{0}] - {1}{2}", Date.Now.ToString("MM/dd/yy HH:mm:ss"), ex.Message, vbCrLf)
                Else
                    msg = String.Format("[{0}] - {1}{2}", Date.Now.ToString("MM/dd/yy HH:mm:ss"), ex.ToString, vbCrLf)
                End If
                My.Computer.FileSystem.WriteAllText(file, msg, True)
                Console.Write(msg)
            End SyncLock
        Else
            Throw ex
        End If
    End Sub
    Public Shared Function EmailError(ByVal msg As String) As System.Exception
        Dim ex As New System.Exception(msg)
        ' The "Custom" key is the marker checked when the exception is logged.
        ex.Data.Add("Custom", True)
        Return ex
    End Function
End Class
