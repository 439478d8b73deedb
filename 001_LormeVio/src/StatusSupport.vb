''' <summary>
''' Keys of the status service's messages, read through SPI_Msg(Key) from the message resource.
''' </summary>
Friend NotInheritable Class SPI_Msgs
    Public Const LicenseExpiration As String = NameOf(LicenseExpiration)
    Public Const SPIMainAppsNotLicensed As String = NameOf(SPIMainAppsNotLicensed)
    Public Const SPIServiceLockStatus As String = NameOf(SPIServiceLockStatus)
    Public Const NoPermLicense As String = NameOf(NoPermLicense)
End Class

''' <summary>
''' PublisherInfo.Flags bits the status service tests that 038's StatusPackage.StatusPkg_Flags
''' does not name, on bits it leaves free.
''' </summary>
<Flags>
Friend Enum PublishFlags
    None = 0
    BeingLocked = &H800000
    JobPrepInitByPkg = &H1000000
    JobPrepOK = &H2000000
End Enum

''' <summary>
''' A PublisherInfo.StatusChange bit the status service tests that 038's
''' PublisherInfo.StatusChangeFlags does not name, on the next bit it leaves free.
''' </summary>
<Flags>
Friend Enum StatusChangeDetailFlags
    None = 0
    EnvironmentDetails = &H40000
End Enum

''' <summary>
''' The permissions publishers send with their status (PublisherInfo.PermissionsDictionary:
''' security group to granted rights), per job: the rule set when it has one, else the schedule.
''' </summary>
Friend Class PublishedJobPermissions
    Private ReadOnly m_ByRuleSet As New Dictionary(Of Guid, Dictionary(Of String, ElvaVo.MELRADEXEnums.PermissionGrantedFlags))
    Private ReadOnly m_BySchedule As New Dictionary(Of Integer, Dictionary(Of String, ElvaVo.MELRADEXEnums.PermissionGrantedFlags))

    Public Sub SavePublishedPermissions(PublisherInfo As ZendaTec.PublisherInfo)
        If PublisherInfo.PermissionsDictionary Is Nothing Then Exit Sub
        Dim Perms As New Dictionary(Of String, ElvaVo.MELRADEXEnums.PermissionGrantedFlags)(PublisherInfo.PermissionsDictionary, StringComparer.OrdinalIgnoreCase)
        SyncLock Me
            If PublisherInfo.RuleSetId <> Guid.Empty Then
                m_ByRuleSet(PublisherInfo.RuleSetId) = Perms
            Else
                m_BySchedule(PublisherInfo.ScheduleId) = Perms
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The rights the requestor's groups (comma separated, as SyncObjSecurity.GetUserGroups gives
    ''' them) hold on the job: the rights of each listed group together. A job that published no
    ''' permissions has the default rights (read and status).
    ''' </summary>
    Public Function EffectivePermissions(RequestorGroups As String, SubscriberType As MELRADEXBase.MELRADEXProgramIds,
                                         RuleSetId As Guid, ScheduleId As Integer, RequestorMachine As String) As ElvaVo.MELRADEXEnums.PermissionGrantedFlags
        Dim Perms As Dictionary(Of String, ElvaVo.MELRADEXEnums.PermissionGrantedFlags) = Nothing
        SyncLock Me
            If RuleSetId <> Guid.Empty Then
                m_ByRuleSet.TryGetValue(RuleSetId, Perms)
            Else
                m_BySchedule.TryGetValue(ScheduleId, Perms)
            End If
        End SyncLock
        If Perms Is Nothing Then Return ElvaVo.MELRADEXEnums.PermissionGrantedFlags.DefaultPermissions
        Dim Granted As ElvaVo.MELRADEXEnums.PermissionGrantedFlags = ElvaVo.MELRADEXEnums.PermissionGrantedFlags.None
        For Each Group As String In (RequestorGroups & "").Split(","c)
            Dim GroupPerms As ElvaVo.MELRADEXEnums.PermissionGrantedFlags
            If Perms.TryGetValue(Group.Trim, GroupPerms) Then
                Granted = Granted Or GroupPerms
            End If
        Next
        Return Granted
    End Function
End Class
