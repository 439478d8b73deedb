' Releases the component through the IDisposable pattern: Dispose() calls the overridable
' Dispose(False) and then suppresses finalization. Dispose(Boolean) only writes a log line when it
' is reached from a finalizer. Otherwise it clears ServerLogAgent between trace enter and exit
' calls. A failure is attached as the current error and shown through a WPF theme object, which is
' built in a separate helper.
Imports SyncSQLDBLib
Imports ElvaVo
Imports LandaRia
Imports ZendaTec
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports SPIComServiceSetLib
Imports WelreRix
Imports System.Data.OleDb
Imports System.Data.Entity

Partial Public Class SyncCommon
#Region "IDispose Methods"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Dim currentProcId As Integer
        Try
            If FromFinalize Then
                cSPI.cMELRADEXLog.InsertMsg("SyncCommon.Finalize called", True)
                Exit Sub
            End If
            currentProcId = cSPI.MELRADEXEnter("SyncCommon.Dispose")
            Me.ServerLogAgent = Nothing
            cSPI.MELRADEXExit(currentProcId)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            DebugNotifyDispose(ex)
        End Try
    End Sub
    ' The WPF types are named here alone, so Dispose compiles without WPF (Mono has none).
    Private Sub DebugNotifyDispose(ByVal ex As Exception)
        Dim ThemeObject = New GalbeTec.WPFTheme(CType(cSPI, MELRADEXBase),
                                                 System.Windows.Application.Current)
        ThemeObject.DebugNotify(ex)
    End Sub
#End Region

End Class
