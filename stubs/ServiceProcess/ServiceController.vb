' Stand-in for the Windows service control manager as EmailEngineMonitor's ServiceController
' sees it (Mono's System.ServiceProcess.ServiceController throws NotImplementedException on Linux).
' Only the members Monitor.vb calls. A service is "installed" when the folder
' $EMAILENGINE_SERVICES/<service name> (default /tmp/emailengine-services/<service name>) holds:
'   command              - the shell line that starts it under mono-service; its -l:LOCKFILE
'                          option names the lock file where mono-service keeps the pid
'   CanPauseAndContinue  - present only if the service accepts pause and continue
'   displayname          - its display name, by which it is found too (see ManagedInstallerClass.vb)
' Status: Running while the pid in the lock file lives, Paused after Pause (the "paused" file),
' otherwise Stopped. Stop/Pause/Continue send TERM/USR1/USR2 to that pid (like Windows', they throw
' InvalidOperationException when it is not running); Start runs the command.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        Inherits ComponentModel.Component

        Private ReadOnly mName As String
        Private ReadOnly mFolder As String
        Private mStatus As ServiceControllerStatus = 0

        Public Sub New(ByVal name As String)
            mName = name
            Dim root As String = Environment.GetEnvironmentVariable("EMAILENGINE_SERVICES")
            If String.IsNullOrEmpty(root) Then root = "/tmp/emailengine-services"
            mFolder = Path.Combine(root, name)
            ' Like Windows', it finds a service by its display name too (the file displayname).
            If Not Directory.Exists(mFolder) AndAlso Directory.Exists(root) Then
                mFolder = If(Directory.GetDirectories(root).FirstOrDefault(Function(d) File.Exists(Path.Combine(d, "displayname")) AndAlso File.ReadAllText(Path.Combine(d, "displayname")) = name), mFolder)
            End If
        End Sub

        ' Like the real one, Status is read once and kept until Refresh.
        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                If mStatus = 0 Then
                    If ProcessId() = "" Then
                        mStatus = ServiceControllerStatus.Stopped
                    ElseIf File.Exists(Path.Combine(mFolder, "paused")) Then
                        mStatus = ServiceControllerStatus.Paused
                    Else
                        mStatus = ServiceControllerStatus.Running
                    End If
                End If
                Return mStatus
            End Get
        End Property

        Public ReadOnly Property CanStop() As Boolean
            Get
                Return Status <> ServiceControllerStatus.Stopped
            End Get
        End Property

        Public ReadOnly Property CanPauseAndContinue() As Boolean
            Get
                Command() ' throws when the service is not installed
                Return File.Exists(Path.Combine(mFolder, "CanPauseAndContinue"))
            End Get
        End Property

        Public Sub Refresh()
            mStatus = 0
        End Sub

        Public Sub Start()
            File.Delete(LockFile())
            File.Delete(Path.Combine(mFolder, "paused"))
            Process.Start(New ProcessStartInfo("/bin/sh", """" & Path.Combine(mFolder, "command") & """") With {.UseShellExecute = False})
        End Sub

        Public Sub [Stop]()
            Signal("TERM")
        End Sub

        Public Sub Pause()
            Signal("USR1")
            File.WriteAllText(Path.Combine(mFolder, "paused"), "")
        End Sub

        Public Sub [Continue]()
            Signal("USR2")
            File.Delete(Path.Combine(mFolder, "paused"))
        End Sub

        Private Function Command() As String
            If Not File.Exists(Path.Combine(mFolder, "command")) Then
                Throw New InvalidOperationException("Service " & mName & " was not found on computer '.'.")
            End If
            Return File.ReadAllText(Path.Combine(mFolder, "command"))
        End Function

        Private Function LockFile() As String
            Return Text.RegularExpressions.Regex.Match(Command(), "-l:(\S+)").Groups(1).Value.Trim(""""c, "'"c)
        End Function

        ' The pid in the lock file while that process lives (a zombie counts as ended), else "".
        Private Function ProcessId() As String
            Dim lock As String = LockFile()
            Try
                Dim pid As String = File.ReadAllText(lock).Trim()
                If Not File.ReadAllText("/proc/" & pid & "/stat").Split(")"c).Last().Trim().StartsWith("Z") Then Return pid
            Catch ex As IOException
            End Try
            Return ""
        End Function

        Private Sub Signal(ByVal name As String)
            Dim pid As String = ProcessId()
            If pid = "" Then Throw New InvalidOperationException("Cannot control " & mName & " service on computer '.': the service has not been started.")
            Process.Start("kill", "-" & name & " " & pid).WaitForExit()
        End Sub
    End Class

End Namespace
