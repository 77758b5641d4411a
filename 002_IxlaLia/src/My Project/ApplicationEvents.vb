Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' A second start asks the running window to come forward (StatusCheck reads MSG) and leaves.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Dim Current As Process = Process.GetCurrentProcess()
            If Process.GetProcessesByName(Current.ProcessName).Any(Function(Other) Other.Id <> Current.Id) Then
                Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").SetValue("MSG", "UP")
                e.Cancel = True
            End If
        End Sub
    End Class
End Namespace
