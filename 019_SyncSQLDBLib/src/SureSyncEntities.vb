' Exposes a SQL database through an Entity Framework 6 DbContext whose model comes from existing
' mapping metadata rather than being built from the classes. A caller constructs the context,
' either from a named config entry or from an explicit connection string. It then queries and
' changes rows through the DbSet properties and saves through the inherited DbContext members. The
' attribute picks the configuration type that Entity Framework applies to this context.
Imports System.Data.Entity

<Global.System.Data.Entity.DbConfigurationTypeAttribute(GetType(WelreRix.MELRADEXEntityConfiguration))>
Public Partial Class SureSyncEntities
    Inherits DbContext
    Sub New()
        ' The "name=" form makes Entity Framework look up the SureSyncEntities entry in the
        ' application config file, and construction fails if that entry is missing.
        MyBase.New("name=SureSyncEntities")

    End Sub
    ''' <summary>
    ''' The string must lead to model metadata, because OnModelCreating refuses to build a model
    ''' from code.
    ''' </summary>
    Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)


    End Sub


    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Entity Framework calls this only when no mapping metadata was supplied, so throwing here
        ' stops it from quietly inferring a model from the classes by convention.
        Throw New Infrastructure.UnintentionalCodeFirstException()
    End Sub

    ''' <summary>
    ''' Entity Framework assigns each DbSet property when the context is created, so none of these
    ''' needs initialising.
    ''' </summary>
    Public Overridable Property AgentAdapters() As System.Data.Entity.DbSet(Of AgentAdapter)

    Public Overridable Property AgentConfigs() As System.Data.Entity.DbSet(Of AgentConfig)

    Public Overridable Property AgentConnections() As System.Data.Entity.DbSet(Of AgentConnection)

    Public Overridable Property AlertDefns() As System.Data.Entity.DbSet(Of AlertDefn)

    Public Overridable Property AlertFilters() As System.Data.Entity.DbSet(Of AlertFilter)

    Public Overridable Property ArchiveRuleIntervals() As System.Data.Entity.DbSet(Of ArchiveRuleInterval)

    Public Overridable Property ArchiveRules() As System.Data.Entity.DbSet(Of ArchiveRule)

    Public Overridable Property DesktopFolders() As System.Data.Entity.DbSet(Of DesktopFolder)

    Public Overridable Property FtpProfiles() As System.Data.Entity.DbSet(Of FtpProfile)

    Public Overridable Property JobDefinitions() As System.Data.Entity.DbSet(Of JobDefinition)

    Public Overridable Property JobLogs() As System.Data.Entity.DbSet(Of JobLog)

    Public Overridable Property JobStatistics() As System.Data.Entity.DbSet(Of JobStatistic)

    Public Overridable Property Licenses() As System.Data.Entity.DbSet(Of License)

    Public Overridable Property PriorityDefinitions() As System.Data.Entity.DbSet(Of PriorityDefinition)

    Public Overridable Property RootCheckpoints() As System.Data.Entity.DbSet(Of RootCheckpoint)

    Public Overridable Property SecurityDefns() As System.Data.Entity.DbSet(Of SecurityDefn)

    Public Overridable Property Servers() As System.Data.Entity.DbSet(Of Server)

    Public Overridable Property SmtpProfiles() As System.Data.Entity.DbSet(Of SmtpProfile)

    Public Overridable Property MELRADEX_Controls() As System.Data.Entity.DbSet(Of MELRADEX_Control)

    Public Overridable Property Schedules() As System.Data.Entity.DbSet(Of Schedule)

    Public Overridable Property RootPaths() As System.Data.Entity.DbSet(Of RootPath)

    Public Overridable Property Alerts() As System.Data.Entity.DbSet(Of Alert)

    Public Overridable Property FileHistories() As System.Data.Entity.DbSet(Of FileHistory)

    Public Overridable Property Previews() As System.Data.Entity.DbSet(Of Preview)

    Public Overridable Property QueuedScans() As System.Data.Entity.DbSet(Of QueuedScan)

    Public Overridable Property RelationRules() As System.Data.Entity.DbSet(Of RelationRule)

    Public Overridable Property Tombstones() As System.Data.Entity.DbSet(Of Tombstone)

    Public Overridable Property RelationJobs() As System.Data.Entity.DbSet(Of RelationJob)

    Public Overridable Property MonitorIntervals() As System.Data.Entity.DbSet(Of MonitorInterval)

    Public Overridable Property FileActions() As System.Data.Entity.DbSet(Of FileAction)

    ''' <summary>
    ''' Each entity type listed here must also exist in the mapping metadata, or using its set fails
    ''' at run time.
    ''' </summary>
    Public Overridable Property RelationRulePaths() As System.Data.Entity.DbSet(Of RelationRulePath)

End Class
