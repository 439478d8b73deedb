' Holds one security definition row for a tree item and presents it as six allow/deny permission
' rows for data binding. Each SecurityPermission mirrors one allow bit and one deny bit of the
' owning SecurityItem's working mask. Toggling a box calls UpdatePermissions, which sets and
' clears related bits and then pushes the new mask back into every row through UpdateValues, while
' a skip flag stops the rows from calling back. The working mask stays apart from the row's stored
' Permissions until ApplyUpdates writes it, so HasChanges is just their difference. Clone derives
' a new unsaved definition for a job or schedule, and DeleteSecurityDefn removes a non-inherited
' row by its key columns.
Imports System.ComponentModel
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums
Imports System.Data.Entity
Imports SyncSQLDBLib

Namespace SyncDesktop
    ''' <summary>
    ''' One group's security definition on one tree item, together with the editable permission mask
    ''' derived from it. Build it from the row and its tree item, edit it through the Permissions
    ''' rows, then call ApplyUpdates to save or DeleteSecurityDefn to remove.
    ''' </summary>
    Public Class SecurityItem
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Prefixed to the method name in each trace enter call.
        ''' </summary>
        Private Const ModuleName As String = "SecurityItem"

        ''' <summary>
        ''' The entity row as loaded or built. Its Permissions value is the stored mask, and only
        ''' ApplyUpdates overwrites it.
        ''' </summary>
        Private m_SecurityRow As SecurityDefn = Nothing
        ''' <summary>
        ''' Cache for DisplayName; an empty string means it has not been looked up yet.
        ''' </summary>
        Private m_DisplayName As String = ""

        ''' <summary>
        ''' Copied from the tree item at construction. It tells Job folders apart in
        ''' UpdatePermissions and in each permission row's label.
        ''' </summary>
        Private m_ParentFolderType As TreeObjectItem.TreeObjectType
        Private m_ParentTreeObjectItem As TreeObjectItem
        ''' <summary>
        ''' Filled once by SetPermissions with one row per PermissionType, in enum order.
        ''' </summary>
        Private m_Permissions As New List(Of SecurityPermission)
        ''' <summary>
        ''' Working mask that the checkboxes edit. It differs from the row's stored mask until
        ''' ApplyUpdates copies it across, and that difference is what HasChanges reports.
        ''' </summary>
        Private m_PermissionFlags As ElvaVo.MELRADEXEnums.PermissionGrantedFlags = 0
        ''' <summary>
        ''' Set once in the constructor. Inherited items get a suffix on DisplayName, and
        ''' DeleteSecurityDefn returns at once for them.
        ''' </summary>
        Private m_IsInherited As Boolean = False
        Private m_GroupName As String
        ''' <summary>
        ''' While True, ApplyUpdates adds the row to the context instead of attaching it. It is
        ''' reset after the first successful save.
        ''' </summary>
        Private m_IsNewRecord As Boolean ' nothing saved in DB

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="SecRow">SecurityDefn entity record</param>
        ''' <param name="ParentTreeObjectItem">The tree item that is being displayed</param>
        ''' <param name="IsNewRecord">is this a new record</param>
        Public Sub New(ByRef SecRow As SecurityDefn,
                       ParentTreeObjectItem As TreeObjectItem,
                       IsNewRecord As Boolean)
            ' Token from the trace enter call, handed back to the exit call in Finally.
            Dim FTN As Integer
            Try
                FTN = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))

                m_SecurityRow = SecRow
                ' Dumps the incoming row to the log, but only while logging is active.
                If (SPICommonSource.cSPI.cMELRADEXLog.LogIsActive) Then SPICommonSource.cSPI.cMELRADEXLog.InsertMsg(m_SecurityRow.ToString, True, True)

                m_IsNewRecord = IsNewRecord

                ' The working mask starts equal to the stored one, so HasChanges is False for a
                ' freshly built item.
                m_PermissionFlags = CType(m_SecurityRow.Permissions, ElvaVo.MELRADEXEnums.PermissionGrantedFlags)
                '
                ' get group name 
                m_ParentTreeObjectItem = ParentTreeObjectItem
                m_ParentFolderType = ParentTreeObjectItem.FolderType
                m_GroupName = SecRow.GroupName
                ' A row with no relation id and no schedule id under a non-zero folder type counts
                ' as inherited. For example, RelationId 0 and ScheduleId 0 under a Job folder give
                ' True, while RelationId 7 gives False.
                m_IsInherited = (SecRow.RelationId = 0 AndAlso
                                 SecRow.ScheduleId = 0 AndAlso
                                 ParentTreeObjectItem.FolderType <> 0)

                ' Must run after the mask and folder type are set, because each permission row
                ' reads both when it is created.
                SetPermissions()

            Catch ex As Exception
                ' Errors are attached and rethrown, so a caller never receives a half-built item.
                SPICommonSource.SPI_AssertErrAttach(ex, "", "")
                Throw
            Finally
                SPICommonSource.cSPI.MELRADEXExit(FTN)
            End Try
        End Sub

        '
        ' properties

        Public ReadOnly Property DisplayName As String
            Get
                ' Looked up lazily on first read and cached. If the lookup yields an empty string,
                ' it is repeated on the next read.
                If (String.IsNullOrEmpty(m_DisplayName)) Then
                    '
                    ' get display name
                    m_DisplayName = SyncObjSecurityLib.SyncObjSecurity.GroupNameDisplayFromSID(m_SecurityRow.GroupName)
                    ' Inherited items get message text 6040 appended. Because the result is
                    ' cached, the text is added only once.
                    If (IsInherited) Then m_DisplayName &= SPICommonSource.SPI_Msg(6040)
                End If
                Return m_DisplayName
            End Get
        End Property

        Public ReadOnly Property SecurityId As Integer
            Get
                ' The same key value is used again in the delete statement.
                Return m_SecurityRow.SecurityId
            End Get
        End Property

        Public ReadOnly Property Permissions As List(Of SecurityPermission)
            Get
                ' Returns the same list instance every time, so bound views see rows that are
                ' updated in place.
                Return m_Permissions
            End Get
        End Property

        Public ReadOnly Property IsInherited As Boolean
            Get
                Return m_IsInherited
            End Get
        End Property

        Public ReadOnly Property GroupName As String
            Get
                Return m_GroupName
            End Get
        End Property

        Public ReadOnly Property HasChanges As Boolean
            Get
                ' True while the working mask differs from the stored mask. After a successful
                ' ApplyUpdates both are equal, so this is False again.
                Return (m_PermissionFlags <> m_SecurityRow.Permissions)
            End Get
        End Property
        '
        ' public methods

        Public Sub UpdatePermissions(ChangedPermission As SecurityPermission.PermissionType,
                                     AllowChanged As Boolean,
                                     WasSet As Boolean)
            ' Called by a permission row when its Allow box (AllowChanged True) or its Deny box
            ' (AllowChanged False) changes; WasSet is the box's new value. Each case builds a set
            ' of bits to turn on and a set to turn off, so that related boxes follow. For example,
            ' allowing Full Control also allows the lesser rights and clears their deny bits.
            Try
                Dim AllowToCheck As MELRADEXEnums.PermissionGrantedFlags = 0
                Dim AllowToUncheck As MELRADEXEnums.PermissionGrantedFlags = 0

                ' Each row type owns an allow bit and a deny bit, as read back in UpdateValues.
                ' FullControl uses FullControl/ExecutePermissions, Modify uses
                ' EditPermissions/DeletePermissions, Read uses ReadPermissions/ViewPermissions,
                ' ReadAndExecute uses ExecPermissions/RunSchedPermissions, StopJob uses
                ' SetAlertPermissions/StopAllAlertsPerms, and ViewStatus uses
                ' AcceptAllAlertsPerms/ViewAlertsPermissions.
                Select Case ChangedPermission
                    Case SecurityPermission.PermissionType.FullControl
                        If AllowChanged Then
                            If WasSet Then
                                ' Allowing Full Control sets every row's allow bit plus the raw
                                ' values 4096 and 16384 cast to the flag type. The next statement
                                ' clears every row's deny bit, so all six rows show Allow.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.EditPermissions Or
                                    PermissionGrantedFlags.ReadPermissions Or
                                    PermissionGrantedFlags.ExecPermissions Or
                                    PermissionGrantedFlags.FullControl Or
                                    CType(4096, PermissionGrantedFlags) Or
                                    CType(16384, PermissionGrantedFlags) Or
                                    PermissionGrantedFlags.AcceptAllAlertsPerms Or
                                    PermissionGrantedFlags.SetAlertPermissions

                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ExecutePermissions Or
                                    PermissionGrantedFlags.DeletePermissions Or
                                    PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.ViewPermissions Or
                                    PermissionGrantedFlags.ViewAlertsPermissions Or
                                    PermissionGrantedFlags.StopAllAlertsPerms
                            Else
                                ' Unchecking Full Control clears only its own bit; the lesser
                                ' allows stay set.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl
                            End If
                        Else ' deny
                            If WasSet Then
                                ' Denying Full Control clears every allow bit, including the raw
                                ' 4096 and 16384. The next statement sets every deny bit plus the
                                ' raw values 8192 and 32768.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.EditPermissions Or
                                    PermissionGrantedFlags.ExecPermissions Or
                                    PermissionGrantedFlags.ReadPermissions Or
                                    PermissionGrantedFlags.FullControl Or
                                    CType(4096, PermissionGrantedFlags) Or
                                    CType(16384, PermissionGrantedFlags) Or
                                    PermissionGrantedFlags.AcceptAllAlertsPerms Or
                                    PermissionGrantedFlags.SetAlertPermissions

                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.ExecutePermissions Or
                                    PermissionGrantedFlags.DeletePermissions Or
                                    PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.ViewPermissions Or
                                    CType(8192, PermissionGrantedFlags) Or
                                    CType(32768, PermissionGrantedFlags) Or
                                    PermissionGrantedFlags.ViewAlertsPermissions Or
                                    PermissionGrantedFlags.StopAllAlertsPerms
                            Else
                                ' Clearing the Full Control deny also removes the Modify, Read and
                                ' Read and Execute denies. The Stop and View Status denies stay.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ExecutePermissions Or
                                    PermissionGrantedFlags.DeletePermissions Or
                                    PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.ViewPermissions
                            End If
                        End If
                    Case SecurityPermission.PermissionType.Modify
                        If AllowChanged Then
                            If WasSet Then
                                ' Allowing Modify also allows Read and Read and Execute. It clears
                                ' the deny bits of those three rows and of Full Control.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.ReadPermissions Or
                                    PermissionGrantedFlags.ExecPermissions Or
                                    PermissionGrantedFlags.EditPermissions

                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ExecutePermissions Or
                                    PermissionGrantedFlags.DeletePermissions Or
                                    PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.ViewPermissions
                            Else
                                ' Unchecking Modify also drops Full Control, which includes
                                ' Modify.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.EditPermissions
                            End If
                        Else ' deny
                            If WasSet Then
                                ' Denying Modify also denies Full Control and drops both of their
                                ' allow bits.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.DeletePermissions Or
                                    PermissionGrantedFlags.ExecutePermissions

                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.EditPermissions
                            Else
                                ' Clearing the Modify deny also clears the Read deny. For any
                                ' folder type other than Job, it clears the Read and Execute deny
                                ' too.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ViewPermissions Or
                                    PermissionGrantedFlags.DeletePermissions
                                If Me.m_ParentFolderType <> TreeObjectItem.TreeObjectType.Job Then
                                    AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.RunSchedPermissions
                                End If
                            End If
                        End If
                    Case SecurityPermission.PermissionType.Read
                        If AllowChanged Then
                            If WasSet Then
                                ' Allowing Read clears only the Read deny.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.ReadPermissions

                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ViewPermissions
                            Else
                                ' Unchecking Read drops Full Control and Modify with it. Outside
                                ' Job folders it also drops Read and Execute.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.EditPermissions Or
                                    PermissionGrantedFlags.ReadPermissions
                                If Me.m_ParentFolderType <> TreeObjectItem.TreeObjectType.Job Then
                                    AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ExecPermissions
                                End If
                            End If
                        Else ' deny
                            If WasSet Then
                                ' Denying Read also denies Read and Execute, Modify and Full
                                ' Control. In a Job folder ExecPermissions stays set, so the Read
                                ' and Execute row still shows Allow, because UpdateValues tests
                                ' the allow bit first.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.ViewPermissions Or
                                    PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.DeletePermissions Or
                                    PermissionGrantedFlags.ExecutePermissions

                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.EditPermissions Or
                                    PermissionGrantedFlags.ReadPermissions
                                If Me.m_ParentFolderType <> TreeObjectItem.TreeObjectType.Job Then
                                    AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ExecPermissions
                                End If
                            Else
                                ' Clearing the Read deny touches nothing else.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ViewPermissions
                            End If
                        End If
                    Case SecurityPermission.PermissionType.ReadAndExecute
                        If AllowChanged Then
                            If WasSet Then
                                ' Allowing Read and Execute also allows Read and View Status, and
                                ' clears the deny bits of all three.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.ReadPermissions Or
                                    PermissionGrantedFlags.ExecPermissions Or
                                    PermissionGrantedFlags.AcceptAllAlertsPerms

                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ViewPermissions Or
                                    PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.ViewAlertsPermissions
                            Else
                                ' Unchecking Read and Execute drops Full Control and Modify as
                                ' well.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.EditPermissions Or
                                    PermissionGrantedFlags.ExecPermissions
                            End If
                        Else ' deny
                            If WasSet Then
                                ' Denying Read and Execute also denies Modify and Full Control,
                                ' and clears their allow bits.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.DeletePermissions Or
                                    PermissionGrantedFlags.ExecutePermissions

                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.EditPermissions Or
                                    PermissionGrantedFlags.ExecPermissions
                            Else
                                ' Clearing the Read and Execute deny also clears the Read deny.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.RunSchedPermissions Or
                                    PermissionGrantedFlags.ViewPermissions
                            End If
                        End If
                    Case SecurityPermission.PermissionType.StopJob
                        If AllowChanged Then
                            If WasSet Then
                                ' Allowing Stop also allows View Status and clears both of their
                                ' deny bits.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.SetAlertPermissions Or
                                    PermissionGrantedFlags.AcceptAllAlertsPerms
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.StopAllAlertsPerms Or
                                    PermissionGrantedFlags.ViewAlertsPermissions
                            Else
                                ' Unchecking Stop also drops Full Control.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.SetAlertPermissions
                            End If
                        Else ' deny
                            If WasSet Then
                                ' Denying Stop clears its own allow bit and Full Control's, but
                                ' sets only its own deny bit.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.StopAllAlertsPerms
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.SetAlertPermissions
                            Else
                                ' Clearing the Stop deny touches only that bit.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.StopAllAlertsPerms
                            End If
                        End If
                    Case SecurityPermission.PermissionType.ViewStatus
                        If AllowChanged Then
                            If WasSet Then
                                ' Allowing View Status clears only its own deny bit.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.AcceptAllAlertsPerms
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ViewAlertsPermissions
                            Else
                                ' Unchecking View Status also drops Full Control, Stop and Read
                                ' and Execute.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.AcceptAllAlertsPerms Or
                                    PermissionGrantedFlags.SetAlertPermissions Or
                                    PermissionGrantedFlags.ExecPermissions
                            End If
                        Else ' deny
                            If WasSet Then
                                ' Denying View Status clears the same four allow bits that
                                ' unchecking it does.
                                AllowToCheck = AllowToCheck Or PermissionGrantedFlags.ViewAlertsPermissions
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.FullControl Or
                                    PermissionGrantedFlags.AcceptAllAlertsPerms Or
                                    PermissionGrantedFlags.SetAlertPermissions Or
                                    PermissionGrantedFlags.ExecPermissions
                            Else
                                ' Clearing the View Status deny touches only that bit.
                                AllowToUncheck = AllowToUncheck Or PermissionGrantedFlags.ViewAlertsPermissions
                            End If
                        End If
                End Select

                ' update mask
                m_PermissionFlags = (m_PermissionFlags Or AllowToCheck) And (Not AllowToUncheck)

                ' update display or signal a refresh
                For Each item In Permissions
                    ' The new mask is (old Or set) And Not clear, so a bit in both lists ends up
                    ' cleared. Every row is then refreshed, including the one that made this call,
                    ' and each row's UpdateValues stops its setters from calling back here. Worked
                    ' example: with mask 0, allowing Read gives (0 Or Read) And Not View = Read,
                    ' so only the Read row shows Allow.
                    item.UpdateValues(m_PermissionFlags)
                Next

                ' Only HasChanges is announced, and the sender is the tree item rather than this
                ' object.
                RaiseEvent PropertyChanged(m_ParentTreeObjectItem, New PropertyChangedEventArgs(NameOf(HasChanges)))

            Catch ex As Exception
                ' Errors are reported here and not rethrown to the setter that called.
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Creates the six rows in enum order, each given this item, the folder type and the
        ''' current mask. It appends without clearing the list, so it runs only once, from the
        ''' constructor.
        ''' </summary>
        Private Sub SetPermissions()
            Try
                Dim Permission As SecurityPermission

                Permission = New SecurityPermission(Me, m_ParentFolderType,
                                                    SecurityPermission.PermissionType.FullControl,
                                                    m_PermissionFlags)
                m_Permissions.Add(Permission)

                Permission = New SecurityPermission(Me, m_ParentFolderType,
                                                    SecurityPermission.PermissionType.Modify,
                                                    m_PermissionFlags)
                m_Permissions.Add(Permission)

                Permission = New SecurityPermission(Me, m_ParentFolderType,
                                                    SecurityPermission.PermissionType.Read,
                                                    m_PermissionFlags)
                m_Permissions.Add(Permission)

                Permission = New SecurityPermission(Me, m_ParentFolderType,
                                                    SecurityPermission.PermissionType.ReadAndExecute,
                                                    m_PermissionFlags)
                m_Permissions.Add(Permission)

                Permission = New SecurityPermission(Me, m_ParentFolderType,
                                                    SecurityPermission.PermissionType.StopJob,
                                                    m_PermissionFlags)
                m_Permissions.Add(Permission)

                Permission = New SecurityPermission(Me, m_ParentFolderType,
                                                    SecurityPermission.PermissionType.ViewStatus,
                                                    m_PermissionFlags)
                m_Permissions.Add(Permission)

            Catch ex As Exception
                ' A failure partway through leaves fewer than six rows in the list.
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Removes this definition from the database straight away with a direct SQL statement
        ''' rather than through the change tracker. Inherited items return before any tracing or
        ''' database work.
        ''' </summary>
        Public Sub DeleteSecurityDefn()
            ' cancel add

            If (IsInherited) Then Exit Sub

            Dim FTN As Integer
            Try
                FTN = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))

                ' A fresh context for each call, disposed by Using. The statement matches on all
                ' four key columns of the row.
                Using dbcontext = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)

                    Globals.cSyncDBAccess.ExecuteSqlCommand(dbcontext, "Delete SecurityDefns Where DesktopFolderId=@P0 and ScheduleId=@P1 and RelationId=@P2 and SecurityId=@P3 ",
                                                            m_SecurityRow.DesktopFolderId,
                                                            m_SecurityRow.ScheduleId,
                                                            m_SecurityRow.RelationId,
                                                            m_SecurityRow.SecurityId)
                End Using
            Catch ex As Exception
                ' Failures are reported but not rethrown, so the caller cannot tell whether the
                ' row was removed.
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                SPICommonSource.cSPI.MELRADEXExit(FTN)
            End Try
        End Sub

        ''' <summary>
        ''' Writes the working mask, and for new items the whole row, in a single save.
        ''' </summary>
        Public Sub ApplyUpdates()
            Dim FTN As Integer
            ' The stored mask is captured before any change, so the catch block can restore it.
            Dim OldPermissions = m_SecurityRow.Permissions
            Try
                FTN = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))

                Using dbcontext = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)

                    Dim NeedUpdate As Boolean = False
                    ' New rows are added to the context, which then tracks them as inserts.
                    If (m_IsNewRecord) Then
                        dbcontext.SecurityDefns.Add(m_SecurityRow)
                        NeedUpdate = True
                    End If

                    ' Copying the mask here makes HasChanges False from this point on, so
                    ' NeedUpdate is what carries the change to the save test below.
                    If (m_SecurityRow.Permissions <> m_PermissionFlags) Then
                        m_SecurityRow.Permissions = m_PermissionFlags
                        NeedUpdate = True
                    End If

                    ' Nothing is written for an existing row whose mask is unchanged.
                    If (HasChanges OrElse NeedUpdate) Then

                        If (Not m_IsNewRecord) Then
                            ' Existing rows are attached and marked Modified as a whole, so every
                            ' column is written, not only Permissions.
                            dbcontext.SecurityDefns.Attach(m_SecurityRow)
                            dbcontext.Entry(m_SecurityRow).State = EntityState.Modified
                        End If

                        ' Before each save, the SID is passed through EncryptSID together with the
                        ' row.
                        m_SecurityRow.SID = Globals.cObjSecurity.EncryptSID(m_SecurityRow.SID, m_SecurityRow)

                        ' Audit columns are stamped only when a save is about to happen, with the
                        ' date in UTC.
                        m_SecurityRow.AlterDate = Date.UtcNow
                        m_SecurityRow.AlterUser = SPIStdBaseWLib.SPIBaseW.UserAndMachineNames

                        Globals.cSyncDBAccess.SaveChanges(dbcontext)

                        ' Later calls then take the attach path instead of adding the row again.
                        ' If SaveChanges throws, this flag stays True.
                        m_IsNewRecord = False

                    End If
                End Using
            Catch ex As Exception
                ' Put the stored mask back, so HasChanges stays True and a later call saves again.
                m_SecurityRow.Permissions = OldPermissions
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                SPICommonSource.cSPI.MELRADEXExit(FTN)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a new, unsaved item for the same group and mask under the same tree item, scoped
        ''' to its job or schedule. It returns Nothing if any step throws.
        ''' </summary>
        Public Function Clone() As SecurityItem
            Dim SI As SecurityItem = Nothing

            Try
                Dim JobId As Integer = 0
                Dim ScheduleId As Integer = 0

                ' A Job parent gives a relation id and a Schedule parent gives a schedule id. Any
                ' other folder type leaves both at 0, so the new item counts as inherited when
                ' that folder type is non-zero. DirectCast throws if the tree item is not the
                ' matching subclass, which ends in the catch and a Nothing result.
                If (m_ParentTreeObjectItem.FolderType = TreeObjectItem.TreeObjectType.Job) Then
                    JobId = DirectCast(m_ParentTreeObjectItem, DesktopJobItem).JobId
                ElseIf (m_ParentTreeObjectItem.FolderType = TreeObjectItem.TreeObjectType.Schedule) Then
                    ScheduleId = DirectCast(m_ParentTreeObjectItem, DesktopScheduleItem).ScheduleId
                End If

                ' Copies the row object; its keys and audit fields are overwritten below.
                Dim SecDefn As SecurityDefn = m_SecurityRow.Clone

                ' The next free id comes from the tree item's parent desktop folder.
                SecDefn.SecurityId = m_ParentTreeObjectItem.ParentDesktopFolder.GetNextSecurityId
                SecDefn.DesktopFolderId = 0 ' this is not a desktop folder item
                SecDefn.RelationId = JobId
                SecDefn.ScheduleId = ScheduleId
                SecDefn.AlterDate = Date.UtcNow
                SecDefn.AlterUser = SPIStdBaseWLib.SPIBaseW.UserAndMachineNames

                ' For jobs, the four alert-related bits are cleared from the copied mask. A Job
                ' copy therefore carries neither the allow nor the deny bit of the Stop and View
                ' Status rows.
                If (JobId <> 0) Then
                    ' ASSUMES PERMISSION MASK
                    SecDefn.Permissions = SecDefn.Permissions And (Not CInt(PermissionGrantedFlags.AcceptAllAlertsPerms Or
                                                                           PermissionGrantedFlags.SetAlertPermissions Or
                                                                           PermissionGrantedFlags.ViewAlertsPermissions Or
                                                                           PermissionGrantedFlags.StopAllAlertsPerms))
                End If

                SecDefn.SID = Globals.cObjSecurity.EncryptSID(SecDefn.SID, SecDefn)

                ' Passed as a new record, so ApplyUpdates will insert it. Its working mask equals
                ' its stored mask, so HasChanges starts False.
                SI = New SecurityItem(SecDefn, m_ParentTreeObjectItem, True)

            Catch ex As Exception
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try

            Return SI
        End Function

        ''' <summary>
        ''' A property changed - raise event 
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    End Class

    ''' <summary>
    ''' One Allow/Deny checkbox pair for the grid. Both boxes mirror one allow bit and one deny bit
    ''' of the owning item's mask.
    ''' </summary>
    Public Class SecurityPermission
        Implements INotifyPropertyChanged

        Private m_ParentSecurityItem As SecurityItem
        Private m_ParentFolderType As TreeObjectItem.TreeObjectType

        Private m_Allow As Boolean = False
        Private m_Deny As Boolean = False
        ''' <summary>
        ''' True only while UpdateValues runs, so the setters it triggers change the display without
        ''' calling back into UpdatePermissions.
        ''' </summary>
        Private m_SkipParentUpdate As Boolean = False

        ''' <summary>
        ''' These values fix the order in which SetPermissions creates the rows.
        ''' </summary>
        Public Enum PermissionType
            FullControl = 0
            Modify = 1
            Read = 2
            ReadAndExecute = 3
            StopJob = 4
            ViewStatus = 5
        End Enum

        Public Sub New(ParentSecurityItem As SecurityItem,
                       ParentFolderType As TreeObjectItem.TreeObjectType,
                       PermissionType As PermissionType,
                       PermissionFlags As ElvaVo.MELRADEXEnums.PermissionGrantedFlags)
            m_ParentSecurityItem = ParentSecurityItem
            m_ParentFolderType = ParentFolderType
            Me.SecurityPermissionType = PermissionType
            ' Sets the boxes from the mask while the skip flag is up, so building a row never
            ' calls the parent.
            UpdateValues(PermissionFlags)
        End Sub

        Public Property SecurityPermissionType As PermissionType

        ''' <summary>
        ''' Labels depend on whether the folder is a Job. Outside jobs, ViewStatus uses message text
        ''' 3106.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                Dim Name As String = ""

                ' A value outside the enum falls through to an empty name.
                Select Case SecurityPermissionType
                    Case PermissionType.FullControl
                        Name = "Full Control"

                    Case PermissionType.Modify
                        Name = "Modify Job Definition"

                    Case PermissionType.Read
                        Name = "Read Job Definition"

                    Case PermissionType.ReadAndExecute
                        If m_ParentFolderType <> TreeObjectItem.TreeObjectType.Job Then
                            Name = "Start Job"
                        Else
                            Name = "Start Standalone Job"
                        End If
                    Case PermissionType.StopJob
                        If m_ParentFolderType <> TreeObjectItem.TreeObjectType.Job Then
                            Name = "Stop Job and Process Alerts"
                        Else
                            Name = "Stop Standalone Job"
                        End If
                    Case PermissionType.ViewStatus
                        If m_ParentFolderType <> TreeObjectItem.TreeObjectType.Job Then
                            Name = SPICommonSource.SPI_Msg(3106)
                        Else
                            Name = "View Standalone Job Status"
                        End If
                End Select

                Return Name
            End Get
        End Property

        Public ReadOnly Property IsInherited As Boolean
            Get
                ' Delegates to the owning item, which fixes this value at construction.
                Return m_ParentSecurityItem.IsInherited
            End Get
        End Property

        Public Property Allow As Boolean
            Get
                Return m_Allow
            End Get
            Set
                ' The parent is called only on a real change. This also keeps UpdateValues quiet
                ' when it writes back a value the box already holds.
                If (m_Allow <> Value) Then
                    m_Allow = Value
                    OnPropertyChanged(NameOf(Allow))
                    ' Outside UpdateValues, a user change goes to the parent with AllowChanged
                    ' True and the new value as WasSet.
                    If (Not m_SkipParentUpdate) Then
                        ' to parent
                        m_ParentSecurityItem.UpdatePermissions(SecurityPermissionType, True, Value)
                    End If
                End If
            End Set
        End Property

        Public Property Deny As Boolean
            Get
                Return m_Deny
            End Get
            Set
                If (Value <> m_Deny) Then
                    m_Deny = Value
                    OnPropertyChanged(NameOf(Deny))
                    ' Same as Allow, but the parent is called with AllowChanged False.
                    If (Not m_SkipParentUpdate) Then
                        ' to parent
                        m_ParentSecurityItem.UpdatePermissions(SecurityPermissionType, False, Value)
                    End If
                End If
            End Set
        End Property

        Public Sub UpdateValues(PermissionFlags As ElvaVo.MELRADEXEnums.PermissionGrantedFlags)
            Try
                ' Raised first and cleared in Finally, so even after a failure the row calls its
                ' parent again on later user changes.
                m_SkipParentUpdate = True

                ' The allow bit wins when both bits are set, and with neither bit set both boxes
                ' clear. For example, a Read row whose mask has both ReadPermissions and
                ' ViewPermissions shows Allow only.
                Select Case SecurityPermissionType
                    Case PermissionType.FullControl
                        ' FULL CONTROL

                        If ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.FullControl) <> 0) Then
                            Allow = True
                            Deny = False
                        ElseIf ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.ExecutePermissions) <> 0) Then
                            Deny = True
                            Allow = False
                        Else
                            Allow = False
                            Deny = False
                        End If

                    Case PermissionType.Modify
                        ' MODIFY JOB DEFINITION

                        If ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.EditPermissions) <> 0) Then
                            Allow = True
                            Deny = False
                        ElseIf ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.DeletePermissions) <> 0) Then
                            Deny = True
                            Allow = False
                        Else
                            Allow = False
                            Deny = False
                        End If

                    Case PermissionType.Read
                        ' READ JOB DEFINITION

                        If ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.ReadPermissions) <> 0) Then
                            Allow = True
                            Deny = False
                        ElseIf ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.ViewPermissions) <> 0) Then
                            Deny = True
                            Allow = False
                        Else
                            Allow = False
                            Deny = False
                        End If

                    Case PermissionType.ReadAndExecute
                        ' READ AND EXECUTE

                        If ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.ExecPermissions) <> 0) Then
                            Allow = True
                            Deny = False
                        ElseIf ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.RunSchedPermissions) <> 0) Then
                            Deny = True
                            Allow = False
                        Else
                            Allow = False
                            Deny = False
                        End If

                    Case PermissionType.StopJob
                        ' STOP JOB AND PROCESS ALERTS
                        If ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.SetAlertPermissions) <> 0) Then
                            Allow = True
                            Deny = False
                        ElseIf ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.StopAllAlertsPerms) <> 0) Then
                            Deny = True
                            Allow = False
                        Else
                            Allow = False
                            Deny = False
                        End If

                    Case PermissionType.ViewStatus
                        ' VIEW STATUS
                        If ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.AcceptAllAlertsPerms) <> 0) Then
                            Allow = True
                            Deny = False
                        ElseIf ((PermissionFlags And ElvaVo.MELRADEXEnums.PermissionGrantedFlags.ViewAlertsPermissions) <> 0) Then
                            Deny = True
                            Allow = False
                        Else
                            Allow = False
                            Deny = False
                        End If
                End Select

            Catch ex As Exception
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                m_SkipParentUpdate = False
            End Try

        End Sub

        Private Sub OnPropertyChanged(propname As String)
            ' Uses this row as the sender, unlike the owning item's event, which sends its tree
            ' item.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class

End Namespace
