' Stand-in for the Windows service control manager's client class, compiled into the client and the
' engine so that it wins over Mono's ServiceController, which throws NotImplementedException. It
' reads what the scm host (Host.vb) records and hands stop and custom-command requests to it.
Namespace Global.System.ServiceProcess
    Public Class ServiceController
        Inherits Global.System.ComponentModel.Component
        Private ReadOnly mName As String

        Public Sub New(name As String)
            mName = name
        End Sub

        Friend Shared Function StateFile(name As String, kind As String) As String
            Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "scm")
            IO.Directory.CreateDirectory(folder)
            Return IO.Path.Combine(folder, name & "." & kind)
        End Function

        ' Lines of the record: host pid, service image, host image.
        Private Function Record() As String()
            Dim file As String = StateFile(mName, "svc")
            If Not IO.File.Exists(file) Then Throw New InvalidOperationException("Service " & mName & " was not found on computer '.'.")
            Return IO.File.ReadAllLines(file)
        End Function

        Private Function HostAlive() As Boolean
            Try
                Return Not Diagnostics.Process.GetProcessById(CInt(Record()(0))).HasExited
            Catch ex As ArgumentException
                Return False
            End Try
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Not HostAlive() Then Return ServiceControllerStatus.Stopped
                Dim control As String = StateFile(mName, "ctl")
                If IO.File.Exists(control) AndAlso IO.File.ReadAllText(control).Contains("stop") Then Return ServiceControllerStatus.StopPending
                Return ServiceControllerStatus.Running
            End Get
        End Property

        Public Sub Start()
            If HostAlive() Then Throw New InvalidOperationException("An instance of the service is already running.")
            Dim rec As String() = Record()
            Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & rec(2) & """ """ & rec(1) & """") With {
                .UseShellExecute = False, .WorkingDirectory = IO.Path.GetDirectoryName(rec(1))})
        End Sub

        Public Sub [Stop]()
            Send("stop")
        End Sub

        Public Sub ExecuteCommand(command As Integer)
            Send(command.ToString())
        End Sub

        Private Sub Send(request As String)
            If Not HostAlive() Then Throw New InvalidOperationException("The service has not been started.")
            IO.File.AppendAllText(StateFile(mName, "ctl"), request & vbLf)
        End Sub
    End Class
End Namespace
