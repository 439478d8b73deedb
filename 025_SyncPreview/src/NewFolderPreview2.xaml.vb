' Filters the sync preview query using the ribbon's display checkboxes, and handles the window's
' routed commands for running, cancelling, filtering and overriding preview items.
' AddPreviewFilter turns the checked display options into a list of file action values and narrows
' an IQueryable of Preview rows with them. Each Executed handler wraps its work in a traced
' enter/exit pair and reports any exception through the themes helper. Inside that pair it either
' sets the help topic or passes an override method and two flags to ProcessOverrideRequest. The
' CanExecute handlers gate these commands on PreviewIsReady, the global cancelling flag, the busy
' indicator, or whether the grid or the tree has a selection.
Imports SyncSQLDBLib

Namespace SyncPreview
Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow

#Region "Private Variables and Constants"

#End Region

#Region "Controls"

#End Region


#Region "Filter Preview"

    ''' <summary>
    ''' Adds filters based on the display options, to raw entity framework query for the Preview table.
    ''' </summary>
    Private Function AddPreviewFilter(ByVal RawQuery As IQueryable(Of Preview)) As IQueryable(Of Preview)
        ' Starts from the caller's query, so when no display option is checked the same query
        ' comes back with no Where added and every row stays.
        Dim Query As IQueryable(Of Preview) = RawQuery

        ' Records the folder checkbox as a side effect; the query built below does not use this
        ' value.
        m_DisplayFolders = chkDisplayFolders.IsChecked

        ' Get list of file action numbers (from display options) to display according to display display options.
        Dim ActionsList As New List(Of Integer)
        ' Adds list only the Create action value here; the IncludeAdds clause below keeps further
        ' rows by date and action value.
        If chkDisplayAdds.IsChecked Then
            ActionsList.Add(ZendaTec.FileTaskRequest.ActionRequests.Create)
        End If
        If chkDisplayReplaces.IsChecked Then
            ' Replaces are listed by the literal value 40 rather than an enum member; rows of
            ' action 1 with a destination date are also caught by the IncludeReplace clause below.
            ActionsList.Add(40)
        End If
        ' Both the plain and the archive delete actions are shown by this one checkbox.
        If chkDisplayDeletes.IsChecked Then
            ActionsList.Add(ZendaTec.FileTaskRequest.ActionRequests.Delete)
            ActionsList.Add(ZendaTec.FileTaskRequest.ActionRequests.ArchiveDelete)
        End If
        ' Alters put three values in the list: Alter, ArchiveAlter and the literal 5.
        If chkDisplayAlters.IsChecked Then
            ActionsList.Add(ZendaTec.FileTaskRequest.ActionRequests.Alter)
            ActionsList.Add(ZendaTec.FileTaskRequest.ActionRequests.ArchiveAlter)
            ActionsList.Add(5)
        End If
        ' Even when only this box is checked, rows whose action differs from their original action
        ' still pass the filter below.
        If chkDisplayNoAction.IsChecked Then
            ActionsList.Add(ZendaTec.FileTaskRequest.ActionRequests.None)
        End If

        ' If We need a filtered query.
        If ActionsList.Count > 0 Then
            ' Checkbox values are copied into locals so the query captures plain values rather
            ' than the controls.
            Dim IncludeSource As Boolean? = chkDisplaySource.IsChecked
            ' These are nullable because IsChecked is a Boolean?, and they are read again here for
            ' the extra date clauses.
            Dim IncludeReplace As Boolean? = chkDisplayReplaces.IsChecked
            Dim IncludeAdds As Boolean? = chkDisplayAdds.IsChecked
            ' Read once into a local so the query captures a plain value, like the checkbox
            ' locals.
            Dim DateZero As Date = LandaRia.MELRADEXBase.DBDateZero

            ' A row passes if any clause holds. For example, with only Replaces checked the list
            ' is {40}: a row with FileAction 1, OrigFileAction 1 and a real DestModDate fails the
            ' first two clauses but passes the last. The same row with DestModDate equal to
            ' DateZero is dropped unless Adds is also checked. A row whose FileAction differs from
            ' OrigFileAction passes whatever boxes are checked.
            Query = From r In Query
                    Where ActionsList.Contains(CInt(r.FileAction)) OrElse r.FileAction <> r.OrigFileAction OrElse
                            (IncludeSource AndAlso r.SourceRootId <> Guid.Empty AndAlso CInt(r.FileAction) <> 0) OrElse
                            (IncludeAdds AndAlso r.DestModDate = DateZero AndAlso (CInt(r.FileAction) = 1 OrElse CInt(r.FileAction) = 6)) OrElse
                            (IncludeReplace AndAlso r.DestModDate <> DateZero AndAlso CInt(r.FileAction) = 1)
                    Select r
        End If

        ' The query is still deferred and runs only when the caller enumerates it.
        Return Query
    End Function

#End Region


#Region "Run Now/Cancel Job Command Handlers"

    ''' <summary>
    ''' Run Now stays disabled until the preview is ready, and also while a cancel is in progress
    ''' according to the shared global flag.
    ''' </summary>
    Private Sub RunJobNowCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Me.PreviewIsReady AndAlso Not GlobalsPreview.g_CancellingPreview
    End Sub

    ''' <summary>
    ''' Cancel is enabled except while a cancel is already under way, so a second cancel cannot be
    ''' issued on top of the first.
    ''' </summary>
    Private Sub CancelJobCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Not GlobalsPreview.g_CancellingPreview
    End Sub
#End Region

#Region "OVERRIDE"
    ''' <summary>
    ''' Only sets the help topic; the Copy, Move, Skip, Delete and Undo commands carry out the
    ''' overrides.
    ''' </summary>
    Private Sub OverrideCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' If the enter call throws, this stays 0, and that 0 is what the Finally passes to the
        ' exit call.
        Dim nSPIEnterExitId As Integer
        Try
            ' Opens a trace scope named after the handler; the Finally below closes it with the
            ' returned id whether or not the body fails.
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.OverrideCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)


            '
            'Show override menu just for help topic.
            '
            m_HelpTopicId = "84"


        Catch ex As Exception
            ' Errors are reported and swallowed, so the command never throws back into WPF command
            ' routing.
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub
    ''' <summary>
    ''' The same selection gate is repeated in each override CanExecute handler below.
    ''' </summary>
    Private Sub OverrideCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)

        '
        ' Override button can be enabled only when the preview is ready and when there is some selection 
        ' in the tree or in the filelist
        '
        e.CanExecute = False
        ' Before the preview is ready the command stays disabled whatever is selected.
        If PreviewIsReady Then

            ' A "grid" string parameter checks the file grid's selection; any other parameter,
            ' including none, checks the tree's selection instead.
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is String AndAlso CStr(e.Parameter) = "grid" Then
                ' A SelectedItems of Nothing counts as no selection, so the command stays
                ' disabled.
                e.CanExecute = (FileGrid.SelectedItems IsNot Nothing) AndAlso (FileGrid.SelectedItems.Count <> 0)
            Else
                e.CanExecute = (NodesTree.SelectedItems IsNot Nothing) AndAlso (NodesTree.SelectedItems.Count <> 0)

            End If
        End If

    End Sub
