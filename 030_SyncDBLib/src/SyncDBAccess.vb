' Keeps one SqlClient and one OleDb data adapter for each table in DBTables, plus the
' MELRADEXAdoNet object that carries the database calls and their mutex. DataAdapterGet and
' DataAdapterSet map a DataTable to its adapter pair by type name. The public adapter methods read
' that pair, hand it to cADONet, and for Init and Free store the result back. The constructor
' stores the shared MELRADEXBase and prepares the shared data folder, SetAdoNet swaps the
' MELRADEXAdoNet, and Dispose frees every adapter and any MELRADEXAdoNet this class created.
Imports SPIDBLib
Imports LandaRia

Partial Public Class SyncDBAccess
    Implements IDisposable
    '-----------------------------------------------------------------------------------------------------------
    '
    ' Type      : Class Module
    '
    ' Purpose   : Library containing procedures to access specific tables in the SQL DB
    '
    '-----------------------------------------------------------------------------------------------------------
    Private Const ModuleName As String = "SyncDBAccess"
    ''' <summary>
    ''' DataAdapterInit sets this to False when an adapter cannot be set up, and nothing in this
    ''' class sets it back to True.
    ''' </summary>
    Public Property AllowDBUse As Boolean = True
    ''' <summary>
    ''' The typed tables whose class names drive the adapter lookup. DataAdapterFreeAll disposes it
    ''' and sets it to Nothing, after which that method does nothing.
    ''' </summary>
    Public Property Tables As New DBTables
    '---------------------------------------------------------------------------------------------
    '   Data adapter instances
    '
    Public Property daSQLAgentAdapters As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Each table has a SqlClient and an OleDb adapter, and SetSelectCommandText chooses between
    ''' them by cADONet.IsSqlServer. Both start as Nothing, are built by DataAdapterInit, and are
    ''' disposed and reset to Nothing by DataAdapterFree.
    ''' </summary>
    Public Property daOleAgentAdapters As OleDb.OleDbDataAdapter
    Public Property daSQLAgentConfigs As SqlClient.SqlDataAdapter
    Public Property daOleAgentConfigs As OleDb.OleDbDataAdapter
    Public Property daSQLAgentConnections As SqlClient.SqlDataAdapter
    Public Property daOleAgentConnections As OleDb.OleDbDataAdapter
    Public Property daSQLAlertDefns As SqlClient.SqlDataAdapter
    Public Property daOleAlertDefns As OleDb.OleDbDataAdapter
    Public Property daSQLAlertFilters As SqlClient.SqlDataAdapter
    Public Property daOleAlertFilters As OleDb.OleDbDataAdapter
    Public Property daSQLAlerts As SqlClient.SqlDataAdapter
    Public Property daOleAlerts As OleDb.OleDbDataAdapter
    Public Property daSQLArchiveRuleIntervals As SqlClient.SqlDataAdapter
    Public Property daOleArchiveRuleIntervals As OleDb.OleDbDataAdapter
    Public Property daSQLArchiveRules As SqlClient.SqlDataAdapter
    Public Property daOleArchiveRules As OleDb.OleDbDataAdapter
    Public Property daSQLDesktopFolders As SqlClient.SqlDataAdapter
    Public Property daOleDesktopFolders As OleDb.OleDbDataAdapter
    Public Property daSQLFtpProfiles As SqlClient.SqlDataAdapter
    Public Property daOleFtpProfiles As OleDb.OleDbDataAdapter
    Public Property daSQLJobDefinitions As SqlClient.SqlDataAdapter
    Public Property daOleJobDefinitions As OleDb.OleDbDataAdapter
    Public Property daSQLJobLog As SqlClient.SqlDataAdapter
    Public Property daOleJobLog As OleDb.OleDbDataAdapter
    Public Property daSQLJobStatistics As SqlClient.SqlDataAdapter
    Public Property daOleJobStatistics As OleDb.OleDbDataAdapter
    Public Property daSQLLicenses As SqlClient.SqlDataAdapter
    Public Property daOleLicenses As OleDb.OleDbDataAdapter
    Public Property daSQLMonitorIntervals As SqlClient.SqlDataAdapter
    Public Property daOleMonitorIntervals As OleDb.OleDbDataAdapter
    Public Property daSQLPreview As SqlClient.SqlDataAdapter
    Public Property daOlePreview As OleDb.OleDbDataAdapter
    Public Property daSQLPriorityDefinitions As SqlClient.SqlDataAdapter
    Public Property daOlePriorityDefinitions As OleDb.OleDbDataAdapter
    Public Property daSQLQueue As SqlClient.SqlDataAdapter
    Public Property daOleQueue As OleDb.OleDbDataAdapter
    Public Property daSQLRelationRoots As SqlClient.SqlDataAdapter
    Public Property daOleRelationRoots As OleDb.OleDbDataAdapter
    Public Property daSQLRelationRulePaths As SqlClient.SqlDataAdapter
    Public Property daOleRelationRulePaths As OleDb.OleDbDataAdapter
    Public Property daSQLRelationRules As SqlClient.SqlDataAdapter
    Public Property daOleRelationRules As OleDb.OleDbDataAdapter
    Public Property daSQLRootPaths As SqlClient.SqlDataAdapter
    Public Property daOleRootPaths As OleDb.OleDbDataAdapter
    Public Property daSQLSchedules As SqlClient.SqlDataAdapter
    Public Property daOleSchedules As OleDb.OleDbDataAdapter
    Public Property daSQLSecurity As SqlClient.SqlDataAdapter
    Public Property daOleSecurity As OleDb.OleDbDataAdapter
    Public Property daSQLServers As SqlClient.SqlDataAdapter
    Public Property daOleServers As OleDb.OleDbDataAdapter
    Public Property daSQLSmtpProfiles As SqlClient.SqlDataAdapter
    Public Property daOleSmtpProfiles As OleDb.OleDbDataAdapter
    ' MELRADEX_FileHistory tables
    Public Property daSQLNodes As SqlClient.SqlDataAdapter
    Public Property daOleNodes As OleDb.OleDbDataAdapter
    Public Property daSQLFileActions As SqlClient.SqlDataAdapter
    Public Property daOleFileActions As OleDb.OleDbDataAdapter
    Public Property daSQLFileHistory As SqlClient.SqlDataAdapter
    Public Property daOleFileHistory As OleDb.OleDbDataAdapter
    ' MELRADEX_Control table
    Public Property daSQLSPI_Control As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Both adapters of the MELRADEX_Control table are reached through the case "MELRADEX_Control",
    ''' although the SQL property is named daSQLSPI_Control.
    ''' </summary>
    Public Property daOleMELRADEX_Control As OleDb.OleDbDataAdapter

    ''' <summary>
    ''' Holds either a MELRADEXAdoNet passed in by the caller or one created by cADONet.
    ''' m_LocalAdoNetClass is True only for the second kind, and only that kind is disposed by this
    ''' class.
    ''' </summary>
    <ThreadStatic> Private m_cADONet As MELRADEXAdoNet
    <ThreadStatic> Private m_LocalAdoNetClass As Boolean

    ''' <summary>
    ''' Frees the adapters of every table in Tables, then disposes Tables itself. The adapters go
    ''' first because DataAdapterFree finds them through the tables' type names. Errors are reported
    ''' through SPI_AssertNotify and are not rethrown.
    ''' </summary>
    Public Sub DataAdapterFreeAll()
        Dim lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.DataAdapterFreeAll", MELRADEXBase.EnterExitTraceLevels.enhance)
            ' DataAdapterFree takes the same mutex for each table. A Mutex can be re-entered by
            ' the thread that owns it, as long as each WaitOne is matched by a ReleaseMutex.
            cADONet.LockAdoNet.WaitOne()
            ' Exit Sub inside Try still runs the Finally, so the mutex is released here too.
            If Tables Is Nothing Then Exit Sub
            DataAdapterFree(Tables.AgentAdapters)
            DataAdapterFree(Tables.AgentConfigs)
            DataAdapterFree(Tables.AgentConnections)
            DataAdapterFree(Tables.AlertDefns)
            DataAdapterFree(Tables.AlertFilters)
            DataAdapterFree(Tables.Alerts)
            DataAdapterFree(Tables.ArchiveRuleIntervals)
            DataAdapterFree(Tables.ArchiveRules)
            DataAdapterFree(Tables.DesktopFolders)
            DataAdapterFree(Tables.FileActions)
            DataAdapterFree(Tables.FileHistory)
            DataAdapterFree(Tables.FtpProfiles)
            DataAdapterFree(Tables.JobDefinitions)
            DataAdapterFree(Tables.JobLog)
            DataAdapterFree(Tables.JobStatistics)
            DataAdapterFree(Tables.Licenses)
            DataAdapterFree(Tables.MonitorIntervals)
            DataAdapterFree(Tables.Nodes)
            DataAdapterFree(Tables.Preview)
            DataAdapterFree(Tables.PriorityDefinitions)
            DataAdapterFree(Tables.Queue)
            DataAdapterFree(Tables.RelationRoots)
            DataAdapterFree(Tables.RelationRulePaths)
            DataAdapterFree(Tables.RelationRules)
            DataAdapterFree(Tables.RootPaths)
            DataAdapterFree(Tables.Schedules)
            DataAdapterFree(Tables.Security)
            DataAdapterFree(Tables.Servers)
            DataAdapterFree(Tables.SmtpProfiles)
            DataAdapterFree(Tables.MELRADEX_Control)
            Tables.Dispose()
            Tables = Nothing
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the adapter pair stored for Tbl, and the table name used in trace text, by looking
    ''' up Tbl's type name.
    ''' </summary>
    Private Sub DataAdapterGet(ByVal Tbl As System.Data.DataTable,
                                ByRef TableName As String, ByRef daSQL As SqlClient.SqlDataAdapter, ByRef daOle As OleDb.OleDbDataAdapter)
        ' Gets the correct data adapter for the given table
        TableName = Tbl.GetType().Name
        ' Drops the last nine characters, the DataTable suffix of the typed table's class name.
        ' Example: FileHistoryDataTable becomes FileHistory.
        TableName = Left(TableName, Len(TableName) - 9)
        Select Case TableName
            Case "AgentAdapters"
                daSQL = daSQLAgentAdapters
                daOle = daOleAgentAdapters
            Case "AgentConfigs"
                daSQL = daSQLAgentConfigs
                daOle = daOleAgentConfigs
            Case "AgentConnections"
                daSQL = daSQLAgentConnections
                daOle = daOleAgentConnections
            Case "AlertDefns"
                daSQL = daSQLAlertDefns
                daOle = daOleAlertDefns
            Case "AlertFilters"
                daSQL = daSQLAlertFilters
                daOle = daOleAlertFilters
            Case "Alerts"
                daSQL = daSQLAlerts
                daOle = daOleAlerts
            Case "ArchiveRuleIntervals"
                daSQL = daSQLArchiveRuleIntervals
                daOle = daOleArchiveRuleIntervals
            Case "ArchiveRules"
                daSQL = daSQLArchiveRules
                daOle = daOleArchiveRules
            Case "DesktopFolders"
                daSQL = daSQLDesktopFolders
                daOle = daOleDesktopFolders
            Case "FileActions"
                daSQL = daSQLFileActions
                daOle = daOleFileActions
            Case "FileHistory"
                daSQL = daSQLFileHistory
                daOle = daOleFileHistory
            Case "FtpProfiles"
                daSQL = daSQLFtpProfiles
                daOle = daOleFtpProfiles
            Case "JobDefinitions"
                daSQL = daSQLJobDefinitions
                daOle = daOleJobDefinitions
            Case "JobLog"
                daSQL = daSQLJobLog
                daOle = daOleJobLog
            Case "JobStatistics"
                daSQL = daSQLJobStatistics
                daOle = daOleJobStatistics
            Case "Licenses"
                daSQL = daSQLLicenses
                daOle = daOleLicenses
            Case "MonitorIntervals"
                daSQL = daSQLMonitorIntervals
                daOle = daOleMonitorIntervals
            Case "Nodes"
                daSQL = daSQLNodes
                daOle = daOleNodes
            Case "Preview"
                daSQL = daSQLPreview
                daOle = daOlePreview
            Case "PriorityDefinitions"
                daSQL = daSQLPriorityDefinitions
                daOle = daOlePriorityDefinitions
            Case "Queue"
                daSQL = daSQLQueue
                daOle = daOleQueue
            Case "RelationRoots"
                daSQL = daSQLRelationRoots
                daOle = daOleRelationRoots
            Case "RelationRulePaths"
                daSQL = daSQLRelationRulePaths
                daOle = daOleRelationRulePaths
            Case "RelationRules"
                daSQL = daSQLRelationRules
                daOle = daOleRelationRules
            Case "RootPaths"
                daSQL = daSQLRootPaths
                daOle = daOleRootPaths
            Case "Schedules"
                daSQL = daSQLSchedules
                daOle = daOleSchedules
            Case "Security"
                daSQL = daSQLSecurity
                daOle = daOleSecurity
            Case "Servers"
                daSQL = daSQLServers
                daOle = daOleServers
            Case "SmtpProfiles"
                daSQL = daSQLSmtpProfiles
                daOle = daOleSmtpProfiles
            Case "MELRADEX_Control"
                daSQL = daSQLSPI_Control
                daOle = daOleMELRADEX_Control
            Case Else
                ' Any table type not listed here throws. A new table needs a case here, a matching
                ' case in DataAdapterSet, and its two properties.
                Throw New ApplicationException(SPI_Msg(2843) & TableName)
        End Select
    End Sub

    ''' <summary>
    ''' Mirror of DataAdapterGet. It writes daSQL and daOle into the properties for Tbl's table,
    ''' replacing what they held without disposing it.
    ''' </summary>
    Private Sub DataAdapterSet(ByVal Tbl As System.Data.DataTable,
                                ByVal daSQL As SqlClient.SqlDataAdapter, ByVal daOle As OleDb.OleDbDataAdapter)
        ' Sets the data adapter for the given table
        Dim TableName As String = Tbl.GetType().Name
        TableName = Left(TableName, Len(TableName) - 9)
        Select Case TableName
            Case "AgentAdapters"
                daSQLAgentAdapters = daSQL
                daOleAgentAdapters = daOle
            Case "AgentConfigs"
                daSQLAgentConfigs = daSQL
                daOleAgentConfigs = daOle
            Case "AgentConnections"
                daSQLAgentConnections = daSQL
                daOleAgentConnections = daOle
            Case "AlertDefns"
                daSQLAlertDefns = daSQL
                daOleAlertDefns = daOle
            Case "AlertFilters"
                daSQLAlertFilters = daSQL
                daOleAlertFilters = daOle
            Case "Alerts"
                daSQLAlerts = daSQL
                daOleAlerts = daOle
            Case "ArchiveRuleIntervals"
                daSQLArchiveRuleIntervals = daSQL
                daOleArchiveRuleIntervals = daOle
            Case "ArchiveRules"
                daSQLArchiveRules = daSQL
                daOleArchiveRules = daOle
            Case "DesktopFolders"
                daSQLDesktopFolders = daSQL
                daOleDesktopFolders = daOle
            Case "FileActions"
                daSQLFileActions = daSQL
                daOleFileActions = daOle
            Case "FileHistory"
                daSQLFileHistory = daSQL
                daOleFileHistory = daOle
            Case "FtpProfiles"
                daSQLFtpProfiles = daSQL
                daOleFtpProfiles = daOle
            Case "JobDefinitions"
                daSQLJobDefinitions = daSQL
                daOleJobDefinitions = daOle
            Case "JobLog"
                daSQLJobLog = daSQL
                daOleJobLog = daOle
            Case "JobStatistics"
                daSQLJobStatistics = daSQL
                daOleJobStatistics = daOle
            Case "Licenses"
                daSQLLicenses = daSQL
                daOleLicenses = daOle
            Case "MonitorIntervals"
                daSQLMonitorIntervals = daSQL
                daOleMonitorIntervals = daOle
            Case "Nodes"
                daSQLNodes = daSQL
                daOleNodes = daOle
            Case "Preview"
                daSQLPreview = daSQL
                daOlePreview = daOle
            Case "PriorityDefinitions"
                daSQLPriorityDefinitions = daSQL
                daOlePriorityDefinitions = daOle
            Case "Queue"
                daSQLQueue = daSQL
                daOleQueue = daOle
            Case "RelationRoots"
                daSQLRelationRoots = daSQL
                daOleRelationRoots = daOle
            Case "RelationRulePaths"
                daSQLRelationRulePaths = daSQL
                daOleRelationRulePaths = daOle
            Case "RelationRules"
                daSQLRelationRules = daSQL
                daOleRelationRules = daOle
            Case "RootPaths"
                daSQLRootPaths = daSQL
                daOleRootPaths = daOle
            Case "Schedules"
                daSQLSchedules = daSQL
                daOleSchedules = daOle
            Case "Security"
                daSQLSecurity = daSQL
                daOleSecurity = daOle
            Case "Servers"
                daSQLServers = daSQL
                daOleServers = daOle
            Case "SmtpProfiles"
                daSQLSmtpProfiles = daSQL
                daOleSmtpProfiles = daOle
            Case "MELRADEX_Control"
                daSQLSPI_Control = daSQL
                daOleMELRADEX_Control = daOle
            Case Else
                Throw New ApplicationException(SPI_Msg(2844) & TableName)
        End Select
    End Sub

    ''' <summary>
    ''' The order matters: the stored pair is read, cADONet.DataAdapterInit builds the adapters from
    ''' it, and DataAdapterSet stores the resulting pair back. The trace entry comes after the
    ''' lookup so it can name the table.
    ''' </summary>
    Public Sub DataAdapterInit(ByVal Tbl As System.Data.DataTable, Optional ByVal BuildCmds As Boolean = True, Optional LoadSchema As Boolean = False, Optional SelectStmt As String = "")
        ' Creates and initializes (build the InsertCommand, UpdateCommand and DeleteCommand commands)
        ' a data adapter instance for the given data table
        ' If SelectStmt is present then the initial SelectCommand will be set to that value.
        Dim TableName As String = ""
        Dim daSQL As SqlClient.SqlDataAdapter = Nothing
        Dim daOle As OleDb.OleDbDataAdapter = Nothing
        Dim lMethEnter As Integer
        Try
            cADONet.LockAdoNet.WaitOne()
            DataAdapterGet(Tbl, TableName, daSQL, daOle)
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.DataAdapterInit " & TableName, MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.DataAdapterInit(Tbl, BuildCmds, daSQL, daOle, LoadSchema, SelectStmt)
            DataAdapterSet(Tbl, daSQL, daOle)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' A failure here also marks the class as unable to use the database before the
            ' exception is rethrown.
            AllowDBUse = False
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' The fill is done by cADONet.DataAdapterFill, using the stored adapter pair, the Tables set,
    ''' Append and the ByRef RecordsLoaded count.
    ''' </summary>
    Public Sub DataAdapterFill(ByVal Tbl As System.Data.DataTable, Optional ByVal Append As Boolean = False, Optional ByRef RecordsLoaded As Integer = 0)
        ' Executes a select command and loads the data adapters Table
        Dim daSQL As SqlClient.SqlDataAdapter = Nothing
        Dim daOle As OleDb.OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        Dim lMethEnter As Integer
        Try
            cADONet.LockAdoNet.WaitOne()
            DataAdapterGet(Tbl, TableName, daSQL, daOle)
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.DataAdapterFill " & TableName, MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.DataAdapterFill(Tbl, Tables, daSQL, daOle, Append, RecordsLoaded)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' The Return inside Try still runs the Finally, so the trace exit and the mutex release happen
    ''' after the update count is obtained.
    ''' </summary>
    Public Function DataAdapterUpdate(ByVal Tbl As System.Data.DataTable) As Integer
        ' Updates the data base table (rows affected returned) from the given data adapter
        Dim daSQL As SqlClient.SqlDataAdapter = Nothing
        Dim daOle As OleDb.OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        Dim lMethEnter As Integer
        Try
            cADONet.LockAdoNet.WaitOne()
            DataAdapterGet(Tbl, TableName, daSQL, daOle)
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.DataAdapterUpdate " & TableName, MELRADEXBase.EnterExitTraceLevels.enhance)
            Return cADONet.DataAdapterUpdate(Tbl, daSQL, daOle)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
    End Function
    ''' <summary>
    ''' Disposes the pair and writes Nothing back through DataAdapterSet. When neither adapter
    ''' exists, it returns before taking the mutex or writing a trace entry.
    ''' </summary>
    Public Sub DataAdapterFree(ByVal Tbl As System.Data.DataTable)
        ' Disposes the data adapter for the given table
        Dim daSQL As SqlClient.SqlDataAdapter = Nothing
        Dim daOle As OleDb.OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        DataAdapterGet(Tbl, TableName, daSQL, daOle)
        If daSQL Is Nothing AndAlso daOle Is Nothing Then Exit Sub
        Dim lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.DataAdapterFree " & TableName, MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If daSQL IsNot Nothing Then
                daSQL.Dispose()
                daSQL = Nothing
            End If
            If daOle IsNot Nothing Then
                daOle.Dispose()
                daOle = Nothing
            End If
            DataAdapterSet(Tbl, daSQL, daOle)
        Catch ex As Exception
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
    End Sub
    ''' <summary>
    ''' Replaces only the SELECT text of an adapter already built by DataAdapterInit: the SqlClient
    ''' adapter when cADONet.IsSqlServer is True, otherwise the OleDb one.
    ''' </summary>
    Public Sub SetSelectCommandText(ByVal Tbl As System.Data.DataTable, ByVal CommandText As String)
        Dim lMethEnter As Integer
        Dim daSQL As SqlClient.SqlDataAdapter = Nothing
        Dim daOle As OleDb.OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        Try
            DataAdapterGet(Tbl, TableName, daSQL, daOle)
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.SetSelectCommandText " & TableName, MELRADEXBase.EnterExitTraceLevels.enhance)
            If cADONet.IsSqlServer Then
                daSQL.SelectCommand.CommandText = CommandText
            Else
                daOle.SelectCommand.CommandText = CommandText
            End If
        Catch ex As Exception
            Throw
        End Try
        cSPI.MELRADEXExit(lMethEnter)
    End Sub
    ''' <summary>
    ''' clsAdo is optional. When it is Nothing, the cADONet property creates its own MELRADEXAdoNet
    ''' on first use, and this class then owns it.
    ''' </summary>
    Public Sub New(clsMELRADEX As LandaRia.MELRADEXBase, Optional ByVal clsAdo As MELRADEXAdoNet = Nothing)
        ' Initialize will set all common flags and structures
        Dim lMethEnter As Integer
        Try
            ' The base object is stored in MELRADEXCommonSource rather than in this instance. It
            ' must be set before the first cMELRADEX call below.
            SPICommonSource.cSPI = clsMELRADEX
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.New", MELRADEXBase.EnterExitTraceLevels.enhance)
            cSPI.TraceDLLVersion()
            m_cADONet = clsAdo

            ' When cSPI.SPI_IsVista is True and the product's shared data folder does not exist
            ' yet, the folder is created and filled from the product folder under
            ' CommonApplicationData.
            If cSPI.SPI_IsVista Then
                Dim SharedDataFldr As String = cSPI.SharedDataFolderForProductVersion  ' All users
                If Not IO.Directory.Exists(SharedDataFldr) Then
                    IO.Directory.CreateDirectory(SharedDataFldr)
                    Dim SharedFldr As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & cSPI.BaseFolderForProduct
                    ' The folder was just created and so holds no *.xml files, so the copy runs
                    ' whenever the product folder under CommonApplicationData exists.
                    If IO.Directory.Exists(SharedFldr) AndAlso IO.Directory.GetFiles(SharedDataFldr, "*.xml").Length = 0 Then
                        ' Copy existing files
                        Try
                            My.Computer.FileSystem.CopyDirectory(SharedFldr, SharedDataFldr)
                        Catch ex As Exception
                            ' A failed copy is logged, and construction continues.
                            SPI_AssertErrAttach(ex)
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a MELRADEXAdoNet bound to cSPI the first time it is needed if none was supplied, and
    ''' marks it as local so SetAdoNet and Dispose will dispose it. Every adapter and control method
    ''' reaches the database and its mutex through this property.
    ''' </summary>
    Public ReadOnly Property cADONet As MELRADEXAdoNet
        Get
            If m_cADONet Is Nothing Then
                m_LocalAdoNetClass = True
                m_cADONet = New MELRADEXAdoNet(cSPI)
                m_cADONet.SaveConnectionInfo("", "", "")
            End If
            Return m_cADONet
        End Get
    End Property

    ''' <summary>
    ''' Disposes the current MELRADEXAdoNet only if this class created it, then adopts the caller's
    ''' object, which this class will not dispose.
    ''' </summary>
    Public Sub SetAdoNet(ByVal clsAdoNet As MELRADEXAdoNet)
        Dim lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.SetAdoNet", MELRADEXBase.EnterExitTraceLevels.enhance)
            If m_cADONet IsNot Nothing AndAlso m_LocalAdoNetClass Then
                m_cADONet.Dispose()
                m_cADONet = Nothing
            End If
            m_LocalAdoNetClass = False
            m_cADONet = clsAdoNet
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
        End Try
    End Sub

    ''' <summary>
    ''' Passes False, which selects the branch that frees the adapters. SuppressFinalize follows
    ''' because that cleanup is then done.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With FromFinalize True, only a log message is written. Otherwise all adapters and Tables are
    ''' freed and any locally created MELRADEXAdoNet is disposed. Errors are logged and also written
    ''' to the event log, and are never rethrown.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize Then
                cSPI.cMELRADEXLog.InsertMsg("SyncDBAccess.Finalize called", True, True)
            Else
                Dim lMethEnter As Integer = cSPI.MELRADEXEnter("SyncDBAccess.Dispose", MELRADEXBase.EnterExitTraceLevels.enhance)
                ' DataAdapterFreeAll reaches the mutex through cADONet, so it must run before the
                ' local MELRADEXAdoNet is disposed.
                DataAdapterFreeAll()
                ' Clearing the flag and the field means a later cADONet access creates a new
                ' object instead of returning the disposed one.
                If m_LocalAdoNetClass Then
                    m_LocalAdoNetClass = False
                    m_cADONet.Dispose()
                    m_cADONet = Nothing
                End If
                cSPI.MELRADEXExit(lMethEnter)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Using cSPIW As New SPIStdBaseWLib.SPIBaseW(cSPI)
                cSPIW.SPI_LogEvent(cSPI.MELRADEXErr_LastException.ToString(), EventLogEntryType.Error, 0)
            End Using
        End Try
    End Sub
End Class
