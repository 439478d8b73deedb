''' <summary>
''' Describes one step of a scheduled job, linking a schedule and step number to the relation it
''' runs, with its job type, flags and change stamp, plus navigation references to the Schedule and
''' RelationJob entities.
''' </summary>
Public Class JobDefinition
    Public Property ScheduleId As Integer
    Public Property JobStep As Short
    Public Property RelationId As Integer
    Public Property Flags As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String
    ''' <summary>
    ''' The kind of job this step runs (ElvaVo.MELRADEXEnums.JobTypes); 0 for a plain job.
    ''' </summary>
    Public Property JobType As Byte
    Public Overridable Property Schedule As Schedule
    Public Overridable Property RelationJob As RelationJob

    ''' <summary>
    ''' MemberwiseClone copies every field, including the navigation references, so those are
    ''' cleared afterwards; the copy keeps ScheduleId and RelationId but is not tied to the same
    ''' Schedule or RelationJob objects.
    ''' </summary>
    Public Function Clone() As JobDefinition
        Dim l_clone As JobDefinition = CType(MemberwiseClone(), JobDefinition)
        l_clone.RelationJob = Nothing
        l_clone.Schedule = Nothing
        Return l_clone
    End Function

    Public Overrides Function ToString() As String
        Dim l_String As New System.Text.StringBuilder(2048)
        l_String.AppendFormat("JobDefinition ScheduleId={0:n0}, JobStep={1:n0}", ScheduleId, JobStep)
        l_String.AppendFormat(", RelationId={0:n0}", RelationId)

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")
        l_String.AppendFormat("Flags={0}", Flags)
        l_String.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        l_String.AppendFormat(", AlterUser={0}", AlterUser)

        Return l_String.ToString
    End Function


End Class ' JobDefinition