#End Region

#Region "FILTER Items/Paths"
    Private Sub FilterItemsCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.FilterItemsCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' With the drop-down open the filter help topic is set; once it is closed the changed
            ' flag is reset to False instead.
            If btnFilterItemsDropDown.IsOpen Then
                m_HelpTopicId = "83"
            Else
                m_FilterItemsChanged = False
            End If

        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try


    End Sub

    Private Sub FilterItemsCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        ' While the busy indicator reports work in progress, both filter commands stay disabled.
        If BusyIndicator IsNot Nothing Then
            ' Commands bindings are more fragile than you'd think. For some reason Elements with Names can become Nothing with Buggy xaml. 
            ' Check for null before using.
            e.CanExecute = Not BusyIndicator.IsBusy  ' Both items and folders.
        End If

    End Sub
#End Region

#Region "FILTER Paths"
    Private Sub FilterPathsCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.FilterPathsCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' Unlike the items filter, closing this drop-down resets no flag.
            If btnFilterPathsDropDown.IsOpen Then
                m_HelpTopicId = "83"
            End If

        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")


        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try


    End Sub

    Private Sub FilterPathsCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If BusyIndicator IsNot Nothing Then
            ' Commands bindings are more fragile than you'd think. For some reason Elements with Names can become Nothing with Buggy xaml. 
            ' Check for null before using.
            e.CanExecute = Not BusyIndicator.IsBusy  ' Both items and folders.
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The job log command is always available, even before the preview is ready or while busy.
    ''' </summary>
    Private Sub JobLogCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

#Region "OVERRIDE COPY"
    Private Sub OverrideCopyCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)


        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.OverrideCopyCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' KeepOpen on the override drop-down is cleared before the override runs; Copy is the
            ' only override handler here that does this.
            btnOverrideDropDown.KeepOpen = False
            ' Copy, Move and the Some commands pass False, True for the two flags, the All
            ' commands pass True, False, and Undo passes False, False.
            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Copy, False, True)

        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")


        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub
    Private Sub OverrideCopyCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)


        '
        ' Override button can be enabled only when the preview is ready and when there is some selection 
        ' in the tree or in the filelist
        '
        e.CanExecute = False
        ' Same gate as the main override button: a ready preview plus a selection in the grid or
        ' the tree, chosen by the parameter.
        If PreviewIsReady Then
            '
            'We need the source for copy
            '
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is String AndAlso CStr(e.Parameter) = "grid" Then
                e.CanExecute = (FileGrid.SelectedItems IsNot Nothing) AndAlso (FileGrid.SelectedItems.Count <> 0)
            Else
                e.CanExecute = (NodesTree.SelectedItems IsNot Nothing) AndAlso (NodesTree.SelectedItems.Count <> 0)
            End If
        End If

    End Sub

#End Region

#Region "OVERRIDE MOVE"
    Private Sub OverrideMoveCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.OverrideMoveCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' Move passes the same flag pair as Copy but leaves the drop-down's KeepOpen setting
            ' unchanged.
            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Move, False, True)

        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")


        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub

    Private Sub OverrideMoveCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)

        e.CanExecute = False
        ' Disabled until the preview is ready, then enabled only by a selection in the grid or the
        ' tree.
        If PreviewIsReady Then
            '
            'We need the source for Move
            '
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is String AndAlso CStr(e.Parameter) = "grid" Then
                e.CanExecute = (FileGrid.SelectedItems IsNot Nothing) AndAlso (FileGrid.SelectedItems.Count <> 0)
            Else
                e.CanExecute = (NodesTree.SelectedItems IsNot Nothing) AndAlso (NodesTree.SelectedItems.Count <> 0)
            End If
        End If

    End Sub

#End Region


#Region "OVERRIDE SKIP"
    Private Sub OverrideSkipAllCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)


        Dim nSPIEnterExitId As Integer
        Try
            ' The trace label is the button click name, not this handler's name, so trace output
            ' shows this handler under that label.
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.btnOverrideSkipAll_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' Skip All differs from Skip Some only in the flag pair it passes.
            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Skip, True, False)


        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")


        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub

    Private Sub OverrideSkipAllCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)


        e.CanExecute = False
        ' Skip All needs a selection just as Skip Some does; the All variant does not relax the
        ' gate.
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is String AndAlso CStr(e.Parameter) = "grid" Then
                e.CanExecute = (FileGrid.SelectedItems IsNot Nothing) AndAlso (FileGrid.SelectedItems.Count <> 0)
            Else
                e.CanExecute = (NodesTree.SelectedItems IsNot Nothing) AndAlso (NodesTree.SelectedItems.Count <> 0)
            End If
        End If


    End Sub


    Private Sub OverrideSkipSomeCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.OverrideSkipSomeCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' The Some variant of Skip passes False, True, matching Copy and Move.
            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Skip, False, True)

        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub

    Private Sub OverrideSkipSomeCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)

        e.CanExecute = False
        ' A "grid" parameter checks the grid's selection; anything else checks the tree's
        ' selection.
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is String AndAlso CStr(e.Parameter) = "grid" Then
                e.CanExecute = (FileGrid.SelectedItems IsNot Nothing) AndAlso (FileGrid.SelectedItems.Count <> 0)
            Else
                e.CanExecute = (NodesTree.SelectedItems IsNot Nothing) AndAlso (NodesTree.SelectedItems.Count <> 0)
            End If
        End If

    End Sub
#End Region

#Region "OVERRIDE DELETE"
    Private Sub OverrideDeleteAllCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)


        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.OverrideDeleteAllCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' Delete All passes True, False, mirroring Skip All.
            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Delete, True, False)


        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")


        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub
    Private Sub OverrideDeleteAllCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)


        e.CanExecute = False
        ' The same selection gate as the other override commands, so Delete All is also disabled
        ' with nothing selected.
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is String AndAlso CStr(e.Parameter) = "grid" Then
                e.CanExecute = (FileGrid.SelectedItems IsNot Nothing) AndAlso (FileGrid.SelectedItems.Count <> 0)
            Else
                e.CanExecute = (NodesTree.SelectedItems IsNot Nothing) AndAlso (NodesTree.SelectedItems.Count <> 0)
            End If
        End If

    End Sub


    Private Sub OverrideDeleteSomeCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.OverrideDeleteSomeCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' Delete Some passes False, True, mirroring Skip Some.
            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.Delete, False, True)


        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")


        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub
    Private Sub OverrideDeleteSomeCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)

        e.CanExecute = False
        ' Without a ready preview the command stays disabled even if rows are selected.
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is String AndAlso CStr(e.Parameter) = "grid" Then
                e.CanExecute = (FileGrid.SelectedItems IsNot Nothing) AndAlso (FileGrid.SelectedItems.Count <> 0)
            Else
                e.CanExecute = (NodesTree.SelectedItems IsNot Nothing) AndAlso (NodesTree.SelectedItems.Count <> 0)
            End If
        End If
    End Sub

#End Region

#Region "OVERRIDE UNDO"
    Private Sub OverrideUndoCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)


        Dim nSPIEnterExitId As Integer
        Try
            nSPIEnterExitId = SPICommonSource.cSPI.MELRADEXEnter("PreviewForm.OverrideUndoCommand_Executed", LandaRia.MELRADEXBase.EnterExitTraceLevels.Basic)

            ' Undo passes the UndoOverride method with both flags False, the only handler here to
            ' use that pair.
            ProcessOverrideRequest(GlobalsPreview.OverrideMethods.UndoOverride, False, False)


        Catch ex As Exception
            GlobalsPreview.g_WPFThemes.DebugNotify(ex, Me, "", "")


        Finally
            SPICommonSource.cSPI.MELRADEXExit(nSPIEnterExitId)

        End Try

    End Sub

#End Region

End Class
End Namespace
