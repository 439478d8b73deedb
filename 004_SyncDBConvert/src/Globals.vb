''' <summary>
''' The program's shared objects: the source database (cAdoNet, cSyncDBAccess), the target
''' database (g_cSyncDB, g_cSyncCommon), the theme and the main window.
''' </summary>
Public Module Globals

    Friend Enum DatabaseMethod
        OpenExistingJet
        OpenExistingSQL
    End Enum

    Friend g_WPFThemes As GalbeTec.WPFTheme = Nothing
    Friend g_cSPIW As SPIStdBaseWLib.SPIBaseW
    Friend g_MainWindow As MainWindow

    Friend cAdoNet As SPIDBLib.MELRADEXAdoNet
    Friend cSyncDBAccess As SyncDBLib.SyncDBAccess
    Friend UserMethod As DatabaseMethod

    Friend g_cSyncDB As SyncSQLDBLib.SyncSQLDB
    Friend g_cSyncCommon As SyncCommonLib.SyncCommon
    Friend g_LocalServer As SyncSQLDBLib.Server
    ''' <summary>
    ''' UTC start of the conversion; ElapsedMessage counts from it.
    ''' </summary>
    Friend g_DBCopyStart As Date = DBDateZero

    ''' <summary>
    ''' Owned by the main window only when it is visible; otherwise the window opens centred on
    ''' screen.
    ''' </summary>
    Friend Sub SetWinOwner(Win As System.Windows.Window)
        If g_MainWindow IsNot Nothing AndAlso g_MainWindow IsNot Win AndAlso g_MainWindow.IsVisible Then
            Win.Owner = g_MainWindow
        Else
            Win.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        End If
    End Sub

    ''' <summary>
    ''' Help is shown by the target database library, which builds the help file name.
    ''' </summary>
    Friend Sub DisplayHelpTopic(Optional HelpTopicId As String = "")
        Dim cDB As SyncSQLDBLib.SyncSQLDB = If(g_cSyncDB, New SyncSQLDBLib.SyncSQLDB(cSPI, g_WPFThemes))
        cDB.DisplayHelpTopic(HelpTopicId)
    End Sub

    ''' <summary>
    ''' The old Variant conversion the status texts use: the value as it is, as an Object.
    ''' </summary>
    Friend Function CVar(Value As Object) As Object
        Return Value
    End Function

End Module
