Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports WelreRix
Imports SPILicenseLib
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.SureSyncEnums
Imports ElvaVo.WinAPIs
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports SyncSQLDBLib.SyncEnums

''' <summary>
''' Decides which permissions the current Windows user holds on folders, schedules and relations,
''' using rows in the SecurityDefns table, and keeps those rows populated and sealed. GetUserGroups
''' turns the caller's token into a comma-separated list of DOMAIN/NAME and DOMAIN/{SID} entries.
''' EffectiveRights lowercases that list and matches it against each row's group name and SID. Rows
''' are written through AddOrUpdateSecurityRecord, which takes ids from NextSecurityId and seals the
''' SID column with EncryptSID. VerifySecurityRecords checks each row with DecryptSID, deletes the
''' rows that fail and seals the ones not yet sealed, while EffectiveRights and JobPermissions
''' serialize their reads on one mutex that Dispose disposes.
''' </summary>
Public Class SyncObjSecurity : Implements IDisposable

    Private Const ModuleName As String = "SyncObjSecurity"
    ''' <summary>
    ''' Held by EffectiveRights and JobPermissions for their whole database read, which also guards
    ''' the static cache in EffectiveRights. Dispose sets it to Nothing, so neither method can take
    ''' the lock after the object is disposed.
    ''' </summary>
    Private m_LockSecurity As LandaRia.MELRADEXMutexTraced = New MELRADEXMutexTraced("m_LockSecurity")
    Private cSyncCommon As SyncCommon
    ''' <summary>
    ''' Taken from the SyncCommon passed to the constructor. When it is Nothing the constructor
    ''' skips verification, and every database call in this class would throw on first use.
    ''' </summary>
    Private cSyncDBAccess As SyncSQLDB
    ''' <summary>
    ''' Used only for native memory allocation in GetAccountBySIDType and for event-log writes in
    ''' VerifySecurityRecords.
    ''' </summary>
    Private cSPIW As SPIBaseW

    ''' <summary>
    ''' The rights the scheduler tests on what EffectiveRights returns before it starts or stops a job:
    ''' full control of the object (its AlterRights bit) or the right to command the job.
    ''' </summary>
    <Flags>
    Public Enum PermissionsFlags As Integer
        ''' <summary>
        ''' Has the same value as PermissionGrantedFlags.AlterRights, so a test with it checks the
        ''' alter-rights bit that EffectiveRights computes.
        ''' </summary>
        OBJECT_FULL = PermissionGrantedFlags.AlterRights
        ''' <summary>
        ''' OBJECT_START and OBJECT_STOP share one value. Any grant that allows starting a job
        ''' therefore also allows stopping it, and a flag test cannot tell the two apart.
        ''' </summary>
        OBJECT_START = PermissionGrantedFlags.JobControl
        OBJECT_STOP = PermissionGrantedFlags.JobControl
    End Enum

#Region "Public Methods..."

    ''' <summary>
    ''' Returns the caller's rights on one object by combining grant and deny bits from every
    ''' matching SecurityDefns row. A row matches when its scope is the schedule, the relation or
    ''' the folder, and its group name or DOMAIN/{SID} key appears in the caller's group list. A
    ''' deny on any matching row removes that right, and a surviving GrantAddDel collapses the
    ''' result to User. The last inputs and result are kept in Static locals, which are per instance
    ''' in an instance method, and are reused on an identical call.
    ''' </summary>
    Public Function EffectiveRights(FolderId As Integer, ScheduleId As Integer, RelationId As Integer, Inherit As Boolean, Optional GroupString As String = Nothing) As PermissionGrantedFlags

        ''''''''''''''''''''''''''''''''''''
        ' This function is called by the SyncGUI application.  Since the 
        ' PC running the GUI may not be active the GUI Cannot create 
        ' missing or default permission records.
        ''''''''''''''''''''''''''''''''''''

        Dim RetVal As PermissionGrantedFlags = PermissionGrantedFlags.None
        ' Both sets start at None and collect bits from all matching rows. The deny set is
        ' subtracted from the grant set at the end, so a deny on one row wins over a grant on any
        ' other.
        Dim GrantedPermission As PermissionGrantedFlags
        Dim DeniedPermission As PermissionGrantedFlags
        ' Static cache key and value. They are read and written only while m_LockSecurity is held.
        Static SecurityGroupNames As String = ""
        Static NewRights As PermissionGrantedFlags
        Static SaveScheduleId As Integer
        Static SaveRelationId As Integer
        Static SaveFolderId As Integer

        Dim calleth As Integer

        Try
            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(EffectiveRights))
            Dim WinSecGroups As String
            Dim GroupName As String = ""
            Dim GroupSID As String = ""
            ' A negative ScheduleId encodes a relation id. For example, ScheduleId -12 becomes
            ' RelationId 12 with ScheduleId 0, so the filter below picks relation-scoped rows.
            If ScheduleId < 0 Then
                'This is a non-existed secondary relationship
                RelationId = -ScheduleId
                ScheduleId = 0
            End If
            ' The appended comma ends the list with a separator, so every entry, including the
            ' last, can be matched by the comma-terminated keys built below. A caller-supplied
            ' GroupString must use the same DOMAIN/NAME and DOMAIN/{SID} format that GetUserGroups
            ' returns.
            If GroupString Is Nothing Then WinSecGroups = String.Concat(GetUserGroups(), ",") Else WinSecGroups = String.Concat(GroupString, ",")
            If Len(WinSecGroups) = 0 Then WinSecGroups = "'<NoGroup>'"
            ' Together with ToLower on the keys, this makes matching case-insensitive even though
            ' GetUserGroups returns upper case.
            WinSecGroups = WinSecGroups.ToLower
            ' Taken before the cache is read, so two threads cannot see a half-updated key. It is
            ' released in Finally, which also runs on the Exit Try of a cache hit.
            m_LockSecurity.WaitOne()
            ' The cached value is reused only when the group list and all three ids equal the
            ' previous call and that call produced some right. A previous None result is always
            ' recomputed.
            If WinSecGroups = SecurityGroupNames AndAlso RelationId = SaveRelationId AndAlso ScheduleId = SaveScheduleId AndAlso FolderId = SaveFolderId AndAlso NewRights <> PermissionGrantedFlags.None Then
                'Use previous rights
                RetVal = NewRights
                Exit Try
            Else
                'Get new rights and save ...
                SecurityGroupNames = WinSecGroups
                ' The key is stored before the rows are read, and the result is copied to
                ' NewRights in Finally. A failure before RetVal is computed therefore caches None,
                ' and the next call retries.
                SaveFolderId = FolderId
                SaveScheduleId = ScheduleId
                SaveRelationId = RelationId
            End If

            'Now, get new or updated security records ...
            Using cSyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                ' Reads the whole table without change tracking. Both filters below run in memory
                ' over this list, and no rows are written.
                Dim SecList As List(Of SecurityDefn) = EntityHelper.ExecuteLinqQuery(Of List(Of SecurityDefn))(
                       Function()
                           Return cSyncDBContext.SecurityDefns.
                             AsNoTracking().
                             Select(Function(s) s).ToList
                       End Function, "SecurityList")

                ' With Inherit set and a schedule or relation in scope, the folder-level rows for
                ' FolderId are folded in first. For a pure folder query (both ids 0), folder rows
                ' come through the main filter below anyway.
                If Inherit Then
                    If ScheduleId <> 0 OrElse RelationId <> 0 Then

                        ' Folder-level rows are those with ScheduleId and RelationId both 0.
                        Dim SecurityItems = SecList.Where(Function(s) s.ScheduleId = 0 AndAlso s.RelationId = 0 AndAlso s.DesktopFolderId = FolderId).
                        Select(Function(s) s).ToList

                        For Each SecurityItem In SecurityItems
                            Dim GName As String
                            Dim slash As Integer
                            ' A stored name such as CORP/Backup Operators splits into the domain
                            ' part CORP, which is used for the SID key, and the account part.
                            slash = SecurityItem.GroupName.IndexOf("/")
                            If slash <> -1 Then
                                GroupName = SecurityItem.GroupName.Substring(0, slash)
                                GName = SecurityItem.GroupName.Substring(slash + 1)
                            Else
                                GName = SecurityItem.GroupName
                            End If
                            ' The SID column holds the plain SID, optionally followed by a bar and
                            ' the sealed part from EncryptSID. Only the text before the first bar
                            ' is used.
                            GroupSID = SecurityItem.SID.Split("|".ToCharArray())(0)
                            ' Either of two keys can match. For GroupName CORP/Admins with SID
                            ' S-1-5-21-1-2-3-512|..., the keys are "corp/admins," and
                            ' "corp/{s-1-5-21-1-2-3-512},". Each ends with the comma that closes
                            ' every entry in WinSecGroups.
                            Dim GroupKey As String = $"{SecurityItem.GroupName.ToLower()},"
                            Dim GroupKey2 As String = $"{GroupName.ToLower}/{{{GroupSID.ToLower()}}},"
                            If WinSecGroups.Contains(GroupKey) OrElse WinSecGroups.Contains(GroupKey2) Then
                                With SecurityItem
                                    ' AlterRights bits count only when no relation is in scope.
                                    ' For a relation query, no row grants or denies them.
                                    If RelationId = 0 Then
                                        If (.Permissions And PermissionGroupFlags.AlterRights) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.AlterRights
                                        If (.Permissions And PermissionGroupFlags.AlterRightsInh) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.AlterRightsInh

                                        If (.Permissions And PermissionGroupFlags.AlterRightsInhDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.AlterRightsInh
                                        If (.Permissions And PermissionGroupFlags.AlterRightsDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.AlterRights
                                    End If

                                    ' Each granted bit in the row's PermissionGroupFlags value
                                    ' sets the matching PermissionGrantedFlags bit. Each ...Deny
                                    ' bit adds the same right to the deny set.
                                    If (.Permissions And PermissionGroupFlags.EditRun) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.EditRun
                                    If (.Permissions And PermissionGroupFlags.GrantAddDel) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.GrantAddDel
                                    If (.Permissions And PermissionGroupFlags.InhGrantAddDel) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.InhGrantAddDel
                                    If (.Permissions And PermissionGroupFlags.InhEditRun) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.InhEditRun

                                    If (.Permissions And PermissionGroupFlags.EditRunDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.EditRun
                                    If (.Permissions And PermissionGroupFlags.GrantAddDelDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.GrantAddDel
                                    If (.Permissions And PermissionGroupFlags.InhGrantAddDelDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.InhGrantAddDel
                                    If (.Permissions And PermissionGroupFlags.InhEditRunDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.InhEditRun
                                End With
                            End If
                        Next

                        ' Removes inherited denials before the direct rows are added.
                        ' DeniedPermission keeps its bits, so they still apply when the final
                        ' result is netted.
                        GrantedPermission = GrantedPermission And Not DeniedPermission
                    End If
                End If

                ' Matches rows scoped to exactly one of this schedule, this relation or this
                ' folder, with the other ids 0. AndAlso binds tighter than OrElse, so the three
                ' clauses are alternatives. When ScheduleId is 0, rows with all three ids 0 also
                ' match.
                Dim Items = SecList.Where(Function(s) s.ScheduleId = ScheduleId AndAlso s.RelationId = 0 AndAlso s.DesktopFolderId = 0 OrElse s.ScheduleId = 0 AndAlso s.RelationId = RelationId AndAlso s.DesktopFolderId = 0 OrElse s.ScheduleId = 0 AndAlso s.RelationId = 0 AndAlso s.DesktopFolderId = FolderId).
                Select(Function(s) s).ToList

                ' Uses the same key building and bit mapping as the inherited loop, applied to the
                ' direct rows.
                For Each SecurityItem In Items
                    Dim GName As String
                    Dim slash As Integer
                    slash = SecurityItem.GroupName.IndexOf("/")
                    If slash <> -1 Then
                        GroupName = SecurityItem.GroupName.Substring(0, slash)
                        GName = SecurityItem.GroupName.Substring(slash + 1)
                    Else
                        GName = SecurityItem.GroupName
                    End If
                    GroupSID = SecurityItem.SID.Split("|".ToCharArray())(0)
                    Dim GroupKey As String = $"{SecurityItem.GroupName.ToLower()},"
                    Dim GroupKey2 As String = $"{GroupName.ToLower}/{{{GroupSID.ToLower()}}},"
                    If WinSecGroups.Contains(GroupKey) OrElse WinSecGroups.Contains(GroupKey2) Then
                        With SecurityItem
                            If RelationId = 0 Then
                                If (.Permissions And PermissionGroupFlags.AlterRights) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.AlterRights
                                If (.Permissions And PermissionGroupFlags.AlterRightsInh) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.AlterRightsInh

                                If (.Permissions And PermissionGroupFlags.AlterRightsInhDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.AlterRightsInh
                                If (.Permissions And PermissionGroupFlags.AlterRightsDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.AlterRights
                            End If

                            If (.Permissions And PermissionGroupFlags.EditRun) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.EditRun
                            If (.Permissions And PermissionGroupFlags.GrantAddDel) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.GrantAddDel
                            If (.Permissions And PermissionGroupFlags.InhGrantAddDel) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.InhGrantAddDel
                            If (.Permissions And PermissionGroupFlags.InhEditRun) <> 0 Then GrantedPermission = GrantedPermission Or PermissionGrantedFlags.InhEditRun

                            If (.Permissions And PermissionGroupFlags.EditRunDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.EditRun
                            If (.Permissions And PermissionGroupFlags.GrantAddDelDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.GrantAddDel
                            If (.Permissions And PermissionGroupFlags.InhGrantAddDelDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.InhGrantAddDel
                            If (.Permissions And PermissionGroupFlags.InhEditRunDeny) <> 0 Then DeniedPermission = DeniedPermission Or PermissionGrantedFlags.InhEditRun
                        End With
                    End If
                Next

                ' The result is all grants from matching rows minus every denied bit. For example,
                ' if one group grants EditRun and GrantAddDel and another denies GrantAddDel, the
                ' result is EditRun alone.
                RetVal = GrantedPermission And Not DeniedPermission

                ' When GrantAddDel survives, the whole result is replaced by User rather than
                ' combined with it.
                If ((RetVal And PermissionGrantedFlags.GrantAddDel) <> 0) Then
                    ' Everybody that can add or delete schedules can also see everything by definition ...
                    RetVal = PermissionGrantedFlags.User
                End If

            End Using

        Catch ex As Exception
            ' The error is attached to the trace and rethrown. Finally still stores RetVal as the
            ' cached value, logs it and releases the mutex.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Runs on every path, including the cache-hit Exit Try, so NewRights holds whatever
            ' this call computed.
            NewRights = RetVal
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"EffectiveRights={RetVal.ToString()}, FolderId={FolderId}, ScheduleId={ScheduleId}, RelationId={RelationId}")
            End If
            m_LockSecurity.ReleaseMutex()
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Returns, for the GUI, each group's stored permissions on a schedule or relation as two
    ''' parallel arrays. PermissionGroups holds the keys and PermissionsGranted holds the value at
    ''' the same index. Each row adds two keys: its upper-cased name and DOMAIN/{SID}. Inherited
    ''' folder rows are added only if the key is absent, while direct rows overwrite, so a direct
    ''' row wins for the same key. Unlike EffectiveRights, rows are not filtered by the caller's
    ''' groups and deny bits are not netted.
    ''' </summary>
    Public Sub JobPermissions(FolderId As Integer, ScheduleId As Integer, RelationId As Integer, Inherit As Boolean, ByRef PermissionGroups() As String, ByRef PermissionsGranted() As PermissionGrantedFlags)

        ''''''''''''''''''''''''''''''''''''
        '
        ' This function is called by the SyncGUI application.  Since the 
        ' PC running the GUI may not be active the GUI Cannot create 
        ' missing or default permission records
        '
        ''''''''''''''''''''''''''''''''''''

        Dim calleth As Integer
        Dim GroupName As String = ""
        Dim GroupSID As String = ""

        Try
            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(JobPermissions))

            ' Uses the same negative-ScheduleId convention as EffectiveRights.
            If ScheduleId < 0 Then
                'This is a non-existed secondary relationship
                RelationId = -ScheduleId
                ScheduleId = 0
            End If

            ' Held for the whole read and released in Finally.
            m_LockSecurity.WaitOne()

            Using cSyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Dim SecList As List(Of SecurityDefn) = EntityHelper.ExecuteLinqQuery(Of List(Of SecurityDefn))(
                     Function()
                         Return cSyncDBContext.SecurityDefns.
                           AsNoTracking().
                           Select(Function(s) s).ToList
                     End Function, "SecurityList")

                ' With OrdinalIgnoreCase, keys that differ only in case count as one group.
                Dim List As New Dictionary(Of String, PermissionGrantedFlags)(256, StringComparer.OrdinalIgnoreCase)
                Dim WinGroups As New StringBuilder(512)  ' Patch memory leak

                Dim Items As List(Of SecurityDefn)

                If Inherit Then
                    Dim SecurityItems = SecList.Where(Function(s) s.ScheduleId = 0 AndAlso s.RelationId = 0 AndAlso s.DesktopFolderId = FolderId).
                         Select(Function(s) s).ToList

                    For Each SecurityItem In SecurityItems
                        Dim GName As String
                        Dim slash As Integer
                        ' Names are upper-cased. With no slash, the domain part is empty, so the
                        ' SID key becomes /{SID}.
                        GName = SecurityItem.GroupName.ToUpperInvariant()
                        slash = GName.IndexOf("/")
                        If slash <> -1 Then
                            GroupName = GName.Substring(0, slash).ToUpperInvariant()
                        Else
                            GroupName = ""
                        End If
                        GroupSID = SecurityItem.SID.Split("|".ToCharArray())(0).ToUpperInvariant()
                        ' Permissions are taken as stored, deny bits included. A row granting
                        ' GrantAddDel is reported as User.
                        Dim GrantedPermission As PermissionGrantedFlags = CType(SecurityItem.Permissions, PermissionGrantedFlags)
                        If (GrantedPermission And PermissionGrantedFlags.GrantAddDel) <> 0 Then GrantedPermission = PermissionGrantedFlags.User
                        ' Among inherited rows, the first row read for a key wins.
                        If Not List.ContainsKey(GName) Then List.Add(GName, GrantedPermission)
                        Dim GroupKey2 As String = $"{GroupName}/{{{GroupSID}}}"
                        If Not List.ContainsKey(GroupKey2) Then List.Add(GroupKey2, GrantedPermission)
                    Next
                End If

                ' Only schedule-scoped and relation-scoped rows are picked here. Folder rows enter
                ' only through the Inherit branch above.
                Items = SecList.Where(Function(s) s.ScheduleId = 0 AndAlso s.DesktopFolderId = 0 AndAlso s.RelationId = RelationId OrElse s.ScheduleId = ScheduleId AndAlso s.DesktopFolderId = 0 AndAlso s.RelationId = 0).
                                Select(Function(s) s).ToList

                For Each SecurityItem In Items

                    Dim GName As String
                    Dim slash As Integer
                    GName = SecurityItem.GroupName.ToUpperInvariant()
                    slash = GName.IndexOf("/")
                    If slash <> -1 Then
                        GroupName = GName.Substring(0, slash).ToUpperInvariant()
                    Else
                        GroupName = ""
                    End If

                    GroupSID = SecurityItem.SID.Split("|".ToCharArray())(0).ToUpperInvariant()
                    Dim GrantedPermission As PermissionGrantedFlags = CType(SecurityItem.Permissions, PermissionGrantedFlags)
                    If (GrantedPermission And PermissionGrantedFlags.GrantAddDel) <> 0 Then GrantedPermission = PermissionGrantedFlags.User
                    ' Direct rows overwrite any inherited entry. Among direct rows, the last one
                    ' read for a key wins.
                    If Not List.ContainsKey(GName) Then List.Add(GName, GrantedPermission) Else List(GName) = GrantedPermission
                    Dim GroupKey2 As String = $"{GroupName}/{{{GroupSID}}}"
                    If Not List.ContainsKey(GroupKey2) Then List.Add(GroupKey2, GrantedPermission) Else List(GroupKey2) = GrantedPermission

                Next

                ' Keys and Values of an unchanged Dictionary enumerate in the same order, so index
                ' i of both arrays describes the same group.
                PermissionGroups = List.Keys.ToArray
                PermissionsGranted = List.Values.ToArray

            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            m_LockSecurity.ReleaseMutex()
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure the Computers folder row exists. It then gives that folder and every desktop
    ''' folder default folder-level rows through CreateDefaultSecurityForFolder, and finally seals
    ''' or removes rows with VerifySecurityRecords. Errors are reported through DebugNotify and not
    ''' rethrown.
    ''' </summary>
    Public Sub BuildDefaultSecurity()

        ' Creates default permissions for custom filters

        Dim calleth As Integer = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(BuildDefaultSecurity))
        Try

            Dim folderItem As DesktopFolder
            Dim ComputerFolderId As Integer

            ' The folder id is read from a stored control value, and -9 is the default passed for
            ' when none is stored.
            ComputerFolderId = cSyncDBAccess.ControlValueGet("ComputerFolderId", -9)

            Using cSyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                ' Add security to Computer Fold itself ...
                folderItem = New DesktopFolder
                ' The Computers folder uses the control-value id. Its fixed name, description and
                ' flags are stored only if the row is created below.
                folderItem.DesktopFolderId = ComputerFolderId
                folderItem.Flags = 0
                folderItem.FolderDescription = "This node contains the list of Servers and Workstations that are available."
                folderItem.FolderName = "Computers"
                folderItem.AlterDate = DateTime.UtcNow
                folderItem.AlterUser = SPIBaseW.UserAndMachineNames
                folderItem.NextSecurityId = 1

                'Get next SecurityId from table ...  
                Dim securityId = cSyncDBContext.SecurityDefns.AsNoTracking().OrderByDescending(Function(s) s.SecurityId).Select(Function(s) s.SecurityId).FirstOrDefault
                ' Seeds the counter one past the highest SecurityId in the whole table. On an
                ' empty table FirstOrDefault gives 0, so the counter starts at 1. The value is
                ' written only if the folder row is created.
                folderItem.NextSecurityId = securityId + 1
                ' The folder is added only if no row has this id, so repeated calls do not
                ' duplicate it and an existing folder keeps its own counter.
                If Not cSyncDBContext.DesktopFolders.Any(Function(f) f.DesktopFolderId = ComputerFolderId) Then
                    cSyncDBContext.DesktopFolders.Add(folderItem)
                    cSyncDBAccess.SaveChanges(cSyncDBContext)
                End If

                ' Add default security rows for Computers...

                CreateDefaultSecurityForFolder(folderItem)

                'Now update each computer root ..
                Dim cCol As List(Of DesktopFolder) = EntityHelper.ExecuteLinqQuery(Of List(Of DesktopFolder))(
                     Function()
                         Return cSyncDBContext.DesktopFolders.
                           AsNoTracking().
                           Select(Function(s) s).ToList
                     End Function, "FolderList")

                ' Every folder, including the Computers folder handled above, gets the defaults.
                ' Existing rows with the same scope and group are updated or left alone, not
                ' duplicated.
                For Each cItem In cCol
                    CreateDefaultSecurityForFolder(cItem)
                Next

                ' Each AddOrUpdateSecurityRecord call already saves. This final save writes
                ' anything still pending in the context.
                cSyncDBAccess.SaveChanges(cSyncDBContext)

            End Using

            ' Verify the sid was built from the password record
            VerifySecurityRecords()

        Catch ex As Exception
            ' Failures are shown and swallowed, so callers such as AddDefaultSecurity carry on.
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Sub

    ''' <summary>
    ''' Gives one folder folder-level rows with User permissions for the current user and the local
    ''' Administrators group. It adds Domain Admins when the machine is on a domain, and Everyone
    ''' when the command-line program is running. If an admin group cannot be resolved, the failure
    ''' is logged and that row is skipped. Any other error is reported and not rethrown.
    ''' </summary>
    Public Sub CreateDefaultSecurityForFolder(FolderItem As DesktopFolder)

        Dim calleth As Integer
        Dim secMsg As String = ""

        Try

            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name)
            Dim wkDomainName, wkComputerName, wkUserName As String

            wkDomainName = Environment.UserDomainName
            wkComputerName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

            Dim ComputerOnDomain As Boolean
            ' When the user's domain equals the computer name, the account is local, so names are
            ' qualified with the computer name. For user1 on workstation PC1 with no domain,
            ' wkUserName becomes PC1/user1.
            If wkDomainName Is Nothing OrElse String.Compare(wkDomainName, wkComputerName, True) = 0 Then
                wkDomainName = wkComputerName
                ComputerOnDomain = False
            Else
                ComputerOnDomain = True
            End If

            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"DomainName = {wkDomainName},ComputerName = {wkComputerName}, OnDomain = {ComputerOnDomain}")

            ' Names use a forward slash, the same form that GetUserGroups emits and that
            ' GetAccountSIDFromDE passes to the WinNT provider.
            wkUserName = wkDomainName + "/" + Environment.UserName

            ' Enumerate Admins and BuiltIn\"Domain Admins" groups, but ignore any errors!!!
            Dim dWkWellKnownSidInfo As WellKnownSidInfo
            Dim AdministratorsSid As String
            Try
                ' An empty domain makes GetAccountBySIDType build the builtin SID locally. The
                ' name found is qualified with the computer name, for example PC1/Administrators.
                dWkWellKnownSidInfo = GetAccountBySIDType(WELL_KNOWN_SID_TYPE.WinBuiltinAdministratorsSid, "")
                AdministratorsSid = wkComputerName + "/" + dWkWellKnownSidInfo.UserName
            Catch ex As Exception
                AdministratorsSid = ""
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Exception adding AdministratorsSid. ex - " + MELRADEXException.MELRADEX_ExceptionMessage(ex))
            End Try

            Dim DomainAdminSid As String = ""
            If ComputerOnDomain Then
                ' Resolved through the domain controller, because this SID is built from the
                ' domain's own SID. Any failure leaves the name empty, so the row is skipped.
                Try
                    ' This is the account name "ABC/Domain Admins" for this domain.
                    dWkWellKnownSidInfo = GetAccountBySIDType(WELL_KNOWN_SID_TYPE.WinAccountDomainAdminsSid, wkDomainName)
                    DomainAdminSid = wkDomainName + "/" + dWkWellKnownSidInfo.UserName
                Catch ex As Exception
                    DomainAdminSid = ""
                    SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("Exception adding DomainAdminSid. ex - " + MELRADEXException.MELRADEX_ExceptionMessage(ex))
                End Try
            End If

            ' Each AddOrUpdateSecurityRecord call saves through this context. NextSecurityId
            ' commits its counter through a context of its own.
            Using cSyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                AddOrUpdateSecurityRecord(FolderItem.DesktopFolderId, 0, 0, wkUserName, PermissionGrantedFlags.User, cSyncDBContext)

                ' Length converts to Boolean, so a non-empty name is True and an empty name skips
                ' the row.
                If AdministratorsSid.Length Then
                    AddOrUpdateSecurityRecord(FolderItem.DesktopFolderId, 0, 0, AdministratorsSid, PermissionGrantedFlags.User, cSyncDBContext)
                End If

                If DomainAdminSid.Length Then
                    AddOrUpdateSecurityRecord(FolderItem.DesktopFolderId, 0, 0, DomainAdminSid, PermissionGrantedFlags.User, cSyncDBContext)
                End If

                ' Only the command-line program adds the Everyone row, which gives Everyone User
                ' permissions on the folder.
                If SPICommonSource.cSPI.MELRADEXProgramId = MELRADEXProgramIds.CmdLine Then
                    Dim EveryoneSid = "Everyone"
                    AddOrUpdateSecurityRecord(FolderItem.DesktopFolderId, 0, 0, EveryoneSid, PermissionGrantedFlags.User, cSyncDBContext)
                End If

            End Using

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the plain SID followed by a bar and a sealed copy of the row's key fields.
    ''' DecryptSID later uses this to tell whether the row still matches its seal. The sealed text
    ''' is "counter|GroupName|Permissions" passed through SPICrypto.Symmetric.TranslateTo. Every
    ''' field that feeds it, AlterDate included, must be final before the call, because changing any
    ''' of them afterwards makes VerifySecurityRecords delete the row. On error the failure is
    ''' reported and an empty string is returned.
    ''' </summary>
    Public Function EncryptSID(SID As String, SecurityRow As SecurityDefn) As String

        Dim SIDBuilt As String = ""

        Try
            ' Drops any earlier sealed part: S-1-5-32-544|old keeps S-1-5-32-544, and a value that
            ' starts with a bar keeps nothing.
            If SID.IndexOf("|") > 0 Then
                SID = Split(SID, "|")(0)
            ElseIf SID.IndexOf("|") = 0 Then
                SID = ""
            End If
            Using New SPILicense(SPICommonSource.cSPI)
                ' Counter example: DesktopFolderId 5, RelationId 0, ScheduleId 2, Flags 0 and
                ' SecurityId 3 give (5+0+2+0+3)*(3 Mod 7000) = 30. Because Mod binds looser than
                ' *, (Day*Month*Year) Mod 13 is added next, then (Day*Year)\57 using integer
                ' division. Integer overflow on large ids raises an exception, which the Catch
                ' turns into an empty result.
                SIDBuilt = SID & "|" & SPICrypto.Symmetric.TranslateTo(CStr((SecurityRow.DesktopFolderId + SecurityRow.RelationId + SecurityRow.ScheduleId + SecurityRow.Flags + SecurityRow.SecurityId) * (SecurityRow.SecurityId Mod 7000) + (SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Month) * SecurityRow.AlterDate.Year Mod 13 + (SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Year) \ 57) & "|" & SecurityRow.GroupName & "|" & SecurityRow.Permissions, 3)
            End Using

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        End Try

        Return SIDBuilt

    End Function

    ''' <summary>
    ''' Checks one row's seal and returns the plain SID through the ByRef argument. An empty SID, or
    ''' one with no bar, is treated as not yet sealed and accepted as it is. A sealed SID is valid
    ''' only when the decrypted text has exactly three parts, its counter equals the one recomputed
    ''' from the row, its group name matches exactly and its permissions match under the mask.
    ''' Errors return False and set SyncStatus to Critical.
    ''' </summary>
    Private Function DecryptSID(ByRef SID As String, SecurityRow As SecurityDefn) As Boolean

        Dim SIDValid = False

        Try

            ' Accepting unsealed values lets VerifySecurityRecords seal rows written elsewhere
            ' instead of deleting them.
            If Len(SecurityRow.SID) = 0 OrElse SecurityRow.SID.IndexOf("|") < 0 Then
                SID = SecurityRow.SID
                Return True
            End If

            Dim Buf() As String = Split(SecurityRow.SID, "|")
            SID = Buf(0)
            ' Only the second bar-separated part is the sealed text, and anything after it is
            ' ignored.
            Dim EnryptedSIDString As String = Buf(1)

            Using New SPILicense(SPICommonSource.cSPI)
                EnryptedSIDString = SPICrypto.Symmetric.TranslateFrom(EnryptedSIDString, 3)
            End Using

            Buf = Split(EnryptedSIDString, "|")
            ' Must stay identical to the expression in EncryptSID. Otherwise every sealed row
            ' would fail here and be deleted by VerifySecurityRecords.
            Dim Counter As Integer = (SecurityRow.DesktopFolderId + SecurityRow.RelationId + SecurityRow.ScheduleId + SecurityRow.Flags + SecurityRow.SecurityId) * (SecurityRow.SecurityId Mod 7000) + (SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Month) * SecurityRow.AlterDate.Year Mod 13 + (SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Year) \ 57

            If Buf.Length <> 3 Then Exit Try
            If Not IsNumeric(Buf(0)) OrElse CInt(Buf(0)) <> Counter Then Exit Try
            ' The comparison is case-sensitive, so changing only the case of a stored group name
            ' invalidates its seal.
            If Buf(1) <> SecurityRow.GroupName Then Exit Try
            If Not IsNumeric(Buf(2)) Then Exit Try
            ' Both sides are masked before comparing, so changes confined to the bits the mask
            ' clears do not break the seal.
            If (CInt(Buf(2)) And &HFFFFEFFF) <> (SecurityRow.Permissions And &HFFFFEFFF) Then Exit Try
            SIDValid = True

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            SIDValid = False
            cSyncCommon.SyncStatus = SyncStsTypes.Critical
        End Try

        Return SIDValid

    End Function

    ''' <summary>
    ''' Ensures folder defaults through BuildDefaultSecurity. It then gives each schedule and
    ''' relation that keeps its own security User-permission rows for the current user, local
    ''' Administrators and, on a domain, Domain Admins. It ends with VerifySecurityRecords, and
    ''' errors are reported but not rethrown.
    ''' </summary>
    Public Sub AddDefaultSecurity()

        ''''''''''''''''''''''''''''''''''''''''
        ' Creates default permissions for 'New' relations
        '  Each permission belongs to a group or account name. 
        '  Example:
        '         SIDString  =  DomainName\UserName
        '         SIDString  =  ComputerName\AdministratorsSID
        '         SIDString  =  DomainName\DomainAdminsSID
        '
        '''''''''''''''''''''''''''''''''''''''''

        Dim calleth As Integer
        Dim LogMessage As String = ""
        Dim wkDomainName, wkComputerName, wkUserName As String
        Dim wkDomainUserName As String
        Dim wkBuiltinAdministratorsUserName As String
        Dim wkBuiltinFDomainAdministratorsUserName As String = ""
        Dim ComputerOnDomain As Boolean
        Dim dWkWellKnownSidInfo As WellKnownSidInfo

        Try

            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(AddDefaultSecurity))

            wkDomainName = Environment.UserDomainName
            wkComputerName = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName

            ' This computer is not on a Domain if the domain name and the machine name are the same.
            If wkDomainName Is Nothing OrElse String.Compare(wkComputerName, wkDomainName, True) = 0 Then
                ComputerOnDomain = False
                wkDomainName = wkComputerName
            Else
                ComputerOnDomain = True
            End If

            SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"DomainName = {wkDomainName},ComputerName = {wkComputerName}, OnDomain = {ComputerOnDomain}")

            ' Uses the same DOMAIN/user form as CreateDefaultSecurityForFolder, for example
            ' CORP/user1 on a domain or PC1/user1 on a workgroup machine.
            wkDomainUserName = wkDomainName + "/" + Environment.UserName

            'Get the Built-in Administrators
            Try
                ' A failed lookup leaves the name empty, and the Length tests below treat that as
                ' False and skip the row.
                dWkWellKnownSidInfo = GetAccountBySIDType(WELL_KNOWN_SID_TYPE.WinBuiltinAdministratorsSid, "")
                wkBuiltinAdministratorsUserName = wkComputerName + "/" + dWkWellKnownSidInfo.UserName
            Catch ex As Exception
                wkBuiltinAdministratorsUserName = ""
            End Try

            'Get the Built-in Domain Admins
            If ComputerOnDomain Then
                Try
                    ' This is the account name "ABC/Domain Admins" for this domain.
                    dWkWellKnownSidInfo = GetAccountBySIDType(WELL_KNOWN_SID_TYPE.WinAccountDomainAdminsSid, wkDomainName)
                    wkBuiltinFDomainAdministratorsUserName = wkDomainName + "/" + dWkWellKnownSidInfo.UserName
                Catch ex As Exception
                    wkBuiltinFDomainAdministratorsUserName = ""
                End Try
            End If

            'This will add a default security record just in case there are NO records.
            BuildDefaultSecurity()

            ' Schedules and relations are read untracked, while each AddOrUpdateSecurityRecord
            ' call queries and saves through this same context.
            Using cSyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                Dim ScheduleList = (From s In cSyncDBContext.Schedules.AsNoTracking() Select s).ToList

                'Enumerate through schedules
                For Each ScheduleItem In ScheduleList
                    ' A zero result from the bitwise And means the schedule keeps its own
                    ' security, so rows are added at schedule scope with RelationId 0.
                    If (ScheduleItem.Flags And ScheduleFlags.DontUseScheduleSecurity) = 0 Then
                        AddOrUpdateSecurityRecord(ScheduleItem.DesktopFolderId, ScheduleItem.ScheduleId, 0, wkDomainUserName, PermissionGrantedFlags.User, cSyncDBContext)
                        If wkBuiltinAdministratorsUserName.Length Then AddOrUpdateSecurityRecord(ScheduleItem.DesktopFolderId, ScheduleItem.ScheduleId, 0, wkBuiltinAdministratorsUserName, PermissionGrantedFlags.User, cSyncDBContext)
                        If wkBuiltinFDomainAdministratorsUserName.Length Then AddOrUpdateSecurityRecord(ScheduleItem.DesktopFolderId, ScheduleItem.ScheduleId, 0, wkBuiltinFDomainAdministratorsUserName, PermissionGrantedFlags.User, cSyncDBContext)
                    End If
                Next

                Dim RelationJobList As List(Of RelationJob) = (From r In cSyncDBContext.RelationJobs.AsNoTracking() Select r).ToList

                For Each RelationItem In RelationJobList
                    ' Relation-scoped rows use ScheduleId 0 and the relation's own folder id.
                    If (RelationItem.Flags And RelationFlags.DontUseRelationSecurity) = 0 Then
                        AddOrUpdateSecurityRecord(RelationItem.DesktopFolderId, 0, RelationItem.RelationId, wkDomainUserName, PermissionGrantedFlags.User, cSyncDBContext)
                        If wkBuiltinAdministratorsUserName.Length Then AddOrUpdateSecurityRecord(RelationItem.DesktopFolderId, 0, RelationItem.RelationId, wkBuiltinAdministratorsUserName, PermissionGrantedFlags.User, cSyncDBContext)
                        If wkBuiltinFDomainAdministratorsUserName.Length Then AddOrUpdateSecurityRecord(RelationItem.DesktopFolderId, 0, RelationItem.RelationId, wkBuiltinFDomainAdministratorsUserName, PermissionGrantedFlags.User, cSyncDBContext)
                    End If
                Next
            End Using

            ' Verify the sid was built from the password record
            VerifySecurityRecords()

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Sub

    ''' <summary>
    ''' Fills a row with folder-scope defaults and User permissions, and reserves a new SecurityId.
    ''' It does not set GroupName or SID.
    ''' </summary>
    Private Sub InitNewSecurityRow(DesktopFolderId As Integer, SecurityItem As SecurityDefn)

        SecurityItem.DesktopFolderId = DesktopFolderId
        SecurityItem.RelationId = 0
        SecurityItem.ScheduleId = 0
        ' NextSecurityId commits the folder's counter at once, so the id is used up even if this
        ' row is never saved.
        SecurityItem.SecurityId = NextSecurityId(DesktopFolderId)
        SecurityItem.Flags = 0
        SecurityItem.AlterDate = DateTime.UtcNow
        SecurityItem.AlterUser = SPIBaseW.UserAndMachineNames
        SecurityItem.Permissions = CInt(PermissionGrantedFlags.User)

    End Sub

    ''' <summary>
    ''' Returns the folder's NextSecurityId and saves it incremented, so ids are counted per folder.
    ''' For a folder whose counter is 7, it returns 7 and leaves 8. Because it uses its own context,
    ''' the increment is committed apart from the caller's work. A folder id with no row makes
    ''' FolderRecord Nothing, and the resulting exception is attached and rethrown.
    ''' </summary>
    Private Function NextSecurityId(DesktopFolderId As Integer) As Integer

        Dim calleth As Integer
        Dim SecId As Integer

        Try

            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(NextSecurityId))

            Using cSyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Dim FolderRecord As DesktopFolder = EntityHelper.ExecuteLinqQuery(Of DesktopFolder)(
                    Function()
                        ' This query is tracked, unlike the other reads here, so SaveChanges
                        ' writes the increment below.
                        Return (From s In cSyncDBContext.DesktopFolders Where s.DesktopFolderId = DesktopFolderId).FirstOrDefault()
                    End Function, "FolderRecord")
                SecId = FolderRecord.NextSecurityId
                FolderRecord.NextSecurityId += 1
                cSyncDBAccess.SaveChanges(cSyncDBContext)
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

        Return SecId

    End Function

    ''' <summary>
    ''' Looks up an account through the WinNT directory provider and returns its SID in S-1-...
    ''' string form. A name such as CORP/user1 fits the WinNT path as it is. Any failure, such as an
    ''' unknown account, is attached to the trace and returns an empty string. That empty string
    ''' then becomes the plain part of the sealed SID.
    ''' </summary>
    Public Function GetAccountSIDFromDE(ByRef AccountName As String) As String

        Dim entry As DirectoryEntry = Nothing
        Dim calleth As Integer

        calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(GetAccountSIDFromDE))
        Try
            entry = New DirectoryEntry("WinNT://" + AccountName)
            ' objectSid holds the binary SID, and SecurityIdentifier reads it from offset 0 and
            ' gives its string form.
            Return New SecurityIdentifier(CType(entry.Properties("objectSid").Value, Byte()), 0).Value

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Return ""
        Finally
            If entry IsNot Nothing Then entry.Dispose()
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Function

    ''' <summary>
    ''' Builds a well-known SID with CreateWellKnownSid and resolves it to an account name, a
    ''' domain, a use type and a SID string. With a domain name, it finds a domain controller and
    ''' takes that domain's SID from NetUserModalsGet level 2. With an empty name it passes no
    ''' domain SID, which builtin SIDs do not need. A failed name lookup leaves SIDString empty,
    ''' while a failure to reach the controller throws and is attached and rethrown.
    ''' </summary>
    Public Function GetAccountBySIDType(SidType As WELL_KNOWN_SID_TYPE, DomainName As String) As WellKnownSidInfo

        Const MAX_SID_SIZE = 512

        Dim calleth As Integer
        Dim result As Integer
        Dim AllocatedBufferPtr As IntPtr
        Dim PtrPDCUpInfo As IntPtr
        Dim PtrSid As IntPtr
        Dim DCName As String
        Dim MachineInfo As USER_MODALS_INFO_2
        Dim Info As New WellKnownSidInfo

        Try

            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(GetAccountBySIDType))

            ' Length converts to Boolean, so a non-empty domain name takes the domain-controller
            ' path.
            If DomainName.Length Then
                ' Get PDC for DomainName.
                result = NetGetDCName(Nothing, DomainName, AllocatedBufferPtr)
                If result = 0 Then
                    DCName = Marshal.PtrToStringUni(AllocatedBufferPtr)
                    ' The controller name is copied into a managed string before the API buffer is
                    ' freed.
                    NetApiBufferFree(AllocatedBufferPtr)
                    AllocatedBufferPtr = IntPtr.Zero
                Else
                    Throw New Exception($"NetGetDcname error:{result}, DomainName={DomainName} ")
                End If

                result = NetUserModalsGet(DCName, 2, PtrPDCUpInfo)
                If result = 0 Then
                    ' MachineInfo.ptrDomainId points into the PtrPDCUpInfo buffer. That buffer is
                    ' therefore freed only in Finally, after CreateWellKnownSid has used it.
                    MachineInfo = CType(Marshal.PtrToStructure(PtrPDCUpInfo, GetType(USER_MODALS_INFO_2)), USER_MODALS_INFO_2)
                Else
                    Throw New Exception($"NetUserModalsGet error:{result}, DCName={DCName}")
                End If

            Else
                ' Build local SID.
                MachineInfo = New USER_MODALS_INFO_2
                MachineInfo.ptrDomainId = IntPtr.Zero
            End If


            Dim Builder As New StringBuilder(255)  ' Patch memory leaks
            Dim DomainBuilder As New StringBuilder(255)  ' Patch memory leaks

            Dim int1 As Integer
            Dim peUse As SID_NAME_USE = SID_NAME_USE.SidTypeInvalid

            ' SidLength passes the buffer size in, and 512 bytes exceeds the largest possible SID.
            Dim SidLength As Integer = MAX_SID_SIZE
            PtrSid = cSPIW.SPI_MemoryAllocate(SidLength)

            ' Obtain the well-known SID.
            If CreateWellKnownSid(SidType, MachineInfo.ptrDomainId, PtrSid, SidLength) Then

                ' These are the character capacities of the name and domain buffers, matching the
                ' 255 given to the StringBuilders.
                int1 = 255
                Dim int2 As Integer = 255
                If LookupAccountSid(Nothing, PtrSid, Builder, int1, DomainBuilder, int2, peUse) Then
                    Dim PtrSIDS As IntPtr = IntPtr.Zero
                    ' ConvertSidToStringSid allocates the string for the caller, so it is copied
                    ' and then freed with LocalFree.
                    ConvertSidToStringSid(PtrSid, PtrSIDS)
                    Info.SIDString = Marshal.PtrToStringUni(PtrSIDS).Trim
                    LocalFree(PtrSIDS)
                    PtrSIDS = IntPtr.Zero
                Else
                    SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, Err.LastDllError)
                    Info.SIDString = ""
                End If
                ' Name, domain and use are copied even when the lookup failed, in which case the
                ' builders are empty.
                Info.UserName = Builder.ToString()
                Info.RefDomainName = DomainBuilder.ToString()
                Info.PeUse = peUse

            Else
                Info.SIDString = ""
            End If

            Return Info

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Freed only if NetUserModalsGet allocated it, because the local path leaves it zero.
            If PtrPDCUpInfo <> IntPtr.Zero Then
                NetApiBufferFree(PtrPDCUpInfo)
                PtrPDCUpInfo = IntPtr.Zero
            End If
            If PtrSid <> IntPtr.Zero Then
                cSPIW.SPI_MemoryFree(PtrSid)
                PtrSid = IntPtr.Zero
            End If
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Function

    ''' <summary>
    ''' Returns the current user's name and group memberships as one upper-cased, comma-separated
    ''' string, for example
    ''' CORP/USER1,BUILTIN/ADMINISTRATORS,BUILTIN/{S-1-5-32-544},PC1/{S-1-5-32-544}. Builtin and
    ''' other non-account groups get extra DOMAIN/{SID} entries, so rows stored by SID still match.
    ''' The result is cached per user name. On an error the error is attached and an empty string is
    ''' returned.
    ''' </summary>
    Public Function GetUserGroups() As String

        Const ddFuncName As String = "GroupsList"
        ' Static, so the values persist per instance between calls. They are reused while the same
        ' user name asks again and the cached list is non-empty.
        Static LastGroupSecurityGroupNames As String = ""
        Static LastUserIdName As String = ""
        Dim calleth As Integer

        Dim PList As List(Of Principal)
        Dim GroupSecurityGroups As New StringBuilder(512) '  Patch lost memory
        Dim GroupSecurityGroupNames As String = ""

        Try

            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(GetUserGroups))

            Dim NewId As WindowsIdentity = WindowsIdentity.GetCurrent
            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"Retrieving groups for '{NewId.Name}'")
            End If

            ' A Return inside Try still runs Finally, so the cached list is logged too.
            If NewId.Name = LastUserIdName AndAlso Len(LastGroupSecurityGroupNames) > 0 Then
                GroupSecurityGroupNames = LastGroupSecurityGroupNames
                Return GroupSecurityGroupNames

            End If

            Dim ComputerName As String = NewId.Name.Split("\"c)(0).ToUpperInvariant
            Dim WinPrincipal As UserPrincipal = Nothing

            ' The user's own account comes first, with its backslash turned into a slash.
            GroupSecurityGroups.Append(NewId.Name.Replace("\"c, "/"c))

            ' Patch lost memory ...
            Thread.GetDomain().SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)
            ' With the WindowsPrincipal policy set, Thread.CurrentPrincipal is a WindowsPrincipal
            ' for the current user, so the cast works and IsInRole can be asked.
            Dim WPrincipal = CType(Thread.CurrentPrincipal, WindowsPrincipal)

            If Not SPICommonSource.cSPI.NoUserInterface Then
                ' For a non-administrator in an interactive program, a new identity is created
                ' from the user principal name so that its groups come from a new token. If that
                ' fails, the current token is used.
                If Not WPrincipal.IsInRole(WindowsBuiltInRole.Administrator) Then
                    Dim PID As String = ""
                    Try
                        WinPrincipal = Nothing
                        PID = UserPrincipal.Current.UserPrincipalName  ' Use the username if a domain environment.
                        If Len(PID) > 0 Then
                            If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then
                                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"Creating NewId with UserPrincipalName={PID}")
                            End If
                            Dim NewId1 As WindowsIdentity = New WindowsIdentity(PID)
                            If NewId1 IsNot Nothing Then NewId = NewId1
                        End If
                    Catch ex As Exception
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"Unable to use new identity of '{PID}' to get security groups. " & Environment.NewLine & ex.Message)
                    End Try
                End If
            End If

            If Not WinPrincipal Is Nothing Then
                Dim PCol As PrincipalSearchResult(Of Principal) = WinPrincipal.GetAuthorizationGroups
                Dim PCol2 As List(Of Principal) = (From g In PCol Where g.Guid <> Guid.Empty Select g).ToList
                PList = PCol2
                For Each PItem In PList

                    Try
                        GroupSecurityGroups.Append(",")  ' For the next group or account

                        ' A group whose distinguished name contains DC=<domain part>, is qualified
                        ' with that domain part.
                        If PItem.DistinguishedName.ToUpperInvariant.Contains("DC=" & ComputerName & ",") Then

                            GroupSecurityGroups.Append(ComputerName) ' Get the Domain name ONLY.
                            GroupSecurityGroups.Append("/")
                            GroupSecurityGroups.Append(PItem.SamAccountName)
                            If Not PItem.Sid.IsAccountSid() Then
                                GroupSecurityGroups.Append(",")
                                GroupSecurityGroups.Append(ComputerName) ' Get the Domain name ONLY.
                                GroupSecurityGroups.Append("/")
                                GroupSecurityGroups.Append("{" & PItem.Sid.Value & "}")
                                If MachineName.LocalMachine.ComputerNameUpper <> ComputerName Then
                                    GroupSecurityGroups.Append(",")
                                    GroupSecurityGroups.Append(MachineName.LocalMachine.ComputerNameUpper) ' Get the Domain name ONLY.
                                    GroupSecurityGroups.Append("/")
                                    GroupSecurityGroups.Append("{" & PItem.Sid.Value & "}")
                                End If

                            End If
                        Else
                            GroupSecurityGroups.Append(PItem.SamAccountName)
                            'See if we can use groups in SIDNames!!
                            If Not PItem.Sid.IsAccountSid() Then
                                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"Well Known GroupName='{PItem.Name}' is groupSecurityID={PItem.Sid.Value}")
                            End If
                        End If
                    Catch ex As Exception
                        SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
                    End Try

                Next
            Else
                ' Each token group is translated to both DOMAIN\Name and a SID. A group that
                ' cannot be translated is logged and left out entirely, because the comma is
                ' appended only after both translations succeed.
                For Each MyIdentityReference As IdentityReference In NewId.Groups
                    Try
                        Dim CurrentName As String = MyIdentityReference.Translate(GetType(NTAccount)).Value
                        Dim Sid As SecurityIdentifier = CType(MyIdentityReference.Translate(GetType(SecurityIdentifier)), SecurityIdentifier)

                        GroupSecurityGroups.Append(",")
                        Dim Slash As Integer = CurrentName.IndexOf("\")
                        ' Either separator is accepted. A name with neither, such as Everyone, is
                        ' added bare.
                        If Slash = -1 Then Slash = CurrentName.IndexOf("/")
                        If Slash <> -1 Then
                            GroupSecurityGroups.Append(CurrentName.Substring(0, Slash))
                            GroupSecurityGroups.Append("/")
                            GroupSecurityGroups.Append(CurrentName.Substring(Slash + 1))
                            ' Groups without an account SID also get a DOMAIN/{SID} entry. When
                            ' the local machine name differs from the user's domain part, a
                            ' MACHINE/{SID} entry is added as well, so rows stored under the
                            ' machine name also match.
                            If Not Sid.IsAccountSid Then
                                GroupSecurityGroups.Append(",")
                                GroupSecurityGroups.Append(CurrentName.Substring(0, Slash))
                                GroupSecurityGroups.Append("/")
                                GroupSecurityGroups.Append("{" & Sid.Value & "}")
                                If MachineName.LocalMachine.ComputerNameUpper <> ComputerName Then
                                    GroupSecurityGroups.Append(",")
                                    GroupSecurityGroups.Append(MachineName.LocalMachine.ComputerNameUpper) ' Get the Domain name ONLY.
                                    GroupSecurityGroups.Append("/")
                                    GroupSecurityGroups.Append("{" & Sid.Value & "}")
                                End If
                            End If
                        Else
                            GroupSecurityGroups.Append(CurrentName)
                            'See if we can use groups in SIDNames!!
                            If Not Sid.IsAccountSid Then
                                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"Well Known GroupName='{CurrentName}' is groupSecurityID={Sid.Value}")
                            End If
                        End If
                    Catch ex As Exception
                        SPICommonSource.cSPI.MELRADEX_ErrAttach(0, $"Unable to translate GroupIdentity from {MyIdentityReference.Value}.", False, -1, False, 0, 0, ex, "")
                    End Try
                Next
            End If

            ' The whole list is upper-cased here, and EffectiveRights lowercases it again before
            ' matching, so case never decides a match.
            GroupSecurityGroupNames = GroupSecurityGroups.ToString.ToUpperInvariant '  Patch lost memory
            ' The cache is written only after a complete build, so an error keeps the previous
            ' cached list.
            LastUserIdName = NewId.Name
            LastGroupSecurityGroupNames = GroupSecurityGroupNames

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            If SPICommonSource.cSPI.DebugMode Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("UserId and Groups=" & GroupSecurityGroupNames)
            Else
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"UserId and Groups length={Len(GroupSecurityGroupNames):n0}")
            End If
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

        Return GroupSecurityGroupNames

    End Function

    ''' <summary>
    ''' Checks every SecurityDefns row with DecryptSID. A row whose seal fails is logged, reported
    ''' to the event log and deleted by its four key columns. A row with no seal yet gets one from
    ''' EncryptSID and is attached as Modified. The deletes run immediately as SQL, while one
    ''' SaveChanges at the end writes the updates. Errors are reported, not rethrown.
    ''' </summary>
    Public Sub VerifySecurityRecords()

        ' Loops thru entire version spec table and verify security 

        Dim calleth As Integer

        Try

            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(VerifySecurityRecords))

            Using cSyncDBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                ' DecryptSID fills this with each row's plain SID, which EncryptSID then keeps in
                ' front of the new seal.
                Dim WinSecurityIdentifier As String = ""
                Dim SecurityList As List(Of SecurityDefn) = EntityHelper.ExecuteLinqQuery(Of List(Of SecurityDefn))(
                     Function()
                         Return cSyncDBContext.SecurityDefns.
                           AsNoTracking().
                           Select(Function(s) s).ToList
                     End Function, "SecurityList")

                For Each SecurityRow In SecurityList
                    If Not DecryptSID(WinSecurityIdentifier, SecurityRow) Then

                        ' Starts the log so the invalid row is recorded even when logging was off.
                        SPICommonSource.cSPI.cMELRADEXLog.LogStart(True)
                        If SPICommonSource.cSPI.cMELRADEXLog.LogIsActive Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg($"Invalid SecurityRow.SID={SecurityRow.SID}, GroupName={SecurityRow.GroupName}")

                        cSPIW.SPI_LogEvent(SPICommonSource.SPI_Msg(3887) & "Group=" & SecurityRow.GroupName, EventLogEntryType.Warning) ' Logging of invalid security record. 

                        ' The row is deleted by parameterized SQL rather than through the context,
                        ' because the list was read untracked.
                        cSyncDBAccess.ExecuteSqlCommand(cSyncDBContext, "Delete SecurityDefns Where DesktopFolderId=@P0 and ScheduleId=@P1 and RelationId=@P2 and SecurityId=@P3 ",
                                                        SecurityRow.DesktopFolderId, SecurityRow.ScheduleId, SecurityRow.RelationId, SecurityRow.SecurityId)

                    ElseIf Len(SecurityRow.SID) = 0 OrElse SecurityRow.SID.IndexOf("|") < 0 Then
                        'This is a shadow copy built from the password record, but ...
                        SecurityRow.SID = EncryptSID(WinSecurityIdentifier, SecurityRow)
                        ' The row came from an untracked query, so setting its state attaches it
                        ' and marks every column for update.
                        cSyncDBContext.Entry(SecurityRow).State = EntityState.Modified
                    End If

                Next
                cSyncDBAccess.SaveChanges(cSyncDBContext)
            End Using

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a stored group name into display text. A plain name only has its slashes swapped for
    ''' backslashes, so CORP/Admins becomes CORP\Admins. A name of the form &lt;&lt;path{{SID is
    ''' resolved with LookupAccountSid: for &lt;&lt;CORP{{S-1-5-32-544 the SID is everything after
    ''' {{, and the path CORP prefixes the account name found. Without a path, the domain returned
    ''' by the lookup is used. Any failure falls back to the backslash form.
    ''' </summary>
    Public Shared Function GroupNameDisplayFromSID(GroupName As String) As String

        Dim sidPtr As IntPtr = IntPtr.Zero

        Try

            If GroupName.StartsWith("<<") Then
                Dim Path As String = ""
                Dim Index = GroupName.IndexOf("{{")
                ' Index+2 skips the braces, so the SID runs to the end of the string. The path is
                ' the text between << and {{, taken only when {{ starts after position 2.
                Dim SID As String = GroupName.Substring(Index + 2)
                If Index > 2 Then Path = GroupName.Substring(2, Index - 2)
                If Not ConvertStringSidToSid(SID, sidPtr) Then
                    SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, Err.LastDllError)
                    GroupNameDisplayFromSID = Replace(GroupName, "/", "\")
                End If

                Dim NameCapacity As New StringBuilder(256) '  Patch lost memory
                Dim DomainCapacity As New StringBuilder(256) '  Patch lost memory
                Dim Use As SID_NAME_USE

                Dim int1 As Integer
                Dim int2 As Integer

                int1 = 255
                int2 = 255
                If LookupAccountSid(Nothing, sidPtr, NameCapacity, int1, DomainCapacity, int2, Use) Then
                    If Len(Path) > 0 Then
                        Return Path + "\" + NameCapacity.ToString
                    ElseIf DomainCapacity.Length > 0 Then
                        Return DomainCapacity.ToString + "\" + NameCapacity.ToString
                    Else
                        Return NameCapacity.ToString
                    End If
                Else
                    SPICommonSource.cSPI.MELRADEX_ErrAttach(0, "", False, Err.LastDllError)
                    Return Replace(GroupName, "/", "\")
                End If
            Else
                Return Replace(GroupName, "/", "\")
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Return Replace(GroupName, "/", "\")
        Finally
            ' ConvertStringSidToSid allocates the SID for the caller, so it is freed with
            ' LocalFree whether or not the lookup succeeded.
            If sidPtr <> IntPtr.Zero Then
                LocalFree(sidPtr)
                sidPtr = IntPtr.Zero
            End If
        End Try

    End Function

    ''' <summary>
    ''' Stores the tracing object in SPICommonSource.cSPI first, because every later call, including
    ''' MELRADEXEnter here, goes through it. Database access is then taken from the SyncCommon, and
    ''' when it is present all security rows are verified at once. Constructing this object can
    ''' therefore delete rows whose seal fails. Errors are attached and rethrown.
    ''' </summary>
    Public Sub New(clsSPI As MELRADEXBase, clsSPIW As SPIBaseW, clsSyncCommon As SyncCommon)

        Dim calleth As Integer

        Try

            SPICommonSource.cSPI = clsSPI
            cSPIW = clsSPIW
            calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & ".New")
            SPICommonSource.cSPI.TraceDLLVersion()

            cSyncCommon = clsSyncCommon
            cSyncDBAccess = cSyncCommon.cSyncDBAccess

            If cSyncDBAccess IsNot Nothing Then
                ' Verify the sid was built from the password record ...
                VerifySecurityRecords()
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            SPICommonSource.cSPI.MELRADEXExit(calleth)
        End Try

    End Sub

#Region "Support IDisposable"

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' When called from Dispose, disposes the mutex and clears the field, after which
    ''' EffectiveRights and JobPermissions cannot take the lock. disposedValue is set either way, so
    ''' a second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim calleth As Integer
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    calleth = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & NameOf(Dispose))
                    If m_LockSecurity IsNot Nothing Then
                        m_LockSecurity.Dispose()
                        m_LockSecurity = Nothing
                    End If
                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    SPICommonSource.cSPI.MELRADEXExit(calleth)
                End Try
            End If

        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' SuppressFinalize tells the runtime that cleanup has already run for this object.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

#Region "PrivateMethods..."

    ''' <summary>
    ''' Ensures one row exists for a scope and group in the caller's context. An existing row
    ''' changes only if its permissions differ; it then gets NewPermissions, a new AlterDate and
    ''' AlterUser, and a fresh seal. A missing row is created with User permissions, a SecurityId
    ''' from NextSecurityId and a sealed SID. Each change is saved at once.
    ''' </summary>
    Public Sub AddOrUpdateSecurityRecord(DesktopFolderId As Integer, ScheduleId As Integer, RelationId As Integer, GroupName As String, NewPermissions As PermissionGrantedFlags, EntitiesContext As SureSyncEntities)

        Dim SecurityItem As SecurityDefn = EntityHelper.ExecuteLinqQuery(Of SecurityDefn)(
            Function()
                ' This query is tracked in the caller's context, so SaveChanges writes edits made
                ' to SecurityItem.
                Return (From s In EntitiesContext.SecurityDefns Where s.DesktopFolderId = DesktopFolderId AndAlso s.ScheduleId = ScheduleId AndAlso s.RelationId = RelationId AndAlso s.GroupName = GroupName).FirstOrDefault
            End Function, "SecurityRecord")

        If SecurityItem IsNot Nothing Then
            If SecurityItem.Permissions <> CInt(NewPermissions) Then
                SecurityItem.Permissions = CInt(NewPermissions)
                SecurityItem.AlterDate = DateTime.UtcNow
                SecurityItem.AlterUser = SPIBaseW.UserAndMachineNames
                Dim WinSecurityIdentifier As String
                ' The SID is looked up again and resealed after Permissions and AlterDate change,
                ' because both feed the seal's counter and text.
                WinSecurityIdentifier = GetAccountSIDFromDE(SecurityItem.GroupName)
                SecurityItem.SID = EncryptSID(WinSecurityIdentifier, SecurityItem)
                cSyncDBAccess.SaveChanges(EntitiesContext)
            End If
        Else
            Dim SecurityItem1 As SecurityDefn = New SecurityDefn

            SecurityItem1.DesktopFolderId = DesktopFolderId
            SecurityItem1.GroupName = GroupName
            SecurityItem1.RelationId = RelationId
            SecurityItem1.ScheduleId = ScheduleId
            ' NextSecurityId commits its counter in another context before this row is saved.
            SecurityItem1.SecurityId = NextSecurityId(DesktopFolderId)
            SecurityItem1.Flags = 0
            SecurityItem1.AlterDate = DateTime.UtcNow
            SecurityItem1.AlterUser = SPIBaseW.UserAndMachineNames
            SecurityItem1.Permissions = CInt(PermissionGrantedFlags.User)
            SecurityItem1.SID = ""

            Dim WinSecurityIdentifier As String
            WinSecurityIdentifier = GetAccountSIDFromDE(SecurityItem1.GroupName)
            ' Sealed only after every key field and AlterDate are set, since EncryptSID reads them
            ' all. If the account is unknown, the plain SID part is empty.
            SecurityItem1.SID = EncryptSID(WinSecurityIdentifier, SecurityItem1)
            EntitiesContext.SecurityDefns.Add(SecurityItem1)
            cSyncDBAccess.SaveChanges(EntitiesContext)
        End If

    End Sub

#End Region

End Class
