<ComponentModel.RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Configuration.Install.Installer

    Public Sub New()
        Installers.Add(New ServiceProcess.ServiceProcessInstaller With {.Account = ServiceProcess.ServiceAccount.LocalSystem})
        Installers.Add(New ServiceProcess.ServiceInstaller With {.ServiceName = "PrisaVex", .DisplayName = "PrisaVex", .StartType = ServiceProcess.ServiceStartMode.Automatic})
    End Sub
End Class
