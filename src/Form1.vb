Option Compare Text

Imports System.ServiceProcess
Imports System.Threading

Public Class Form1


    ''' <summary>
    ''' Replaced on every Start/Stop click. The disabled buttons are what keep a second worker from
    ''' being created.
    ''' </summary>
    Dim WorkerThread As Threading.Thread = Nothing


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Run the sub to refresh the controls
        RefreshControls()
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the refresh on the UI thread and returns at once, so worker threads may
    ''' call this. The service query inside runs on the UI thread after the caller has moved on.
    ''' </summary>
    Private Sub RefreshControls(Optional ByVal DontEnable As Boolean = False)

        ' Make a delegate for our refresh routine
        Dim Refreshme As New delRefreshControls(AddressOf doRefreshControls)

        Try
            ' Refresh our controls
            Me.BeginInvoke(Refreshme, DontEnable)
        Catch ex As InvalidOperationException
            ' The form was closed while the worker ran, so there is nothing left to refresh.
        End Try

    End Sub

    ''' <summary>
    ''' With DontEnable True only the texts change and the buttons keep their disabled state.
    ''' Colours are set only when enabling, so a disabled button stays grey.
    ''' </summary>
    Private Sub doRefreshControls(ByVal DontEnable As Boolean)


        If IsSQLRunning() Then

            ' ACT7 SQL is running.
            ' Update the Status Label
            lblSQLStatus.Text = "ACT7 Current Status:  Running"
            ' Update the Start/Stop Button
            cmdStartStop.Text = "&Stop"
            If DontEnable = False Then cmdStartStop.BackColor = Drawing.Color.DarkRed
            If DontEnable = False Then cmdStartStop.ForeColor = Drawing.Color.White
            ' If we're in a disabled state, re-enable cmdStartStop
            If DontEnable = False Then cmdStartStop.Enabled = True
            ' Update the Restart Button
            If DontEnable = False Then cmdRestart.BackColor = Drawing.Color.Yellow
            If DontEnable = False Then cmdRestart.Enabled = True

        Else

            ' ACT7 SQL is not running.
            ' Update the Status Label
            lblSQLStatus.Text = "ACT7 Current Status:  Not Running"
            ' Update the Start/Stop Button
            cmdStartStop.Text = "&Start"
            If DontEnable = False Then cmdStartStop.BackColor = Drawing.Color.DarkGreen
            If DontEnable = False Then cmdStartStop.ForeColor = Drawing.Color.White
            ' If we're in a disabled state, re-enable cmdStartStop
            If DontEnable = False Then cmdStartStop.Enabled = True
            ' Update the Restart Button
            cmdRestart.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Control)
            ' Restart is always disabled when the service is not running, even with DontEnable
            ' False, since there is nothing to restart.
            cmdRestart.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Returns False when the list can't be read, so the form shows Not Running and offers Start
    ''' after a permissions error.
    ''' </summary>
    Private Function IsSQLRunning() As Boolean

        Try

            ' Do things the ugly way -- quick and dirty.
            ' This makes sure we don't try to change SQL during separate
            ' threads.  Facotring code and other cool addons are for
            ' application developers -- I don't have the time.

            ' Assume SQL is not running until we find out it is
            Dim SQLRunning As Boolean = False

            ' Get the list of running services
            For Each SysService As ServiceController In ServiceController.GetServices
                ' Any status other than Stopped counts as running, including paused and pending
                ' states, so the button offers Stop for them. And evaluates both sides, so Status
                ' is read for every service, and an error from any of them goes to the Catch
                ' below.
                If SysService.ServiceName.ToUpper = "MSSQL$ACT7" And SysService.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                    ' Theeeere's our SQL, and it's running!
                    SQLRunning = True
                    Exit For
                End If
            Next

            Return SQLRunning

        Catch ex As Exception
            MsgBox("Could not get a list of running services.  This most likely means that you do not have permissions to start or stop services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' The button text is only ever "&amp;Start" or "&amp;Stop", set by the designer and by
    ''' doRefreshControls. The choice of worker depends on it.
    ''' </summary>
    Private Sub cmdStartStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStartStop.Click

        ' The starting procedure we'll be using below.
        If cmdStartStop.Text = "&Start" Then
            ' The button tells us to start SQL.  
            ' Make a start worker thread.
            WorkerThread = New Threading.Thread(AddressOf StartWorker)
        ElseIf cmdStartStop.Text = "&Stop" Then
            ' The button tells us to stop SQL.  
            ' Make a stop worker thread.
            WorkerThread = New Threading.Thread(AddressOf StopWorker)
            cmdStartStop.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Control)
            ' Restart would work on the same service while it stops, so it waits too.
            cmdRestart.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Control)
            cmdRestart.Enabled = False
        End If


        ' Disable the button until we've finished working
        cmdStartStop.Enabled = False

        ' Start the thread
        WorkerThread.Start()

    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so MsgBox calls here show from that thread. Every path ends in
    ''' RefreshControls, which marshals back to the UI thread.
    ''' </summary>
    Private Sub StopWorker()

        Try
            ' Get the list of running services
            For Each SysService As ServiceController In ServiceController.GetServices
                ' There is no status check here. Stop is only offered when IsSQLRunning saw a
                ' status other than Stopped.
                If SysService.ServiceName.ToUpper = "MSSQL$ACT7" Then
                    ' Our service is running -- attempt to stop it.

                    Try
                        ' We can try stopping it with an event timeout.  This doesn't
                        ' always work, however, and the thread locks up.  Just 
                        ' setting a thread timeout would be rude, but it works on
                        ' every computer I've launched this on.

                        ' Start the stop procedure
                        SysService.Stop()

                        'Record our current time
                        Dim StartTime As Date = Now

                        ' Wait for our service's status to change
                        Do While SysService.Status <> ServiceProcess.ServiceControllerStatus.Stopped And (TimeSpan.FromTicks(Now.Ticks - StartTime.Ticks).TotalSeconds) < 30
                            ' Polling every 100 ms against a 30 second deadline gives at most
                            ' about 300 reloads of the service list. The deadline uses the wall
                            ' clock (Now), so a clock change during the wait shifts it.
                            System.Threading.Thread.Sleep(100)

                            ' Refresh our SysService object by re-loading the service list
                            For Each RefreshSysService As ServiceController In ServiceController.GetServices
                                ' ServiceController caches Status, so the service list is reloaded
                                ' to read a fresh state. Option Compare Text makes this =
                                ' comparison case-insensitive. If the service vanishes, the old
                                ' object keeps its cached status and the loop runs the full 30
                                ' seconds.
                                If RefreshSysService.ServiceName = SysService.ServiceName Then
                                    SysService = RefreshSysService
                                    Exit For
                                End If
                            Next

                        Loop
                        'Timeout is in effect, and we can't wait
                        ' in our separate thread forever!

                        ' Did it actually stop?
                        If SysService.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' No, it didn't
                            MsgBox("The ACT7 SQL instance did not stop within 30 seconds of the stop request.  You may need to reboot your computer in order to resolve this issue.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
                        Else
                            ' Yes, it did
                            ' Nothing special needs to happen here.
                        End If


                    Catch ex As Exception
                        MsgBox("Unable to stop the ACT7 SQL instance.  The error returned was " & ex.Message & ".  The most likely cause is insufficient permissions to manage services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
                    End Try

                    ' There's only one instance of SQL running at a time, so we
                    ' can stop looking after we've found and managed the service
                    Exit For

                End If
            Next
        Catch ex As Exception
            MsgBox("Could not get a list of running services.  This most likely means that you do not have permissions to start or stop services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
        End Try


        ' Always re-enable the appropriate buttons, regardless of what happens.
        RefreshControls()

    End Sub

    ''' <summary>
    ''' Runs on a worker thread. Failures are reported and the buttons are refreshed either way.
    ''' </summary>
    Private Sub StartWorker()

        Try

            ' Get the list of running services
            For Each SysService As ServiceController In ServiceController.GetServices
                ' Matches only when the service is not already Running. If it is running, nothing
                ' is done apart from the refresh.
                If SysService.ServiceName.ToUpper = "MSSQL$ACT7" And SysService.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    ' Our service isn't running -- attempt to start it.

                    Try
                        ' Try stopping our service if it's paused.
                        If SysService.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then SysService.Stop()
                    Catch ex As Exception
                        ' Don't care if it fails, we're going to continue with the start
                        ' operation regardless.
                    End Try

                    ' Start is not waited on, so the refresh shows whatever state the service has
                    ' reached by then.
                    Try
                        ' Start the service
                        SysService.Start()
                    Catch ex As Exception
                        MsgBox("Unable to start the ACT7 SQL instance.  The error returned was " & ex.Message & ".  The most likely cause is insufficient permissions to manage services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
                    End Try


                    ' There's only one instance of SQL running at a time, so we
                    ' can stop looking after we've found and managed the service
                    Exit For

                End If
            Next
        Catch ex As Exception
            MsgBox("Could not get a list of running services.  This most likely means that you do not have permissions to start or stop services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
        End Try

        ' Always re-enable the appropriate buttons, regardless of what happens.
        RefreshControls()

    End Sub
    ''' <summary>
    ''' Stops with the same 30 second wait, pauses 5 seconds, then starts only if the stop was
    ''' confirmed. In the worst case about 35 seconds pass before the start is attempted, with both
    ''' buttons disabled throughout.
    ''' </summary>
    Private Sub RestartWorker()

        ' Stop the SQL server.  Assume we failed until we know otherwise.
        Dim StoppedSQLOK As Boolean = False

        Try
            ' Get the list of running services
            For Each SysService As ServiceController In ServiceController.GetServices
                If SysService.ServiceName.ToUpper = "MSSQL$ACT7" Then
                    ' Our service is running -- attempt to stop it.

                    Try
                        ' We can try stopping it with an event timeout.  This doesn't
                        ' always work, however, and the thread locks up.  Just 
                        ' setting a thread timeout would be rude, but it works on
                        ' every computer I've launched this on.

                        ' Start the stop procedure
                        SysService.Stop()

                        'Record our current time
                        Dim StartTime As Date = Now

                        ' Wait for our service's status to change
                        Do While SysService.Status <> ServiceProcess.ServiceControllerStatus.Stopped And (TimeSpan.FromTicks(Now.Ticks - StartTime.Ticks).TotalSeconds) < 30
                            System.Threading.Thread.Sleep(100)

                            ' Refresh our SysService object by re-loading the service list
                            For Each RefreshSysService As ServiceController In ServiceController.GetServices
                                If RefreshSysService.ServiceName = SysService.ServiceName Then
                                    SysService = RefreshSysService
                                    Exit For
                                End If
                            Next

                        Loop
                        'Timeout is in effect, and we can't wait
                        ' in our separate thread forever!

                        ' Did it actually stop?
                        If SysService.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' No, it didn't
                            MsgBox("The ACT7 SQL instance did not stop within 30 seconds of the stop request.  You may need to reboot your computer in order to resolve this issue.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
                        Else
                            ' Yes, it did
                            ' We're supposed to try and start it again.
                            StoppedSQLOK = True
                        End If


                    Catch ex As Exception
                        MsgBox("Unable to stop the ACT7 SQL instance.  The error returned was " & ex.Message & ".  The most likely cause is insufficient permissions to manage services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
                    End Try

                    ' There's only one instance of SQL running at a time, so we
                    ' can stop looking after we've found and managed the service
                    Exit For

                End If
            Next
        Catch ex As Exception
            MsgBox("Could not get a list of running services.  This most likely means that you do not have permissions to start or stop services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
        End Try

        '==============================================================

        ' Refresh the status display, but keep the buttons disabled.
        RefreshControls(True)

        ' Wait for 5 seconds for SQL to settle.
        Threading.Thread.Sleep(5000)

        ' Did we stop SQL OK?
        If StoppedSQLOK Then
            ' Yes, it stopped.  Continue with the START procedure
            Try

                ' Get the list of running services
                For Each SysService As ServiceController In ServiceController.GetServices
                    ' Still checks for Running, because something else may have started the
                    ' service during the 5 second pause.
                    If SysService.ServiceName.ToUpper = "MSSQL$ACT7" And SysService.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                        ' Our service isn't running -- attempt to start it.

                        Try
                            ' Try stopping our service if it's paused.
                            If SysService.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then SysService.Stop()
                        Catch ex As Exception
                            ' Don't care if it fails, we're going to continue with the start
                            ' operation regardless.
                        End Try

                        Try
                            ' Start the service
                            SysService.Start()
                        Catch ex As Exception
                            MsgBox("Unable to start the ACT7 SQL instance.  The error returned was " & ex.Message & ".  The most likely cause is insufficient permissions to manage services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
                        End Try


                        ' There's only one instance of SQL running at a time, so we
                        ' can stop looking after we've found and managed the service
                        Exit For

                    End If
                Next
            Catch ex As Exception
                MsgBox("Could not get a list of running services.  This most likely means that you do not have permissions to start or stop services on your computer.  Please try again with Administrative permissions.", MsgBoxStyle.Critical, "Act! SQL Start/Stop")
            End Try


        End If

        ' Always re-enable the appropriate buttons, regardless of what happens.
        RefreshControls()

    End Sub

    ''' <summary>
    ''' The signature must match doRefreshControls, because BeginInvoke calls through this delegate.
    ''' </summary>
    Private Delegate Sub delRefreshControls(ByVal DontEnable As Boolean)


    ''' <summary>
    ''' Both buttons are disabled before the thread starts so a second click can't launch another
    ''' worker. The thread is a foreground thread by default, so closing the form keeps the process
    ''' alive until it returns.
    ''' </summary>
    Private Sub cmdRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRestart.Click

        ' Disable our buttons
        cmdStartStop.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Control)
        cmdStartStop.Enabled = False
        cmdRestart.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Control)
        cmdRestart.Enabled = False

        ' Make a thread for the restart
        Dim RestartThread As New Threading.Thread(AddressOf RestartWorker)

        ' Start the thread
        RestartThread.Start()

    End Sub

End Class
