' Describes one file or folder entry under a relation job, identified by RelationId and FileId
' together and linked to a parent entry by ParentFileId and FileAction1. It is linked to its child
' entries through FileActions1, and the constructor starts that collection and FileHistories as
' empty sets. FileActionKey packs the two identifying numbers into a sortable value. ToString
' writes a multi-line dump that shows rule, archive and flag fields by name, with the thinning
' dates added only when they are set.
Imports ElvaVo.SureSyncEnums
Imports ZendaTec.FileTaskRequest

Public Class FileAction

    ''' <summary>
    ''' Sorts by RelationId first and FileId second, e.g. (1, 500) before (2, 3), and (2, 3) before
    ''' (2, 7); equal pairs return 0.
    ''' </summary>
    Public Structure FileActionKey
        Implements IComparable(Of FileActionKey)

        Public Property RelationId As Integer
        Public Property FileId As Long

        Public Function CompareTo(other As FileActionKey) As Integer Implements IComparable(Of FileActionKey).CompareTo
            Dim result As Integer

            ' Integer.CompareTo avoids the overflow that subtracting the two numbers could cause
            ' near the value limits.
            result = Me.RelationId.CompareTo(other.RelationId)

            If result = 0 Then
                result = Me.FileId.CompareTo(other.FileId)
            End If

            Return result
        End Function

    End Structure

    Public Sub New()
        Me.FileActions1 = New HashSet(Of FileAction)
        Me.FileHistories = New HashSet(Of FileHistory)
    End Sub
    Public Property RelationId As Integer
    Public Property FileId As Long
    Public Property ParentFileId As Nullable(Of Long)
    ''' <summary>
    ''' This needs to be byte string comparable in a SQL query to the local filename.
    ''' </summary>
    Public Property FileNameKey As String
    Public Property FileName As String
    Public Property Method As Byte
    Public Property IsFolder As Boolean
    Public Property SaveHistory As Boolean
    ''' <summary>
    ''' The relative order in this file rule.  The rule number basically defines the sort order.
    ''' </summary>
    Public Property RuleNumber As Short
    ''' <summary>
    ''' For a file with Archive Versioning this is where the most recent archive version 
    ''' (DestinationFilesArchive) is stored.
    ''' </summary>
    Public Property ArchiveVersion As Integer
    Public Property NextArchiveThin As Nullable(Of DateTime)
    Public Property NextBackupThin As Nullable(Of DateTime)
    Public Property Flags As Integer

    Public Overridable Property FileActions1 As ICollection(Of FileAction)
    Public Overridable Property FileAction1 As FileAction

    Public Overridable Property RelationJob As RelationJob

    Public Overridable Property FileHistories As ICollection(Of FileHistory)

    ''' <summary>
    ''' A new key is built on each read, so changing the returned structure never alters this
    ''' entity.
    ''' </summary>
    Public ReadOnly Property FileActionKeyValue As FileActionKey
        Get
            Return New FileActionKey With {.RelationId = RelationId, .FileId = FileId}
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(2048)
        sb.AppendFormat("FileAction RelationId={0:n0}", Me.RelationId)
        sb.AppendFormat(", FileId={0:n0}", Me.FileId)
        ' When ParentFileId is null the format item is empty, giving "ParentFileId=" with no
        ' value.
        sb.AppendFormat(", ParentFileId={0:n0}", Me.ParentFileId)

        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("IsFolder={0}", Me.IsFolder)
        sb.AppendFormat(", FileNameKey={0}", Me.FileNameKey)
        sb.AppendFormat(", FileName={0}", Me.FileName)
        ' Casting to the enums prints member names instead of raw numbers; unnamed values print as
        ' digits.
        sb.AppendFormat(", Flags={0}", CType(Me.Flags, FileActionsFlags))

        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("Method={0}", CType(Me.Method, RuleMethods))
        sb.AppendFormat(", RuleNumber={0:n0}", Me.RuleNumber)
        sb.AppendFormat(", ArchiveVersion={0:n0}", Me.ArchiveVersion)
        sb.AppendFormat(", SaveHistory={0}", Me.SaveHistory)

        ' Parsed as (NextArchiveThin Is Nothing) = False, so the line appears only when a date is
        ' present.
        If Me.NextArchiveThin Is Nothing = False Then
            sb.Append(Environment.NewLine)
            sb.Append("    ")
            ' ToLocalTime treats a value whose Kind is Utc or Unspecified as UTC; a Local value is
            ' printed unchanged.
            sb.AppendFormat("NextArchiveThin.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}",
                Me.NextArchiveThin.Value.ToLocalTime())
        End If

        If Me.NextBackupThin Is Nothing = False Then
            sb.Append(Environment.NewLine)
            sb.Append("    ")
            sb.AppendFormat("NextBackupThin.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}",
                Me.NextBackupThin.Value.ToLocalTime())
        End If

        Return sb.ToString()
    End Function


End Class
