Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Each test shows a Form1 against its own SERVICES_DIR, clicks its buttons and reads what it
''' shows. The service writes its process id to a file, so the test can see which process runs.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly Services As String = IO.Path.Combine(Folder, "services")
    Private Form As Form1

    Public Sub New()
        IO.Directory.CreateDirectory(Services)
        Environment.SetEnvironmentVariable("SERVICES_DIR", Services)
        Define("exec sleep 600")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        ' Every process the service ran is ended, whatever the test left behind
        For Each Pid As Integer In Pids().Where(AddressOf IsAlive)
            Process.GetProcessById(Pid).Kill()
        Next
        IO.Directory.Delete(Folder, True)
    End Sub

    ' The MSSQL$ACT7 definition: logs its own process id, then runs the command in its place
    Private Sub Define(ByVal Command As String)
        IO.File.WriteAllText(IO.Path.Combine(Services, "MSSQL$ACT7"), "echo $$ >> '" & Folder & "/pids'; " & Command)
    End Sub

    ' The process ids the service was started with, oldest first
    Private Function Pids() As Integer()
        If Not IO.File.Exists(Folder & "/pids") Then Return New Integer() {}
        Return IO.File.ReadAllLines(Folder & "/pids").Select(Function(Line) CInt(Line)).ToArray()
    End Function

    Private Shared Function IsAlive(ByVal Pid As Integer) As Boolean
        Return IO.Directory.Exists("/proc/" & Pid)
    End Function

    ' Starts the service as another program would, before the form opens
    Private Sub StartService()
        ServiceProcess.ServiceController.GetServices().Single(Function(Service) Service.ServiceName = "MSSQL$ACT7").Start()
        WaitFor(Function() Pids().Length = 1, 5)
    End Sub

    ' Lets the form's messages run until the condition holds or the time runs out
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer) As Boolean
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Condition() OrElse Now > Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return Condition()
    End Function

    Private Sub ShowForm()
        Form = New Form1
        Form.Show()
    End Sub

    Private ReadOnly Property Status() As String
        Get
            Return Form.Controls("lblSQLStatus").Text
        End Get
    End Property

    Private Function Button(ByVal Name As String) As Button
        Return CType(Form.Controls(Name), Button)
    End Function

    ' Shows the form and waits for its first refresh
    Private Sub ShowFormAndWait()
        ShowForm()
        Assert.True(WaitFor(Function() Status <> "ACT7 Current Status:  Unknown", 10))
    End Sub

    ''' <summary>
    ''' Reads the text of the first message box that opens within the time, and closes it. A timer
    ''' on this thread does the reading, since it ticks inside a message box's own loop as well.
    ''' </summary>
    Private Function ReadMessageBox(ByVal Seconds As Integer) As String
        Dim Text As String = Nothing
        Dim Watch As New Timer With {.Interval = 100}
        AddHandler Watch.Tick, Sub()
                                   For Each Box As Form In Application.OpenForms
                                       If Box.GetType.Name = "MessageBoxForm" Then
                                           Watch.Stop()
                                           Text = CStr(Box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box))
                                           Box.BeginInvoke(New MethodInvoker(AddressOf Box.Close))
                                           Exit For
                                       End If
                                   Next
                               End Sub
        Watch.Start()
        WaitFor(Function() Text IsNot Nothing, Seconds)
        Watch.Dispose()
        Return Text
    End Function

    <Fact>
    Public Sub StatusOnOpenShowsWhetherTheServiceRuns()
        ShowFormAndWait()
        Assert.Equal("ACT7 Current Status:  Not Running", Status)
        Assert.Equal("&Start", Button("cmdStartStop").Text)
        Assert.False(Button("cmdRestart").Enabled)
        Form.Dispose()

        StartService()
        ShowFormAndWait()
        Assert.Equal("ACT7 Current Status:  Running", Status)
        Assert.Equal("&Stop", Button("cmdStartStop").Text)
        Assert.True(Button("cmdRestart").Enabled)
    End Sub

    <Fact>
    Public Sub StartRunsTheServiceProcess()
        ShowFormAndWait()
        Button("cmdStartStop").PerformClick()
        Assert.True(WaitFor(Function() Status = "ACT7 Current Status:  Running" AndAlso Button("cmdStartStop").Enabled, 10))
        Assert.True(IsAlive(Pids().Single()))
    End Sub

    <Fact>
    Public Sub StopEndsTheServiceProcess()
        StartService()
        ShowFormAndWait()
        Button("cmdStartStop").PerformClick()
        ' Restart waits while the service stops
        Assert.False(Button("cmdRestart").Enabled)
        Assert.True(WaitFor(Function() Status = "ACT7 Current Status:  Not Running" AndAlso Button("cmdStartStop").Enabled, 10))
        Assert.True(WaitFor(Function() Not IsAlive(Pids().Single()), 5))
    End Sub

    <Fact>
    Public Sub StopThatEndsAfterTheFormClosesStillFinishes()
        StartService()
        ShowFormAndWait()
        Form.Close()
        ' The stop worker runs on this thread, so that an error in it fails the test
        GetType(Form1).GetMethod("StopWorker", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, Nothing)
        Assert.True(WaitFor(Function() Not IsAlive(Pids().Single()), 5))
    End Sub

    <Fact>
    Public Sub RestartRunsANewServiceProcess()
        StartService()
        ShowFormAndWait()
        Button("cmdRestart").PerformClick()
        Assert.True(WaitFor(Function() Pids().Length = 2 AndAlso Button("cmdRestart").Enabled, 20))
        Assert.Equal("ACT7 Current Status:  Running", Status)
        Assert.False(IsAlive(Pids()(0)))
        Assert.True(IsAlive(Pids()(1)))
    End Sub

#Region "Error paths"

    <Fact>
    Public Sub ServicesThatCannotBeListedShowTheMessageAndNotRunning()
        Environment.SetEnvironmentVariable("SERVICES_DIR", IO.Path.Combine(Folder, "nowhere"))
        ShowForm()
        Assert.Contains("Could not get a list of running services", ReadMessageBox(10))
        Assert.True(WaitFor(Function() Status = "ACT7 Current Status:  Not Running", 5))
    End Sub

    <Fact>
    Public Sub ServiceThatIgnoresSigtermShowsTheTimeoutMessage()
        Define("trap '' TERM; exec sleep 600")
        StartService()
        ShowFormAndWait()
        Button("cmdStartStop").PerformClick()
        Assert.Contains("did not stop within 30 seconds", ReadMessageBox(40))
        Assert.True(IsAlive(Pids().Single()))
    End Sub

#End Region

End Class
