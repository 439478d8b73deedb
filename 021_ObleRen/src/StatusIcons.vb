Imports ElvaVo.MELRADEXEnums

''' <summary>
''' Icon names of a status row. The names are the keys of the icon resources (GalbeTec) that the
''' status programs' icon template selector matches, picked the way the desktop tree picks them.
''' </summary>
Friend Module StatusIcons

    ''' <summary>
    ''' Returns the status icon name; JobIconType receives the text of the status that the
    ''' second status line starts with (JobStatusItem.JobStatusDisplay).
    ''' </summary>
    Friend Function StatusIconInfo(JobType As SyncObjectTypes, JobStatus As JobObjectStatus, IsRelation As Boolean,
                                   IsSQLProtect As Boolean, IsSyncEndpoint As Boolean, ByRef JobIconType As String) As String
        Dim Busy As Boolean = JobObjectStatusIsBusy(JobStatus)
        Dim Held As Boolean = (JobStatus = JobObjectStatus.Hold)
        JobIconType = StatusText(JobStatus)

        If IsRelation AndAlso Not JobType = SyncObjectTypes.enuSchedule Then
            Return If(Busy, "RelationRunningIcon", "RelationDoneIcon")
        End If

        If JobType = SyncObjectTypes.enuJob Then
            If IsSyncEndpoint Then
                Return If(Held OrElse JobStatus = JobObjectStatus.Disabled, "MonitorEndpointDisabledIcon", "MonitorEndpointIcon")
            End If
            If Busy Then Return "MonitorRunningIcon"
            Return If(Held, "MonitorHeldIcon", "MonitorWaitingIcon")
        End If

        Dim Prefix As String = If(IsSQLProtect, "SQL", "Schedule")
        If Busy Then Return Prefix & "RunningIcon"
        If Held Then Return Prefix & "HeldIcon"
        Select Case JobStatus
            Case JobObjectStatus.Waiting, JobObjectStatus.Ready, JobObjectStatus.JobQueued
                Return If(IsSQLProtect, "SQLIcon", "ScheduleWaitingIcon")
            Case Else
                Return If(IsSQLProtect, "SQLCompleteIcon", "ScheduleDoneIcon")
        End Select
    End Function

    Private Function StatusText(JobStatus As JobObjectStatus) As String
        Select Case JobStatus
            Case JobObjectStatus.Busy : Return "Running"
            Case JobObjectStatus.Waiting : Return "Waiting"
            Case JobObjectStatus.Ready : Return "Ready"
            Case JobObjectStatus.Hold : Return "On Hold"
            Case JobObjectStatus.BetweenIntervals : Return "Between Intervals"
            Case JobObjectStatus.Done : Return "Completed"
            Case JobObjectStatus.Disabled : Return "Disabled"
            Case JobObjectStatus.JobPrepRunning : Return "Preparing"
            Case JobObjectStatus.JobQueued : Return "Queued"
            Case JobObjectStatus.Sleeping : Return "Sleeping"
            Case JobObjectStatus.Idle : Return "Idle"
            Case JobObjectStatus.Watching : Return "Watching"
            Case JobObjectStatus.enuEndpointMonitor : Return "Endpoint Monitor"
            Case JobObjectStatus.Blocked : Return "Blocked"
            Case JobObjectStatus.FwdReady : Return "Forward Ready"
            Case Else : Return ""
        End Select
    End Function

End Module
