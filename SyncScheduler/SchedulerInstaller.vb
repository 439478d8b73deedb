' The installer that 029 SyncSchedMgr runs on SyncScheduler.exe through AssemblyInstaller: it registers
' the service under its name, running as the account given on the install command line
' (/username= and /password=, which the process installer reads).
<System.ComponentModel.RunInstaller(True)>
Public Class SchedulerInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        Dim ProcessInstaller As New System.ServiceProcess.ServiceProcessInstaller With {.Account = System.ServiceProcess.ServiceAccount.User}
        Dim ServiceInstaller As New System.ServiceProcess.ServiceInstaller With {.ServiceName = "SureSyncScheduler9", .StartType = System.ServiceProcess.ServiceStartMode.Automatic}
        Installers.Add(ProcessInstaller)
        Installers.Add(ServiceInstaller)
    End Sub
End Class
