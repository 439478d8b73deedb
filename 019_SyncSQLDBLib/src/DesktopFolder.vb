' Describes one folder row in a tree of desktop folders, linked to its parent by
' ParentDesktopFolderId and DesktopFolder1 and to its children through DesktopFolders1. It also
' holds the schedules, relation jobs and security definitions attached to that folder. The
' constructor gives every collection an empty HashSet so that new folders never start with null
' lists. Flags is kept as a plain Integer and is read through DesktopFolders_Flags only when
' ToString builds its three-line text.
Imports ElvaVo.MFTEnums

Public Class DesktopFolder
    ''' <summary>DesktopFolders.Flags bits under the names the desktop's folder set uses (the JobGroupFlags
    ''' bits).</summary>
    <Flags>
    Public Enum DesktopFolders_Flags As Integer
        dfRootFolder = ElvaVo.MELRADEXEnums.JobGroupFlags.IsRoot
        dfLogReceiver = ElvaVo.MELRADEXEnums.JobGroupFlags.LogReceivers
        dfSyncEndpointObj = ElvaVo.MELRADEXEnums.JobGroupFlags.EndpointSchedules
        dfSQLProtection = ElvaVo.MELRADEXEnums.JobGroupFlags.SqlSchedules
        ''' <summary>
        ''' A Flags value holding both the endpoint-schedule and SQL-schedule bits and nothing else
        ''' matches this name exactly.
        ''' </summary>
        dfAllDesktops = dfSyncEndpointObj Or dfSQLProtection
    End Enum

    ''' <summary>
    ''' Empty sets let callers Add children, schedules or jobs at once without null checks.
    ''' </summary>
    Public Sub New()
        Me.DesktopFolders1 = New HashSet(Of DesktopFolder)
        Me.Schedules = New HashSet(Of Schedule)
        Me.RelationJobs = New HashSet(Of RelationJob)
        Me.SecurityDefns = New HashSet(Of SecurityDefn)
    End Sub

    Public Property DesktopFolderId As Integer
    Public Property ParentDesktopFolderId As Nullable(Of Integer)
    Public Property FolderName As String
    Public Property FolderDescription As String
    Public Property FolderGuid As Nullable(Of Guid)
    Public Property SystemFlags As Nullable(Of Integer)
    Public Property NextSecurityId As Integer
    Public Property Flags As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String
    Public Overridable Property DesktopFolders1 As ICollection(Of DesktopFolder)
    Public Overridable Property DesktopFolder1 As DesktopFolder

    Public Overridable Property Schedules As ICollection(Of Schedule)
    Public Overridable Property RelationJobs As ICollection(Of RelationJob)
    Public Overridable Property SecurityDefns As ICollection(Of SecurityDefn)

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(2048)
        sb.AppendFormat("DesktopFolder DesktopFolderId={0:n0}", Me.DesktopFolderId)

        ' A root folder has no parent, so an explicit marker is written instead of an empty format
        ' result.
        If Me.ParentDesktopFolderId Is Nothing Then
            sb.Append(", ParentDesktopFolderId=(Nothing)")
        Else
            sb.AppendFormat(", ParentDesktopFolderId={0:n0}", Me.ParentDesktopFolderId)
        End If

        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("FolderName={0}", Me.FolderName)
        sb.AppendFormat(", FolderDescription={0}", Me.FolderDescription)

        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("NextSecurityId={0:n0}", Me.NextSecurityId)
        ' The cast prints bit names, e.g. root plus log-receiver gives "dfRootFolder,
        ' dfLogReceiver"; bits with no name make the whole value print as a number.
        sb.AppendFormat(", Flags={0}", CType(Me.Flags, DesktopFolders_Flags))
        ' AlterDate is printed as stored, with no time-zone conversion.
        sb.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", Me.AlterDate)
        sb.AppendFormat(", AlterUser={0}", Me.AlterUser)
        Return sb.ToString()
    End Function
End Class
