' Stand-in for the Windows service control manager: a host program run as
' "mono scm.exe <service.exe>". It does what mono-service does (the ServiceBase.RunService hook,
' OnStart by reflection), records the service's pid and image for ServiceController, and carries out
' the stop and custom-command requests that ServiceController writes into the control file.
Public Class Host
    Shared mImage As String

    Public Shared Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono scm.exe <service.exe>")
            Return 2
        End If
        mImage = Path.GetFullPath(args(0))
        Dim hook As FieldInfo = GetType(ServiceBase).GetField("RunService", BindingFlags.Static Or BindingFlags.NonPublic)
        hook.SetValue(Nothing, [Delegate].CreateDelegate(hook.FieldType, GetType(Host).GetMethod("Run", BindingFlags.Static Or BindingFlags.Public)))
        Dim entry As MethodInfo = Assembly.LoadFrom(mImage).EntryPoint
        entry.Invoke(Nothing, If(entry.GetParameters().Length = 0, Nothing, New Object() {New String() {}}))
        Return 0
    End Function

    Public Shared Sub Run(services As ServiceBase())
        Dim service As ServiceBase = services(0)
        Dim name As String = service.ServiceName
        Dim control As String = ServiceController.StateFile(name, "ctl")
        File.Delete(control)
        File.WriteAllLines(ServiceController.StateFile(name, "svc"),
                           {Process.GetCurrentProcess().Id.ToString(), mImage, Assembly.GetExecutingAssembly().Location})
        Invoke(service, "OnStart", New Object() {New String() {}})
        Console.WriteLine(name & " started")
        Do
            Threading.Thread.Sleep(200)
            If Not File.Exists(control) Then Continue Do
            Dim requests As String() = File.ReadAllLines(control)
            ' A stop request stays in the file while OnStop runs, so the service shows as stop pending;
            ' other requests are taken out first, so one sent while they run waits for the next round.
            If Not requests.Contains("stop") Then File.Delete(control)
            For Each request As String In requests
                If request = "stop" Then
                    Invoke(service, "OnStop", New Object() {})
                    Console.WriteLine(name & " stopped")
                    Environment.Exit(0)
                ElseIf IsNumeric(request) Then
                    Invoke(service, "OnCustomCommand", New Object() {CInt(request)})
                End If
            Next
        Loop
    End Sub

    Shared Sub Invoke(service As ServiceBase, method As String, args As Object())
        Try
            GetType(ServiceBase).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(service, args)
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(method & ": " & ex.InnerException.ToString())
        End Try
    End Sub
End Class
