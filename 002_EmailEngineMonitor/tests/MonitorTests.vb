Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' The tray monitor's status and command paths through its own code, against the service
''' control manager stand-in (stubs/ServiceProcess). Each "service" is a sleep process whose pid
''' the stand-in finds in its lock file, as it finds mono-service's.
''' </summary>
Public Class MonitorTests
    Implements IDisposable

    ''' <summary>
    ''' Every Monitor member the tests drive is private and shared, so it is reached only by
    ''' reflection through Run, GetMember and SetMember.
    ''' </summary>
    Private Shared ReadOnly Monitor As Type = Assembly.Load("EmailEngineMonitor").GetType("EmailEngineMonitor.Monitor")
    Private ReadOnly mRoot As String = Path.Combine(Path.GetTempPath(), "monitor-tests-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Monitor's state is shared and survives between tests in the same process. Clearing
    ''' controllers 1 to 5 stops an instance from an earlier test from showing up in this one.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("EMAILENGINE_SERVICES", mRoot)
        For i As Integer = 1 To 5
            SetMember("mobServiceController" & i, Nothing)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each lock As String In Directory.GetFiles(mRoot, "*.lock")
            Process.Start("kill", File.ReadAllText(lock).Trim()).WaitForExit()
        Next
        Directory.Delete(mRoot, True)
    End Sub

    <Fact>
    Public Sub StoppedServiceIsStartedAndStoppedFromTheMenu()
        Dim menu As ContextMenu = Watch(1, Install("MelraTix E-mail Engine", False, False))
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "S", Tooltip())
        ' Enabled reads the four menu items from index 0. Only the last one is enabled while the
        ' service is stopped.
        Assert.Equal({False, False, False, True}, Enabled(menu, 0))
        Assert.Equal("EmailStop", IconName())

        ' A label with no trailing digit drives instance 1; the test for instance 2 uses "Pause
        ' 2".
        Run("StartService", New MenuItem("Start"))
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "R", Await("R"))
        Assert.Equal({True, True, False, False}, Enabled(menu, 0))
        Assert.Equal("EmailRunning", IconName())

        Run("StopService", New MenuItem("Stop"))
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "S", Await("S"))
    End Sub

    ' Stopped elsewhere after the monitor's last read: the service manager refuses Stop, the
    ' monitor says so in a message box and shows the service stopped.
    <Fact>
    Public Sub RefusedStopIsShownAndTheStatusReadAgain()
        ' The monitor's controller reads Running once and keeps that status until it is refreshed.
        ' The service is then stopped through a second controller.
        Watch(1, Install("MelraTix E-mail Engine", False, True))
        Dim other As New ServiceController("MelraTix E-mail Engine")
        other.Stop()
        ' The wait uses a new controller each time, because a controller's Status stays cached
        ' until Refresh.
        SpinWait.SpinUntil(Function() New ServiceController("MelraTix E-mail Engine").Status = ServiceControllerStatus.Stopped, 5000)
        Dim shown As String = Nothing
        ' The refused Stop blocks Run inside a modal message box. That box's message loop still
        ' raises this timer's Tick, which records the box's title and closes it so Run can return.
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                        shown = box.Text
                                        box.Close()
                                    Next
                                End Sub
        Run("StopService", New MenuItem("Stop"))
        ' The timer is disposed so it cannot close forms opened by later steps.
        closer.Dispose()
        Assert.Equal("MelraTix E-mail Engine Monitor", shown)
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "S", Tooltip())
    End Sub

    <Fact>
    Public Sub PausableServiceIsPausedAndContinued()
        Dim menu As ContextMenu = Watch(1, Install("MelraTix E-mail Engine", True, True))
        Run("PauseService", New MenuItem("Pause"))
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "P", Await("P"))
        Assert.Equal({False, False, True, False}, Enabled(menu, 0))
        Assert.Equal("EmailPaused", IconName())

        Run("ContinueService", New MenuItem("Continue"))
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "R", Await("R"))
    End Sub

    ' The handlers pick the instance from the label's last character; an instance that can't
    ' pause loses its Pause and Continue items and ignores Pause.
    <Fact>
    Public Sub SecondInstanceWithoutPauseHidesPauseAndIgnoresIt()
        Dim menu As ContextMenu = Watch(2, Install("MelraTix E-mail Engine 2", False, True))
        ' The tooltip's trailing digit marks instance 2.
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "R2", Tooltip())
        Assert.False(menu.MenuItems(0).Visible)
        Assert.Equal({True, False, False, True}, {menu.MenuItems(4).Visible, menu.MenuItems(5).Visible, menu.MenuItems(6).Visible, menu.MenuItems(7).Visible})
        Run("PauseService", New MenuItem("Pause 2"))
        ' The tooltip is read straight away, without another GetServiceStatus, so it still shows
        ' the status from before Pause.
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "R2", Tooltip())
    End Sub

    <Fact>
    Public Sub MainFindsTheInstalledServiceAndExitEndsIt()
        Install("MelraTix E-mail Engine 3", False, True)
        ' Main blocks in its own message loop, so it runs on a background thread that the test can
        ' join later.
        Dim ui As New Thread(Sub() Monitor.GetMethod("Main").Invoke(Nothing, Nothing)) With {.IsBackground = True}
        ui.Start()
        ' Refresh is off, so the tooltip must be brought to "R3" by Main itself. Until Main
        ' creates the notify icon, Await sees Nothing and keeps waiting.
        Assert.Equal("E-mail Engine Monitor" & vbCrLf & "R3", Await("R3", False))
        Dim menu As ContextMenu = GetMember("mobContextMenu")
        Assert.Equal(22, menu.MenuItems.Count)
        Assert.Equal({False, True, False}, {menu.MenuItems(4).Visible, menu.MenuItems(8).Visible, menu.MenuItems(12).Visible})
        Assert.True(CType(GetMember("mobNotifyIcon"), NotifyIcon).Visible)

        Run("ExitController", New MenuItem("Exit"))
        ' Exit must end Main's loop within ten seconds.
        Assert.True(ui.Join(10000))
        Assert.False(CType(GetMember("mobNotifyIcon"), NotifyIcon).Visible)
    End Sub

    ' Records a service where the stand-in looks, optionally running: a sleep that ignores the
    ' pause and continue signals, its pid in the lock file named by the command's -l: option.
    Private Function Install(ByVal name As String, ByVal canPause As Boolean, ByVal running As Boolean) As String
        Dim folder As String = Path.Combine(mRoot, name)
        ' The lock file is named after the name's length. "... Engine 2" and "... Engine 3" are
        ' each two characters longer than the first instance's name, so the instances used here
        ' get separate lock files.
        Dim lock As String = Path.Combine(mRoot, name.Length & ".lock")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "command"), "(trap '' USR1 USR2; exec sleep 60) >/dev/null & echo $! > " & lock & "  # as mono-service -l:" & lock & vbLf)
        If canPause Then File.WriteAllText(Path.Combine(folder, "CanPauseAndContinue"), "")
        If running Then
            ' sh returns at once because the sleep runs in the background, and the pid is already
            ' written when WaitForExit returns.
            Process.Start("/bin/sh", """" & Path.Combine(folder, "command") & """").WaitForExit()
        End If
        Return name
    End Function

    ' Sets up instance n as Main and CreateMenu do, and reads its status once.
    Private Function Watch(ByVal n As Integer, ByVal name As String) As ContextMenu
        SetMember("mobServiceController" & n, New ServiceController(name))
        SetMember("mobNotifyIcon", New NotifyIcon())
        SetMember("mobContextMenu", New ContextMenu())
        Run("CreateMenu")
        Run("GetServiceStatus")
        Return GetMember("mobContextMenu")
    End Function

    Private Function Tooltip() As String
        Return CType(GetMember("mobNotifyIcon"), NotifyIcon).Text
    End Function

    ' The tooltip once it ends in the given state, read again as the five-second tick would.
    Private Function Await(ByVal state As String, Optional ByVal refresh As Boolean = True) As String
        For i As Integer = 1 To 100
            ' The state is matched right after the line break. That way "R" does not match a
            ' tooltip ending "R2", whose last line is "R2".
            If GetMember("mobNotifyIcon") IsNot Nothing AndAlso Tooltip().EndsWith(vbLf & state) Then Exit For
            Thread.Sleep(100)
            If refresh Then Run("GetServiceStatus")
        Next
        Return Tooltip()
    End Function

    Private Function IconName() As String
        ' The shown icon is identified by comparing one pixel at (8,8) with each resource icon.
        ' Single throws unless exactly one of the three matches.
        Dim shown As Color = CType(GetMember("mobNotifyIcon"), NotifyIcon).Icon.ToBitmap().GetPixel(8, 8)
        Dim resources As New Resources.ResourceManager("EmailEngineMonitor.Resources", Monitor.Assembly)
        Return {"EmailRunning", "EmailPaused", "EmailStop"}.Single(Function(n) CType(resources.GetObject(n), Icon).ToBitmap().GetPixel(8, 8) = shown)
    End Function

    Private Shared Function Enabled(ByVal menu As ContextMenu, ByVal first As Integer) As Boolean()
        Return Enumerable.Range(first, 4).Select(Function(i) menu.MenuItems(i).Enabled).ToArray()
    End Function

    Private Shared Sub Run(ByVal name As String, ByVal ParamArray sender() As Object)
        Dim method As MethodInfo = Monitor.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static)
        ' Menu handlers are called with the given sender and EventArgs.Empty. With no sender, the
        ' method is called with no arguments.
        method.Invoke(Nothing, If(sender.Length = 0, Nothing, New Object() {sender(0), EventArgs.Empty}))
    End Sub

    Private Shared Function GetMember(ByVal name As String) As Object
        Dim field As FieldInfo = Monitor.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static)
        ' When no field has the plain name, the field with the same name prefixed by "_" is read
        ' instead. This matches members that SetMember reaches through a property.
        If field Is Nothing Then field = Monitor.GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Static)
        Return field.GetValue(Nothing)
    End Function

    Private Shared Sub SetMember(ByVal name As String, ByVal value As Object)
        Dim prop As PropertyInfo = Monitor.GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Static)
        If prop IsNot Nothing Then prop.SetValue(Nothing, value) Else Monitor.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub
End Class
