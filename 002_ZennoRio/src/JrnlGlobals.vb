Option Strict On
Option Explicit On

Module JrnlGlobals
    ''' <summary>
    ''' Starts as Nothing and is visible only within this assembly.
    ''' </summary>
    Friend g_cSPIW As SPIStdBaseWLib.SPIBaseW          ' wide object to get common functionality

    ''' <summary>Runs the service's background work items.</summary>
    Friend gTaskMgr As New JrnlTaskManager

End Module
