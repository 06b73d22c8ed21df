' Runs as a tray-only program that watches up to five Windows services, looked up by fixed names,
' and lets the user stop, pause, continue or start each one from the tray icon's menu. Main probes
' each name and keeps a ServiceController for every one that resolves. It then builds a 22-entry
' context menu with four items per instance plus a separator and Exit, and starts a 5-second timer
' and a message loop with no form. GetServiceStatus is the one refresh point: the timer and every
' menu command call it to re-read each status, enable the matching items, rebuild the tooltip and
' pick the icon. The five controller fields, the fixed menu positions and the digit at the end of
' each caption must stay in step, because handlers find their instance from the caption and the
' status code addresses items by index.
Imports System.ServiceProcess

Module Monitor
    ''' <summary>
    ''' Tray icon whose tooltip lists one status code per found instance and whose image shows the
    ''' worst state among them; Main creates it and only ExitController disposes it.
    ''' </summary>
    Private mobNotifyIcon As NotifyIcon
    ''' <summary>
    ''' Holds the 22 menu entries in fixed positions: indices 0-3 for the first instance, 4-7 for
    ''' the second, and so on up to 16-19, then the separator at 20 and Exit at 21.
    ''' </summary>
    Private WithEvents mobContextMenu As ContextMenu
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on mobTimer_Tick attaches as soon as SetUpTimer
    ''' assigns a new Timer; a Forms timer raises Tick on the thread running the message loop, the
    ''' same thread as the menu handlers, never on a worker thread.
    ''' </summary>
    Private WithEvents mobTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' One controller per instance name; a field stays Nothing when that service could not be
    ''' found, and the status and exit code check for Nothing, while the command handlers depend on
    ''' the menu hiding the items of missing instances.
    ''' </summary>
    Private mobServiceController1 As System.ServiceProcess.ServiceController
    Private mobServiceController2 As System.ServiceProcess.ServiceController
    Private mobServiceController3 As System.ServiceProcess.ServiceController
    Private mobServiceController4 As System.ServiceProcess.ServiceController
    Private mobServiceController5 As System.ServiceProcess.ServiceController
    ''' <summary>
    ''' Public flag that Main sets True once any service lookup succeeds; it decides whether the
    ''' tray icon and message loop are created at all.
    ''' </summary>
    Public Running As Boolean = False
    Sub Main()
        ' Reset first because the lookups below only ever set it to True, never back to False.
        Running = False
        Try

            Try
                ' Constructing a ServiceController does not check that the service exists; reading
                ' CanStop on the next line makes it query the service manager, which throws
                ' InvalidOperationException for an unknown name, so control jumps to the Catch
                ' before Running is set.
                mobServiceController1 = New ServiceController("MelraTix E-mail Engine")
                Dim x As Boolean = mobServiceController1.CanStop
                Running = True
            Catch ex As Exception
                ' The constructor may have succeeded before the probe failed, so the controller is
                ' disposed before the field is cleared; a Nothing field is what all later code
                ' reads as an instance that is not installed.
                If (mobServiceController1 IsNot Nothing) Then
                    mobServiceController1.Dispose()
                End If
                mobServiceController1 = Nothing
            End Try

            Try
                ' The same probe repeats for the second through fifth names, each in its own Try,
                ' so one missing instance never stops the others from being found; with only
                ' instances 1 and 3 installed, fields 2, 4 and 5 end up Nothing and Running is
                ' True.
                mobServiceController2 = New ServiceController("MelraTix E-mail Engine 2")
                Dim x As Boolean = mobServiceController2.CanStop
                Running = True
            Catch ex As Exception
                If (mobServiceController2 IsNot Nothing) Then
                    mobServiceController2.Dispose()
                End If
                mobServiceController2 = Nothing
            End Try

            Try
                mobServiceController3 = New ServiceController("MelraTix E-mail Engine 3")
                Dim x As Boolean = mobServiceController3.CanStop
                Running = True
            Catch ex As Exception
                If (mobServiceController3 IsNot Nothing) Then
                    mobServiceController3.Dispose()
                End If
                mobServiceController3 = Nothing
            End Try

            Try
                mobServiceController4 = New ServiceController("MelraTix E-mail Engine 4")
                Dim x As Boolean = mobServiceController4.CanStop
                Running = True
            Catch ex As Exception
                If (mobServiceController4 IsNot Nothing) Then
                    mobServiceController4.Dispose()
                End If
                mobServiceController4 = Nothing
            End Try

            Try
                mobServiceController5 = New ServiceController("MelraTix E-mail Engine 5")
                Dim x As Boolean = mobServiceController5.CanStop
                Running = True
            Catch ex As Exception
                If (mobServiceController5 IsNot Nothing) Then
                    mobServiceController5.Dispose()
                End If
                mobServiceController5 = Nothing
            End Try

            ' Running is True when at least one of the five lookups succeeded; the tray icon
            ' starts only if some instance exists.
            If Not (Running) Then
                ' Shown only when none of the five names resolved; Main then returns without
                ' creating the icon or the message loop, so the process ends.
                MsgBox("MelraTix E-mail Engine Service was not found. Please install and try again.", , "MelraTix E-mail Engine Monitor")
                Exit Sub
            End If

            mobNotifyIcon = New NotifyIcon()
            ' Kept hidden while the menu is built and the timer is set up; it appears only when
            ' Visible is set True further down.
            mobNotifyIcon.Visible = False
            mobNotifyIcon.Text = "E-mail Engine Monitor"
            mobContextMenu = New ContextMenu()
            ' CreateMenu must run after all five lookups, because it hides the items of every
            ' instance whose field is Nothing.
            CreateMenu()
            mobNotifyIcon.ContextMenu = mobContextMenu

            ' The timer starts before the first status read. Its Tick handler calls
            ' GetServiceStatus every 5000 ms until Exit stops it.
            SetUpTimer()

            mobNotifyIcon.Visible = True

            ' Tick only fires once Application.Run pumps messages and the first interval is 5000
            ' ms, so this direct call sets the icon, tooltip and enabled items before the user can
            ' open the menu.
            GetServiceStatus()

            Running = True

            ' Runs a message loop with no main form; it returns only when ExitController calls
            ' Application.Exit, after which Main ends.
            System.Windows.Forms.Application.Run()
        Catch ex As Exception
            ' An exception that reaches this point is shown with its full text including the stack
            ' trace, and Main then returns, ending the program.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Set up the timer
    Private Sub SetUpTimer()
        mobTimer = New System.Windows.Forms.Timer()
        With mobTimer
            ' The interval is in milliseconds, so the tooltip and menu trail a change made outside
            ' this program by up to about 5 seconds, unless a menu command refreshes them sooner.
            .Interval = 5000
            .Start()
        End With
    End Sub

    'Create context menus
    Private Sub CreateMenu()
        ' All four items per instance are added even for missing instances, so the indices stay
        ' fixed: instance k owns items 4*(k-1) to 4*(k-1)+3, e.g. instance 3 owns 8 to 11. Every
        ' group shares the same four handlers, and the first group's captions end in a letter,
        ' which sends them to the handlers' Case Else.
        mobContextMenu.MenuItems.Add(New MenuItem("Stop", New EventHandler(AddressOf StopService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Pause", New EventHandler(AddressOf PauseService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Continue", New EventHandler(AddressOf ContinueService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Start", New EventHandler(AddressOf StartService)))
        ' Items of a missing instance are hidden rather than left out, so the index arithmetic in
        ' GetServiceStatus stays valid for the instances after it.
        If (mobServiceController1 Is Nothing) Then
            mobContextMenu.MenuItems.Item(0).Visible = False
            mobContextMenu.MenuItems.Item(1).Visible = False
            mobContextMenu.MenuItems.Item(2).Visible = False
            mobContextMenu.MenuItems.Item(3).Visible = False
        End If

        ' Captions end in the instance digit, which is how the shared handlers route the command;
        ' changing a caption's last character would send its command to a different instance.
        mobContextMenu.MenuItems.Add(New MenuItem("Stop 2", New EventHandler(AddressOf StopService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Pause 2", New EventHandler(AddressOf PauseService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Continue 2", New EventHandler(AddressOf ContinueService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Start 2", New EventHandler(AddressOf StartService)))
        If (mobServiceController2 Is Nothing) Then
            mobContextMenu.MenuItems.Item(4).Visible = False
            mobContextMenu.MenuItems.Item(5).Visible = False
            mobContextMenu.MenuItems.Item(6).Visible = False
            mobContextMenu.MenuItems.Item(7).Visible = False
        End If

        mobContextMenu.MenuItems.Add(New MenuItem("Stop 3", New EventHandler(AddressOf StopService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Pause 3", New EventHandler(AddressOf PauseService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Continue 3", New EventHandler(AddressOf ContinueService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Start 3", New EventHandler(AddressOf StartService)))
        If (mobServiceController3 Is Nothing) Then
            mobContextMenu.MenuItems.Item(8).Visible = False
            mobContextMenu.MenuItems.Item(9).Visible = False
            mobContextMenu.MenuItems.Item(10).Visible = False
            mobContextMenu.MenuItems.Item(11).Visible = False
        End If

        mobContextMenu.MenuItems.Add(New MenuItem("Stop 4", New EventHandler(AddressOf StopService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Pause 4", New EventHandler(AddressOf PauseService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Continue 4", New EventHandler(AddressOf ContinueService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Start 4", New EventHandler(AddressOf StartService)))
        If (mobServiceController4 Is Nothing) Then
            mobContextMenu.MenuItems.Item(12).Visible = False
            mobContextMenu.MenuItems.Item(13).Visible = False
            mobContextMenu.MenuItems.Item(14).Visible = False
            mobContextMenu.MenuItems.Item(15).Visible = False
        End If

        mobContextMenu.MenuItems.Add(New MenuItem("Stop 5", New EventHandler(AddressOf StopService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Pause 5", New EventHandler(AddressOf PauseService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Continue 5", New EventHandler(AddressOf ContinueService)))
        mobContextMenu.MenuItems.Add(New MenuItem("Start 5", New EventHandler(AddressOf StartService)))
        If (mobServiceController5 Is Nothing) Then
            mobContextMenu.MenuItems.Item(16).Visible = False
            mobContextMenu.MenuItems.Item(17).Visible = False
            mobContextMenu.MenuItems.Item(18).Visible = False
            mobContextMenu.MenuItems.Item(19).Visible = False
        End If

        ' A "-" caption renders as a separator; it and Exit come after all instance items, so they
        ' do not shift the instance indices.
        mobContextMenu.MenuItems.Add("-")
        mobContextMenu.MenuItems.Add(New MenuItem("Exit", New EventHandler(AddressOf ExitController)))

    End Sub

    'Gets status of the service and updates the menus according
    Private Sub GetServiceStatus()
        ' These two flags collect the worst state across all instances for the icon choice at the
        ' end of the method.
        Dim Stopped As Boolean = False
        Dim boolSomethingPaused As Boolean = False
        ' The tooltip is rebuilt from scratch on every call, and one line is appended per found
        ' instance. With all five running it is the 21-character title plus 3 characters for the
        ' first line and 4 for each of the other four, 40 in all, below the 63-character
        ' NotifyIcon tooltip limit.
        mobNotifyIcon.Text = "E-mail Engine Monitor"

        If Not (mobServiceController1 Is Nothing) Then
            ' ServiceController caches Status until Refresh is called, so this call is what lets
            ' each poll see the current state; the command handlers read Status without
            ' refreshing, so they act on the state from the last poll.
            mobServiceController1.Refresh()
            ' Each of the seven possible states enables only the commands that fit it: Paused
            ' allows Continue, Running allows Stop and Pause, Stopped allows Start, and any
            ' pending state disables all four until a later poll.
            Select Case mobServiceController1.Status
                Case ServiceControllerStatus.Paused
                    mobContextMenu.MenuItems(0).Enabled = False
                    mobContextMenu.MenuItems(1).Enabled = False
                    mobContextMenu.MenuItems(2).Enabled = True
                    mobContextMenu.MenuItems(3).Enabled = False
                    ' The first instance gets bare letters, while the others carry their digit,
                    ' e.g. P2 or R3, so their lines can be told apart in the tooltip.
                    mobNotifyIcon.Text &= vbCrLf & "P"
                    boolSomethingPaused = True
                Case ServiceControllerStatus.Running
                    mobContextMenu.MenuItems(0).Enabled = True
                    mobContextMenu.MenuItems(1).Enabled = True
                    mobContextMenu.MenuItems(2).Enabled = False
                    mobContextMenu.MenuItems(3).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "R"
                Case ServiceControllerStatus.Stopped
                    mobContextMenu.MenuItems(0).Enabled = False
                    mobContextMenu.MenuItems(1).Enabled = False
                    mobContextMenu.MenuItems(2).Enabled = False
                    mobContextMenu.MenuItems(3).Enabled = True
                    mobNotifyIcon.Text &= vbCrLf & "S"
                    Stopped = True
                Case ServiceControllerStatus.StartPending, _
                    ServiceControllerStatus.StopPending, _
                    ServiceControllerStatus.ContinuePending, _
                    ServiceControllerStatus.PausePending
                    mobContextMenu.MenuItems(0).Enabled = False
                    mobContextMenu.MenuItems(1).Enabled = False
                    mobContextMenu.MenuItems(2).Enabled = False
                    mobContextMenu.MenuItems(3).Enabled = False
                    ' Pending states share the P code and the paused flag with Paused, so neither
                    ' the tooltip nor the icon can tell a transition from a real pause.
                    mobNotifyIcon.Text &= vbCrLf & "P"
                    boolSomethingPaused = True
            End Select

            ' Pause and Continue are hidden, not just disabled, for a service that cannot pause;
            ' nothing in this module makes them visible again, so they stay hidden for the rest of
            ' the run.
            If Not (mobServiceController1.CanPauseAndContinue) Then
                mobContextMenu.MenuItems(1).Visible = False
                mobContextMenu.MenuItems(2).Visible = False
            End If
        End If

        ' The second through fifth blocks repeat the first with their own index range and suffix,
        ' e.g. instance 2 writes items 4 to 7 and tooltip codes such as R2.
        If Not (mobServiceController2 Is Nothing) Then
            mobServiceController2.Refresh()
            Select Case mobServiceController2.Status
                Case ServiceControllerStatus.Paused
                    mobContextMenu.MenuItems(4).Enabled = False
                    mobContextMenu.MenuItems(5).Enabled = False
                    mobContextMenu.MenuItems(6).Enabled = True
                    mobContextMenu.MenuItems(7).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P2"
                    boolSomethingPaused = True
                Case ServiceControllerStatus.Running
                    mobContextMenu.MenuItems(4).Enabled = True
                    mobContextMenu.MenuItems(5).Enabled = True
                    mobContextMenu.MenuItems(6).Enabled = False
                    mobContextMenu.MenuItems(7).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "R2"
                Case ServiceControllerStatus.Stopped
                    mobContextMenu.MenuItems(4).Enabled = False
                    mobContextMenu.MenuItems(5).Enabled = False
                    mobContextMenu.MenuItems(6).Enabled = False
                    mobContextMenu.MenuItems(7).Enabled = True
                    mobNotifyIcon.Text &= vbCrLf & "S2"
                    Stopped = True
                Case ServiceControllerStatus.StartPending, _
                    ServiceControllerStatus.StopPending, _
                    ServiceControllerStatus.ContinuePending, _
                    ServiceControllerStatus.PausePending
                    mobContextMenu.MenuItems(4).Enabled = False
                    mobContextMenu.MenuItems(5).Enabled = False
                    mobContextMenu.MenuItems(6).Enabled = False
                    mobContextMenu.MenuItems(7).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P2"
                    boolSomethingPaused = True
            End Select

            If Not (mobServiceController2.CanPauseAndContinue) Then
                mobContextMenu.MenuItems(5).Visible = False
                mobContextMenu.MenuItems(6).Visible = False
            End If
        End If

        If Not (mobServiceController3 Is Nothing) Then
            mobServiceController3.Refresh()
            Select Case mobServiceController3.Status
                Case ServiceControllerStatus.Paused
                    mobContextMenu.MenuItems(8).Enabled = False
                    mobContextMenu.MenuItems(9).Enabled = False
                    mobContextMenu.MenuItems(10).Enabled = True
                    mobContextMenu.MenuItems(11).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P3"
                    boolSomethingPaused = True
                Case ServiceControllerStatus.Running
                    mobContextMenu.MenuItems(8).Enabled = True
                    mobContextMenu.MenuItems(9).Enabled = True
                    mobContextMenu.MenuItems(10).Enabled = False
                    mobContextMenu.MenuItems(11).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "R3"
                Case ServiceControllerStatus.Stopped
                    mobContextMenu.MenuItems(8).Enabled = False
                    mobContextMenu.MenuItems(9).Enabled = False
                    mobContextMenu.MenuItems(10).Enabled = False
                    mobContextMenu.MenuItems(11).Enabled = True
                    mobNotifyIcon.Text &= vbCrLf & "S3"
                    Stopped = True
                Case ServiceControllerStatus.StartPending, _
                     ServiceControllerStatus.StopPending, _
                     ServiceControllerStatus.ContinuePending, _
                     ServiceControllerStatus.PausePending
                    mobContextMenu.MenuItems(8).Enabled = False
                    mobContextMenu.MenuItems(9).Enabled = False
                    mobContextMenu.MenuItems(10).Enabled = False
                    mobContextMenu.MenuItems(11).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P3"
                    boolSomethingPaused = True
            End Select

            If Not (mobServiceController3.CanPauseAndContinue) Then
                mobContextMenu.MenuItems(9).Visible = False
                mobContextMenu.MenuItems(10).Visible = False
            End If
        End If

        If Not (mobServiceController4 Is Nothing) Then
            mobServiceController4.Refresh()
            Select Case mobServiceController4.Status
                Case ServiceControllerStatus.Paused
                    mobContextMenu.MenuItems(12).Enabled = False
                    mobContextMenu.MenuItems(13).Enabled = False
                    mobContextMenu.MenuItems(14).Enabled = True
                    mobContextMenu.MenuItems(15).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P4"
                    boolSomethingPaused = True
                Case ServiceControllerStatus.Running
                    mobContextMenu.MenuItems(12).Enabled = True
                    mobContextMenu.MenuItems(13).Enabled = True
                    mobContextMenu.MenuItems(14).Enabled = False
                    mobContextMenu.MenuItems(15).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "R4"
                Case ServiceControllerStatus.Stopped
                    mobContextMenu.MenuItems(12).Enabled = False
                    mobContextMenu.MenuItems(13).Enabled = False
                    mobContextMenu.MenuItems(14).Enabled = False
                    mobContextMenu.MenuItems(15).Enabled = True
                    mobNotifyIcon.Text &= vbCrLf & "S4"
                    Stopped = True
                Case ServiceControllerStatus.StartPending, _
                    ServiceControllerStatus.StopPending, _
                    ServiceControllerStatus.ContinuePending, _
                    ServiceControllerStatus.PausePending
                    mobContextMenu.MenuItems(12).Enabled = False
                    mobContextMenu.MenuItems(13).Enabled = False
                    mobContextMenu.MenuItems(14).Enabled = False
                    mobContextMenu.MenuItems(15).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P4"
                    boolSomethingPaused = True
            End Select

            If Not (mobServiceController4.CanPauseAndContinue) Then
                mobContextMenu.MenuItems(13).Visible = False
                mobContextMenu.MenuItems(14).Visible = False
            End If
        End If

        If Not (mobServiceController5 Is Nothing) Then
            mobServiceController5.Refresh()
            Select Case mobServiceController5.Status
                Case ServiceControllerStatus.Paused
                    mobContextMenu.MenuItems(16).Enabled = False
                    mobContextMenu.MenuItems(17).Enabled = False
                    mobContextMenu.MenuItems(18).Enabled = True
                    mobContextMenu.MenuItems(19).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P5"
                    boolSomethingPaused = True
                Case ServiceControllerStatus.Running
                    mobContextMenu.MenuItems(16).Enabled = True
                    mobContextMenu.MenuItems(17).Enabled = True
                    mobContextMenu.MenuItems(18).Enabled = False
                    mobContextMenu.MenuItems(19).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "R5"
                Case ServiceControllerStatus.Stopped
                    mobContextMenu.MenuItems(16).Enabled = False
                    mobContextMenu.MenuItems(17).Enabled = False
                    mobContextMenu.MenuItems(18).Enabled = False
                    mobContextMenu.MenuItems(19).Enabled = True
                    mobNotifyIcon.Text &= vbCrLf & "S5"
                    Stopped = True
                Case ServiceControllerStatus.StartPending, _
                 ServiceControllerStatus.StopPending, _
                 ServiceControllerStatus.ContinuePending, _
                 ServiceControllerStatus.PausePending
                    mobContextMenu.MenuItems(16).Enabled = False
                    mobContextMenu.MenuItems(17).Enabled = False
                    mobContextMenu.MenuItems(18).Enabled = False
                    mobContextMenu.MenuItems(19).Enabled = False
                    mobNotifyIcon.Text &= vbCrLf & "P5"
                    boolSomethingPaused = True
            End Select

            If Not (mobServiceController5.CanPauseAndContinue) Then
                mobContextMenu.MenuItems(17).Visible = False
                mobContextMenu.MenuItems(18).Visible = False
            End If
        End If

        ' Icon precedence: any stopped instance wins, then any paused or pending one. The running
        ' icon appears only when every installed instance is running.
        ' Each My.Resources read makes a new Icon, so the one it replaces is disposed.
        Dim obOldIcon As System.Drawing.Icon = mobNotifyIcon.Icon
        ' For example, instance 1 running, instance 2 paused and instance 3 stopped gives the stop
        ' icon; with only 1 running and 2 paused it gives the paused icon.
        If (Stopped) Then
            mobNotifyIcon.Icon = My.Resources.EmailStop
        ElseIf (boolSomethingPaused) Then
            mobNotifyIcon.Icon = My.Resources.EmailPaused
        Else
            mobNotifyIcon.Icon = My.Resources.EmailRunning
        End If
        ' The old icon is disposed only after the new one is assigned, so the tray never shows a
        ' disposed icon; on the first call there is no old icon to dispose.
        If Not (obOldIcon Is Nothing) Then
            obOldIcon.Dispose()
        End If
    End Sub

    'Stops the service
    Private Sub StopService(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Zero stands for the first instance; the Case Else below handles it.
        Dim intService As Integer = 0
        Dim mnuItem As MenuItem

        mnuItem = sender
        ' The last caption character picks the instance: "Stop 4" ends in '4' and maps to 4, while
        ' "Stop" ends in 'p', matches no case and leaves 0.
        Select Case mnuItem.Text.Chars(mnuItem.Text.Length - 1)
            Case "2"c
                intService = 2
            Case "3"c
                intService = 3
            Case "4"c
                intService = 4
            Case "5"c
                intService = 5
        End Select

        ' Stop is sent only if the last poll saw Running and the service accepts stop requests;
        ' otherwise the click does nothing beyond the refresh below.
        Try
            Select Case intService
                Case 2
                    If (mobServiceController2.Status = ServiceControllerStatus.Running) Then
                        If (mobServiceController2.CanStop) Then
                            ' ServiceController.Stop also stops any services that depend on this
                            ' one before stopping it.
                            mobServiceController2.Stop()
                        End If
                    End If
                Case 3
                    If (mobServiceController3.Status = ServiceControllerStatus.Running) Then
                        If (mobServiceController3.CanStop) Then
                            mobServiceController3.Stop()
                        End If
                    End If
                Case 4
                    If (mobServiceController4.Status = ServiceControllerStatus.Running) Then
                        If (mobServiceController4.CanStop) Then
                            mobServiceController4.Stop()
                        End If
                    End If
                Case 5
                    If (mobServiceController5.Status = ServiceControllerStatus.Running) Then
                        If (mobServiceController5.CanStop) Then
                            mobServiceController5.Stop()
                        End If
                    End If
                Case Else
                    If (mobServiceController1.Status = ServiceControllerStatus.Running) Then
                        If (mobServiceController1.CanStop) Then
                            mobServiceController1.Stop()
                        End If
                    End If
            End Select
        Catch ex As InvalidOperationException
            ' The service manager refuses a command when the service has changed state since the
            ' last status read, or when the user lacks the rights to control it; the refusal is
            ' shown, and the status read below puts the menu right.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "MelraTix E-mail Engine Monitor")
        End Try
        ' Stop, Pause, Continue and Start return without waiting for the service to reach its new
        ' state, so this refresh usually shows a pending state with all four items disabled, and
        ' later ticks show the final state.
        GetServiceStatus()
    End Sub

    'Pauses the service
    Private Sub PauseService(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim intService As Integer = 0
        Dim mnuItem As MenuItem

        mnuItem = sender
        ' Same caption routing as StopService: "Pause 2" goes to instance 2 and the bare "Pause"
        ' goes to the first instance.
        Select Case mnuItem.Text.Chars(mnuItem.Text.Length - 1)
            Case "2"c
                intService = 2
            Case "3"c
                intService = 3
            Case "4"c
                intService = 4
            Case "5"c
                intService = 5
        End Select

        Try
            ' The menu enables Pause only for an instance the last poll saw as Running; a request
            ' the service manager cannot carry out raises InvalidOperationException, which is
            ' caught below.
            Select Case intService
                Case 2
                    If (mobServiceController2.Status <> ServiceControllerStatus.Paused) Then
                        If (mobServiceController2.CanPauseAndContinue) Then
                            mobServiceController2.Pause()
                        End If
                    End If
                Case 3
                    If (mobServiceController3.Status <> ServiceControllerStatus.Paused) Then
                        If (mobServiceController3.CanPauseAndContinue) Then
                            mobServiceController3.Pause()
                        End If
                    End If
                Case 4
                    If (mobServiceController4.Status <> ServiceControllerStatus.Paused) Then
                        If (mobServiceController4.CanPauseAndContinue) Then
                            mobServiceController4.Pause()
                        End If
                    End If
                Case 5
                    If (mobServiceController5.Status <> ServiceControllerStatus.Paused) Then
                        If (mobServiceController5.CanPauseAndContinue) Then
                            mobServiceController5.Pause()
                        End If
                    End If
                Case Else
                    If (mobServiceController1.Status <> ServiceControllerStatus.Paused) Then
                        If (mobServiceController1.CanPauseAndContinue) Then
                            mobServiceController1.Pause()
                        End If
                    End If
            End Select
        Catch ex As InvalidOperationException
            MsgBox(ex.Message, MsgBoxStyle.Critical, "MelraTix E-mail Engine Monitor")
        End Try
        GetServiceStatus()
    End Sub

    'Continues the service
    Private Sub ContinueService(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim intService As Integer = 0
        Dim mnuItem As MenuItem

        mnuItem = sender
        Select Case mnuItem.Text.Chars(mnuItem.Text.Length - 1)
            Case "2"c
                intService = 2
            Case "3"c
                intService = 3
            Case "4"c
                intService = 4
            Case "5"c
                intService = 5
        End Select

        Try
            ' Continue is sent only when the last poll saw Paused and the service still reports
            ' that it can pause and continue.
            Select Case intService
                Case 2
                    If (mobServiceController2.Status = ServiceControllerStatus.Paused) Then
                        If (mobServiceController2.CanPauseAndContinue) Then
                            mobServiceController2.Continue()
                        End If
                    End If
                Case 3
                    If (mobServiceController3.Status = ServiceControllerStatus.Paused) Then
                        If (mobServiceController3.CanPauseAndContinue) Then
                            mobServiceController3.Continue()
                        End If
                    End If
                Case 4
                    If (mobServiceController4.Status = ServiceControllerStatus.Paused) Then
                        If (mobServiceController4.CanPauseAndContinue) Then
                            mobServiceController4.Continue()
                        End If
                    End If
                Case 5
                    If (mobServiceController5.Status = ServiceControllerStatus.Paused) Then
                        If (mobServiceController5.CanPauseAndContinue) Then
                            mobServiceController5.Continue()
                        End If
                    End If
                Case Else
                    If (mobServiceController1.Status = ServiceControllerStatus.Paused) Then
                        If (mobServiceController1.CanPauseAndContinue) Then
                            mobServiceController1.Continue()
                        End If
                    End If
            End Select
        Catch ex As InvalidOperationException
            MsgBox(ex.Message, MsgBoxStyle.Critical, "MelraTix E-mail Engine Monitor")
        End Try
        GetServiceStatus()
    End Sub

    'Starts the Service
    Private Sub StartService(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim intService As Integer = 0
        Dim mnuItem As MenuItem

        mnuItem = sender
        Select Case mnuItem.Text.Chars(mnuItem.Text.Length - 1)
            Case "2"c
                intService = 2
            Case "3"c
                intService = 3
            Case "4"c
                intService = 4
            Case "5"c
                intService = 5
        End Select

        Try
            ' Start has no capability check: any instance the last poll saw as Stopped is started
            ' with no arguments.
            Select Case intService
                Case 2
                    If (mobServiceController2.Status = ServiceControllerStatus.Stopped) Then
                        mobServiceController2.Start()
                    End If
                Case 3
                    If (mobServiceController3.Status = ServiceControllerStatus.Stopped) Then
                        mobServiceController3.Start()
                    End If
                Case 4
                    If (mobServiceController4.Status = ServiceControllerStatus.Stopped) Then
                        mobServiceController4.Start()
                    End If
                Case 5
                    If (mobServiceController5.Status = ServiceControllerStatus.Stopped) Then
                        mobServiceController5.Start()
                    End If
                Case Else
                    If (mobServiceController1.Status = ServiceControllerStatus.Stopped) Then
                        mobServiceController1.Start()
                    End If
            End Select
        Catch ex As InvalidOperationException
            MsgBox(ex.Message, MsgBoxStyle.Critical, "MelraTix E-mail Engine Monitor")
        End Try
        GetServiceStatus()
    End Sub

    'Exits the application
    Private Sub ExitController(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The timer is stopped first so no Tick can call GetServiceStatus against the icon and
        ' controllers disposed below.
        mobTimer.Stop()
        mobTimer.Dispose()
        ' Hiding the icon before Dispose removes it from the tray at once, instead of leaving it
        ' until the pointer passes over it.
        mobNotifyIcon.Visible = False
        mobNotifyIcon.Dispose()
        ' Only instances that were found hold a controller; missing ones are Nothing and need no
        ' disposal.
        If Not (mobServiceController1 Is Nothing) Then
            mobServiceController1.Dispose()
        End If
        If Not (mobServiceController2 Is Nothing) Then
            mobServiceController2.Dispose()
        End If
        If Not (mobServiceController3 Is Nothing) Then
            mobServiceController3.Dispose()
        End If
        If Not (mobServiceController4 Is Nothing) Then
            mobServiceController4.Dispose()
        End If
        If Not (mobServiceController5 Is Nothing) Then
            mobServiceController5.Dispose()
        End If
        ' Ends the message loop started in Main, so Application.Run returns and the process exits.
        System.Windows.Forms.Application.Exit()
    End Sub

    'Timer interval elapsed
    Public Sub mobTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mobTimer.Tick
        ' Each tick re-reads every instance, so changes made outside this program, such as in the
        ' Services console, show up within one interval.
        GetServiceStatus()
    End Sub

End Module
