Imports ElvaVo
Imports T = SyncDesktop.TreeObjectItem.TreeObjectType
Imports P = ElvaVo.MELRADEXEnums.PermissionGrantedFlags

' The ribbon's and the tree's commands are enabled by the control's SelectedItemCan... answers,
' which TreeItemRules gives from the selected object's type, rights and run state.
Public Class TreeItemRulesTests

    <Fact>
    Public Sub AnIdleObjectIsDeletedWithTheDeleteRightButNoSystemFolderOrJobPart()
        Assert.True(TreeItemRules.CanDelete(T.Job, P.User, False))
        Assert.True(TreeItemRules.CanDelete(T.Server, P.DeletePermissions, False))
        Assert.False(TreeItemRules.CanDelete(T.Job, P.User, True))
        Assert.False(TreeItemRules.CanDelete(T.Job, P.Read Or P.EditRun, False))
        Assert.False(TreeItemRules.CanDelete(T.SystemFolder, P.FullControl, False))
        Assert.False(TreeItemRules.CanDelete(T.RootPath, P.FullControl, False))
    End Sub

    <Fact>
    Public Sub JobsAndSchedulesRunWhileIdleAndOfTheEndpointObjectsOnlyASchedule()
        Assert.True(TreeItemRules.CanRun(T.Job, P.EditRun, False, False))
        Assert.True(TreeItemRules.CanRun(T.JobDefinitions, P.EditRun, False, False))
        Assert.False(TreeItemRules.CanRun(T.Job, P.EditRun, True, False))
        Assert.False(TreeItemRules.CanRun(T.Job, P.Read, False, False))
        Assert.False(TreeItemRules.CanRun(T.Server, P.FullControl, False, False))
        Assert.False(TreeItemRules.CanRun(T.Job, P.EditRun, False, True))
        Assert.True(TreeItemRules.CanRun(T.Schedule, P.EditRun, False, True))
    End Sub

    <Fact>
    Public Sub OnlyMainProductJobsArePreviewed()
        Assert.True(TreeItemRules.CanPreview(T.Job, P.EditRun, False, True))
        Assert.True(TreeItemRules.CanPreview(T.RuleWrapper, P.EditRun, False, True))
        Assert.False(TreeItemRules.CanPreview(T.Job, P.EditRun, False, False))
        Assert.False(TreeItemRules.CanPreview(T.Schedule, P.EditRun, False, True))
        Assert.False(TreeItemRules.CanPreview(T.Job, P.EditRun, True, True))
    End Sub

    <Fact>
    Public Sub CancelAndDetailStatusAreForARunInProgress()
        Assert.True(TreeItemRules.CanCancelOrDisplay(T.Job, True))
        Assert.True(TreeItemRules.CanCancelOrDisplay(T.LogReceiver, True))
        Assert.False(TreeItemRules.CanCancelOrDisplay(T.Job, False))
        Assert.False(TreeItemRules.CanCancelOrDisplay(T.Server, True))
        Assert.True(TreeItemRules.CanDisplayLog(T.Rule))
        Assert.False(TreeItemRules.CanDisplayLog(T.Root))
    End Sub

    <Fact>
    Public Sub MovesAreOfSqlSchedulesAndEndpointSchedulesAndJobsOffTheMainTab()
        Assert.False(TreeItemRules.CanMoveToNode(T.Schedule, P.EditRun, True, True, False))
        Assert.True(TreeItemRules.CanMoveToNode(T.Schedule, P.EditRun, False, True, False))
        Assert.False(TreeItemRules.CanMoveToNode(T.Job, P.EditRun, False, True, False))
        Assert.True(TreeItemRules.CanMoveToNode(T.JobDefinitions, P.EditRun, False, False, True))
        Assert.False(TreeItemRules.CanMoveToNode(T.Schedule, P.Read, False, True, False))
    End Sub

    <Fact>
    Public Sub SqlAndEndpointJobsAreMadeInASchedule()
        Assert.True(TreeItemRules.CanCreateJob(T.Root, P.EditRun, False, False))
        Assert.False(TreeItemRules.CanCreateJob(T.Root, P.EditRun, True, False))
        Assert.True(TreeItemRules.CanCreateJob(T.Schedule, P.EditRun, True, False))
        Assert.True(TreeItemRules.CanCreateJob(T.Schedule, P.EditRun, False, True))
        Assert.False(TreeItemRules.CanCreateJob(T.Root, P.Read, False, False))
    End Sub

    <Fact>
    Public Sub SchedulesJobsAndRulesAreCopiedAndPastedWhereObjectsMayBeAdded()
        Assert.True(TreeItemRules.CanCopy(T.Rule))
        Assert.False(TreeItemRules.CanCopy(T.Server))
        Assert.True(TreeItemRules.CanPaste(T.Root, P.AddObjects))
        Assert.False(TreeItemRules.CanPaste(T.Root, P.EditRun))
        Assert.False(TreeItemRules.CanPaste(T.Server, P.FullControl))
        Assert.True(TreeItemRules.IsRule(T.RuleWrapper))
        Assert.False(TreeItemRules.IsRule(T.Job))
    End Sub

End Class
