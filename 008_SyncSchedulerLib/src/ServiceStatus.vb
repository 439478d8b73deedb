' The Win32 SERVICE_STATUS record that Scheduler.vb hands to ADVAPI32 SetServiceStatus.
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure SERVICE_STATUS
    Public dwServiceType As Integer
    Public dwCurrentState As Integer
    Public dwControlsAccepted As Integer
    Public dwWin32ExitCode As Integer
    Public dwServiceSpecificExitCode As Integer
    Public dwCheckPoint As Integer
    Public dwWaitHint As Integer
End Structure
