Option Strict On
Option Explicit On

Module JrnlGlobals
    ''' <summary>
    ''' Starts as Nothing and is visible only within this assembly.
    ''' </summary>
    Friend g_cSPIW As SPIStdBaseWLib.SPIBaseW          ' wide object to get common functionality

End Module
