' Stand-in for the Windows service control manager, built into the program in place of
' System.ServiceProcess where the build is not on Windows. The folder named by SERVICES_DIR
' holds one file a service: its name is the service's name, its text the shell command that
' runs it. A started service's process id is kept beside it, in the file <name>.pid.

Namespace Global.System.ServiceProcess

    ''' <summary>
    ''' The framework's values for the states that this stand-in reports.
    ''' </summary>
    Public Enum ServiceControllerStatus
        Stopped = 1
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController

        ' Path of the service's definition file
        Private ReadOnly Definition As String

        ''' <summary>
        ''' Read when the controller is made and then kept, as the framework's class does.
        ''' </summary>
        Public ReadOnly Status As ServiceControllerStatus

        Private Declare Function kill Lib "libc" (ByVal pid As Integer, ByVal sig As Integer) As Integer

        Private Sub New(ByVal Definition As String)
            Me.Definition = Definition
            Status = ReadStatus()
        End Sub

        ''' <summary>
        ''' Throws when SERVICES_DIR is unset or can't be read.
        ''' </summary>
        Public Shared Function GetServices() As ServiceController()
            Dim Folder As String = Environment.GetEnvironmentVariable("SERVICES_DIR")
            If String.IsNullOrEmpty(Folder) Then Throw New InvalidOperationException("SERVICES_DIR is not set")
            Return (From File In IO.Directory.GetFiles(Folder) Where Not File.EndsWith(".pid") Select New ServiceController(File)).ToArray()
        End Function

        Public ReadOnly Property ServiceName() As String
            Get
                Return IO.Path.GetFileName(Definition)
            End Get
        End Property

        ''' <summary>
        ''' Runs the service's command through /bin/sh and records its process id.
        ''' </summary>
        Public Sub Start()
            If ReadStatus() <> ServiceControllerStatus.Stopped Then Throw New InvalidOperationException("Service " & ServiceName & " is already running")
            ' Single quotes pass the command on as one word, each quote in it written '\''
            Dim Command As String = "'" & IO.File.ReadAllText(Definition).Replace("'", "'\''") & "'"
            Using Child As Process = Process.Start(New ProcessStartInfo("/bin/sh", "-c " & Command) With {.UseShellExecute = False})
                IO.File.WriteAllText(Definition & ".pid", Child.Id.ToString)
            End Using
        End Sub

        ''' <summary>
        ''' Sends the service's process SIGTERM and marks it stopping.
        ''' </summary>
        Public Sub [Stop]()
            If ReadStatus() = ServiceControllerStatus.Stopped Then Throw New InvalidOperationException("Service " & ServiceName & " is not running")
            Dim Pid As Integer = CInt(IO.File.ReadAllLines(Definition & ".pid")(0))
            kill(Pid, 15)
            IO.File.WriteAllText(Definition & ".pid", Pid & vbLf & "stopping")
        End Sub

        ' Stopped when no process is recorded, or it is gone or a zombie; StopPending after a Stop
        ' while it lives. The record is the process id, then "stopping" once a Stop was sent.
        Private Function ReadStatus() As ServiceControllerStatus
            If Not IO.File.Exists(Definition & ".pid") Then Return ServiceControllerStatus.Stopped
            Dim Record() As String = IO.File.ReadAllLines(Definition & ".pid")
            Dim ProcStat As String = "/proc/" & Record(0) & "/stat"
            If Not IO.File.Exists(ProcStat) Then Return ServiceControllerStatus.Stopped
            ' The state letter follows the command name in parentheses
            Dim State As String = IO.File.ReadAllText(ProcStat)
            If "ZX".Contains(State.Substring(State.LastIndexOf(")"c) + 2, 1)) Then Return ServiceControllerStatus.Stopped
            If Record.Length > 1 Then Return ServiceControllerStatus.StopPending
            Return ServiceControllerStatus.Running
        End Function

    End Class

End Namespace
