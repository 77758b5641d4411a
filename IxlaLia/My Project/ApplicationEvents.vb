Namespace My
    Partial Friend Class MyApplication
        ' Held for the life of the window; a second start cannot take it.
        Private Shared mInstanceLock As IO.FileStream

        ''' <summary>
        ''' A second start asks the running window to come forward (StatusCheck reads MSG) and leaves.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Microsoft.Win32.RegistrySync.Start()
            mInstanceLock = New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath(), "IxlaLia.lock"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            Try
                mInstanceLock.Lock(0, 1)
            Catch ex As IO.IOException
                Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").SetValue("MSG", "UP")
                e.Cancel = True
            End Try
        End Sub
    End Class
End Namespace
