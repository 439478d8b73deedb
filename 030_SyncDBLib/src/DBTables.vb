''' <summary>
''' The typed tables of the database that SyncDBAccess reaches through its data adapters. Each table
''' class is named after its database table with the suffix DataTable (SyncDBAccess finds a table's
''' adapters by that name) and holds rows of the class named with the suffix Row. The columns named
''' here are the ones the code reads by property; a fill adds the database's other columns.
''' </summary>
Public Class DBTables
    Inherits DataSet

    Public ReadOnly Property AgentAdapters As New AgentAdaptersDataTable
    Public ReadOnly Property AgentConfigs As New AgentConfigsDataTable
    Public ReadOnly Property AgentConnections As New AgentConnectionsDataTable
    Public ReadOnly Property AlertDefns As New AlertDefnsDataTable
    Public ReadOnly Property AlertFilters As New AlertFiltersDataTable
    Public ReadOnly Property Alerts As New AlertsDataTable
    Public ReadOnly Property ArchiveRuleIntervals As New ArchiveRuleIntervalsDataTable
    Public ReadOnly Property ArchiveRules As New ArchiveRulesDataTable
    Public ReadOnly Property DesktopFolders As New DesktopFoldersDataTable
    Public ReadOnly Property FileActions As New FileActionsDataTable
    Public ReadOnly Property FileHistory As New FileHistoryDataTable
    Public ReadOnly Property FtpProfiles As New FtpProfilesDataTable
    Public ReadOnly Property JobDefinitions As New JobDefinitionsDataTable
    Public ReadOnly Property JobLog As New JobLogDataTable
    Public ReadOnly Property JobStatistics As New JobStatisticsDataTable
    Public ReadOnly Property Licenses As New LicensesDataTable
    Public ReadOnly Property MonitorIntervals As New MonitorIntervalsDataTable
    Public ReadOnly Property Nodes As New NodesDataTable
    Public ReadOnly Property Preview As New PreviewDataTable
    Public ReadOnly Property PriorityDefinitions As New PriorityDefinitionsDataTable
    Public ReadOnly Property Queue As New QueueDataTable
    Public ReadOnly Property RelationRoots As New RelationRootsDataTable
    Public ReadOnly Property RelationRulePaths As New RelationRulePathsDataTable
    Public ReadOnly Property RelationRules As New RelationRulesDataTable
    Public ReadOnly Property RootPaths As New RootPathsDataTable
    Public ReadOnly Property Schedules As New SchedulesDataTable
    Public ReadOnly Property Security As New SecurityDataTable
    Public ReadOnly Property Servers As New ServersDataTable
    Public ReadOnly Property SmtpProfiles As New SmtpProfilesDataTable
    Public ReadOnly Property MELRADEX_Control As New MELRADEX_ControlDataTable

    Public Sub New()
        DataSetName = "DBTables"
        Tables.AddRange(New DataTable() {AgentAdapters, AgentConfigs, AgentConnections, AlertDefns, AlertFilters, Alerts, ArchiveRuleIntervals, ArchiveRules, DesktopFolders, FileActions, FileHistory, FtpProfiles, JobDefinitions, JobLog, JobStatistics, Licenses, MonitorIntervals, Nodes, Preview, PriorityDefinitions, Queue, RelationRoots, RelationRulePaths, RelationRules, RootPaths, Schedules, Security, Servers, SmtpProfiles, MELRADEX_Control})
    End Sub

    ''' <summary>
    ''' A table of typed rows: the rows enumerate as TRow and index as TRow.
    ''' </summary>
    Public MustInherit Class DBTable(Of TRow As DataRow)
        Inherits TypedTableBase(Of TRow)

        Protected Sub New(ByVal Name As String)
            TableName = Name
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As TRow
            Get
                Return CType(Rows(index), TRow)
            End Get
        End Property

        Protected Overrides Function GetRowType() As Type
            Return GetType(TRow)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return CType(Activator.CreateInstance(Me.GetType()), DataTable)
        End Function
    End Class

    Public Class AgentAdaptersDataTable
        Inherits DBTable(Of AgentAdaptersRow)

        Public Sub New()
            MyBase.New("AgentAdapters")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New AgentAdaptersRow(builder)
        End Function
    End Class

    Public Class AgentAdaptersRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class AgentConfigsDataTable
        Inherits DBTable(Of AgentConfigsRow)

        Public Sub New()
            MyBase.New("AgentConfigs")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New AgentConfigsRow(builder)
        End Function
    End Class

    Public Class AgentConfigsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class AgentConnectionsDataTable
        Inherits DBTable(Of AgentConnectionsRow)

        Public Sub New()
            MyBase.New("AgentConnections")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New AgentConnectionsRow(builder)
        End Function
    End Class

    Public Class AgentConnectionsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class AlertDefnsDataTable
        Inherits DBTable(Of AlertDefnsRow)

        Public Sub New()
            MyBase.New("AlertDefns")
            Columns.Add("AlertDefnId", GetType(String))
            Columns.Add("AlertUserId", GetType(String))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New AlertDefnsRow(builder)
        End Function
    End Class

    Public Class AlertDefnsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property AlertDefnId As String
            Get
                Return CStr(Me("AlertDefnId"))
            End Get
            Set(ByVal value As String)
                Me("AlertDefnId") = value
            End Set
        End Property

        Public Property AlertUserId As String
            Get
                Return CStr(Me("AlertUserId"))
            End Get
            Set(ByVal value As String)
                Me("AlertUserId") = value
            End Set
        End Property
    End Class

    Public Class AlertFiltersDataTable
        Inherits DBTable(Of AlertFiltersRow)

        Public Sub New()
            MyBase.New("AlertFilters")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New AlertFiltersRow(builder)
        End Function
    End Class

    Public Class AlertFiltersRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class AlertsDataTable
        Inherits DBTable(Of AlertsRow)

        Public Sub New()
            MyBase.New("Alerts")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New AlertsRow(builder)
        End Function
    End Class

    Public Class AlertsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class ArchiveRuleIntervalsDataTable
        Inherits DBTable(Of ArchiveRuleIntervalsRow)

        Public Sub New()
            MyBase.New("ArchiveRuleIntervals")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New ArchiveRuleIntervalsRow(builder)
        End Function
    End Class

    Public Class ArchiveRuleIntervalsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class ArchiveRulesDataTable
        Inherits DBTable(Of ArchiveRulesRow)

        Public Sub New()
            MyBase.New("ArchiveRules")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New ArchiveRulesRow(builder)
        End Function
    End Class

    Public Class ArchiveRulesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class DesktopFoldersDataTable
        Inherits DBTable(Of DesktopFoldersRow)

        Public Sub New()
            MyBase.New("DesktopFolders")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New DesktopFoldersRow(builder)
        End Function
    End Class

    Public Class DesktopFoldersRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class FileActionsDataTable
        Inherits DBTable(Of FileActionsRow)

        Public Sub New()
            MyBase.New("FileActions")
            Columns.Add("FileId", GetType(Long))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New FileActionsRow(builder)
        End Function
    End Class

    Public Class FileActionsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property FileId As Long
            Get
                Return CLng(Me("FileId"))
            End Get
            Set(ByVal value As Long)
                Me("FileId") = value
            End Set
        End Property
    End Class

    Public Class FileHistoryDataTable
        Inherits DBTable(Of FileHistoryRow)

        Public Sub New()
            MyBase.New("FileHistory")
            Columns.Add("FileId", GetType(Long))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New FileHistoryRow(builder)
        End Function
    End Class

    Public Class FileHistoryRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property FileId As Long
            Get
                Return CLng(Me("FileId"))
            End Get
            Set(ByVal value As Long)
                Me("FileId") = value
            End Set
        End Property
    End Class

    Public Class FtpProfilesDataTable
        Inherits DBTable(Of FtpProfilesRow)

        Public Sub New()
            MyBase.New("FtpProfiles")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New FtpProfilesRow(builder)
        End Function
    End Class

    Public Class FtpProfilesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class JobDefinitionsDataTable
        Inherits DBTable(Of JobDefinitionsRow)

        Public Sub New()
            MyBase.New("JobDefinitions")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New JobDefinitionsRow(builder)
        End Function
    End Class

    Public Class JobDefinitionsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class JobLogDataTable
        Inherits DBTable(Of JobLogRow)

        Public Sub New()
            MyBase.New("JobLog")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New JobLogRow(builder)
        End Function
    End Class

    Public Class JobLogRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class JobStatisticsDataTable
        Inherits DBTable(Of JobStatisticsRow)

        Public Sub New()
            MyBase.New("JobStatistics")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New JobStatisticsRow(builder)
        End Function
    End Class

    Public Class JobStatisticsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class LicensesDataTable
        Inherits DBTable(Of LicensesRow)

        Public Sub New()
            MyBase.New("Licenses")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New LicensesRow(builder)
        End Function
    End Class

    Public Class LicensesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class MonitorIntervalsDataTable
        Inherits DBTable(Of MonitorIntervalsRow)

        Public Sub New()
            MyBase.New("MonitorIntervals")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New MonitorIntervalsRow(builder)
        End Function
    End Class

    Public Class MonitorIntervalsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class NodesDataTable
        Inherits DBTable(Of NodesRow)

        Public Sub New()
            MyBase.New("Nodes")
            Columns.Add("NodeId", GetType(Long))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New NodesRow(builder)
        End Function
    End Class

    Public Class NodesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property NodeId As Long
            Get
                Return CLng(Me("NodeId"))
            End Get
            Set(ByVal value As Long)
                Me("NodeId") = value
            End Set
        End Property
    End Class

    Public Class PreviewDataTable
        Inherits DBTable(Of PreviewRow)

        Public Sub New()
            MyBase.New("Preview")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New PreviewRow(builder)
        End Function
    End Class

    Public Class PreviewRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class PriorityDefinitionsDataTable
        Inherits DBTable(Of PriorityDefinitionsRow)

        Public Sub New()
            MyBase.New("PriorityDefinitions")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New PriorityDefinitionsRow(builder)
        End Function
    End Class

    Public Class PriorityDefinitionsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class QueueDataTable
        Inherits DBTable(Of QueueRow)

        Public Sub New()
            MyBase.New("Queue")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New QueueRow(builder)
        End Function
    End Class

    Public Class QueueRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class RelationRootsDataTable
        Inherits DBTable(Of RelationRootsRow)

        Public Sub New()
            MyBase.New("RelationRoots")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New RelationRootsRow(builder)
        End Function
    End Class

    Public Class RelationRootsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class RelationRulePathsDataTable
        Inherits DBTable(Of RelationRulePathsRow)

        Public Sub New()
            MyBase.New("RelationRulePaths")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New RelationRulePathsRow(builder)
        End Function
    End Class

    Public Class RelationRulePathsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class RelationRulesDataTable
        Inherits DBTable(Of RelationRulesRow)

        Public Sub New()
            MyBase.New("RelationRules")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New RelationRulesRow(builder)
        End Function
    End Class

    Public Class RelationRulesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class RootPathsDataTable
        Inherits DBTable(Of RootPathsRow)

        Public Sub New()
            MyBase.New("RootPaths")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New RootPathsRow(builder)
        End Function
    End Class

    Public Class RootPathsRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class SchedulesDataTable
        Inherits DBTable(Of SchedulesRow)

        Public Sub New()
            MyBase.New("Schedules")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New SchedulesRow(builder)
        End Function
    End Class

    Public Class SchedulesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class SecurityDataTable
        Inherits DBTable(Of SecurityRow)

        Public Sub New()
            MyBase.New("Security")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New SecurityRow(builder)
        End Function
    End Class

    Public Class SecurityRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class ServersDataTable
        Inherits DBTable(Of ServersRow)

        Public Sub New()
            MyBase.New("Servers")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New ServersRow(builder)
        End Function
    End Class

    Public Class ServersRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class SmtpProfilesDataTable
        Inherits DBTable(Of SmtpProfilesRow)

        Public Sub New()
            MyBase.New("SmtpProfiles")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New SmtpProfilesRow(builder)
        End Function
    End Class

    Public Class SmtpProfilesRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class MELRADEX_ControlDataTable
        Inherits DBTable(Of MELRADEX_ControlRow)

        Public Sub New()
            MyBase.New("MELRADEX_Control")
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New MELRADEX_ControlRow(builder)
        End Function
    End Class

    Public Class MELRADEX_ControlRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class
End Class
