' Builds new sync objects from the folder tree's current selection and re-imports relations, then
' refreshes the desktop state. BuildObjectWithWPFWizard picks a parent folder from the selected
' tree node, the ribbon tab and fixed root folder ids, and builds an item for that parent. It
' shows the item in a modal WizardForm. Only after the user confirms does it apply the item's
' change to the folder set, check actions and send a change record. The whole creation runs while
' holding m_StatusUpdateLock. ImportRelations shows a modal import dialog and then reloads the
' server settings and the folder tree.
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls.GridView


Namespace SyncDesktop

Partial Public Class SureSyncUI
    Inherits UserControl
    Implements INotifyPropertyChanged


#Region "Class Variables"
    ''' <summary>
    ''' Tree of folders, schedules and jobs; its SelectedItem decides where new objects are placed.
    ''' </summary>
    Friend WithEvents treeObjects As Telerik.Windows.Controls.RadTreeView

#End Region 'Class Variables

#Region "Object Creation"

    Public Sub BuildObjectWithWPFWizard(ObjType As ElvaVo.MELRADEXEnums.PropertyPageTypes, Optional ByVal NewRuleNum As Integer = Int16.MaxValue, Optional ByVal IsRootFolder As Boolean = False, Optional ByVal IsSqlObject As Boolean = False, Optional ByVal IsEndpointObject As Boolean = False)
        Dim level As Integer
        Dim objectItem As TreeObjectItem = Nothing
        Try
            level = cSPI.MELRADEXEnter("SureSyncUI.BuildObjectWithWPFWizard", cSPI.EnterExitTraceLevels.FunctionSpew)
            ' The mutex is held for the whole build and released in Finally, so the early Exit Sub
            ' and Return paths below also release it.
            m_StatusUpdateLock.WaitOne()

            Select Case ObjType
                Case ElvaVo.MELRADEXEnums.PropertyPageTypes.FolderObject
                    ' Folders are created directly by the folder set without the wizard, so the
                    ' change-record steps at the end are skipped.
                    m_DesktopFoldersSet.CreateNewDesktopFolder(IsSqlObject, IsRootFolder, IsEndpointObject)
                    Exit Sub
                Case ElvaVo.MELRADEXEnums.PropertyPageTypes.FolderPairObject, ElvaVo.MELRADEXEnums.PropertyPageTypes.FolderPairTemplateObject
                    Dim treeParentFolder As DesktopFolder = Nothing
                    ' SQL and endpoint pairs are added as a job on the selected schedule; if the
                    ' selection is not a schedule, nothing is created.
                    If IsSqlObject OrElse IsEndpointObject Then
                        Dim treeItem As TreeObjectItem = DirectCast(treeObjects.SelectedItem, TreeObjectItem)
                        If treeItem IsNot Nothing AndAlso treeItem.FolderType = TreeObjectItem.TreeObjectType.Schedule Then
                            Dim scheduleFolder As DesktopScheduleItem = CType(treeItem, DesktopScheduleItem)
                            scheduleFolder.AddNewJob(Nothing)
                        End If
                        Return
                    End If

                    If Not treeObjects.SelectedItem Is Nothing Then
                        Dim treeItem As TreeObjectItem = DirectCast(treeObjects.SelectedItem, TreeObjectItem)
                        ' A non-root selection places the pair in that item's parent folder, while
                        ' a selected root folder is used as the parent itself.
                        If treeItem.FolderType <> TreeObjectItem.TreeObjectType.Root Then
                            treeParentFolder = treeItem.ParentDesktopFolder
                        Else
                            treeParentFolder = CType(treeItem, DesktopFolder)
                        End If

                        ' A computer root is not a valid parent, so the pair goes to folder id 0
                        ' instead.
                        If treeParentFolder.IsComputerRoot Then
                            treeParentFolder = m_DesktopFoldersSet.GetDesktopFolderById(0)
                        End If
                    End If

                    ' With no tree selection the parent stays Nothing, and the exception with
                    ' message 6067 is reported by the Catch block.
                    If treeParentFolder Is Nothing Then
                        Throw New Exception(SPI_Msg(6067))
                    End If
                    ' The template flag is true only for FolderPairTemplateObject, and the same
                    ' folder is passed for both folder arguments.
                    objectItem = New DesktopJobItem(treeParentFolder,
                                             treeParentFolder,
                                             ObjType = ElvaVo.MELRADEXEnums.PropertyPageTypes.FolderPairTemplateObject,
                                             IsSqlObject,
                                             IsEndpointObject,
                                             True)
                Case ElvaVo.MELRADEXEnums.PropertyPageTypes.ScheduleObject, ElvaVo.MELRADEXEnums.PropertyPageTypes.ScheduleTemplateObject
                    Dim treeParentFolder As DesktopFolder = Nothing
                    If Not treeObjects.SelectedItem Is Nothing Then
                        Dim treeItem As TreeObjectItem = DirectCast(treeObjects.SelectedItem, TreeObjectItem)
                        If treeItem.FolderType <> TreeObjectItem.TreeObjectType.Root Then
                            treeParentFolder = treeItem.ParentDesktopFolder
                        Else
                            treeParentFolder = CType(treeItem, DesktopFolder)
                        End If
                    Else
                        ' With no selection, a schedule defaults to the SQL root folder.
                        treeParentFolder = m_DesktopFoldersSet.GetDesktopFolderById(Globals.g_SQLRootFolderId)
                    End If

                    ' A computer root is swapped for the root of the active tab: for example, the
                    ' SyncEndpoint tab gives g_SyncEndpointRootFolderId, and any tab other than
                    ' SQLProtection or SyncEndpoint leaves the id at 0.
                    If treeParentFolder.IsComputerRoot Then
                        Dim iFolderId As Integer = 0
                        If Globals.g_SelectedRibbonTab = SyncDesktop.MainWindow.SelectedTabType.SQLProtection Then
                            iFolderId = Globals.g_SQLRootFolderId
                        ElseIf Globals.g_SelectedRibbonTab = SyncDesktop.MainWindow.SelectedTabType.SyncEndpoint Then
                            iFolderId = Globals.g_SyncEndpointRootFolderId
                        End If
                        treeParentFolder = m_DesktopFoldersSet.GetDesktopFolderById(iFolderId)

                    End If
                    If treeParentFolder Is Nothing Then
                        Throw New Exception(SPI_Msg(6067))
                    End If
                    objectItem = New DesktopScheduleItem(treeParentFolder, treeParentFolder, IsSqlObject, IsEndpointObject, ObjType = ElvaVo.MELRADEXEnums.PropertyPageTypes.ScheduleTemplateObject, True)
                Case ElvaVo.MELRADEXEnums.PropertyPageTypes.ServerObject
                    ' Servers always go under the computers folder, whatever is selected.
                    Dim treeParentFolder = Me.DesktopFoldersSet.GetDesktopFolderById(Globals.g_ComputersFolderId)
                    objectItem = New ServerItem(treeParentFolder)
                Case ElvaVo.MELRADEXEnums.PropertyPageTypes.LicenseObject
                Case ElvaVo.MELRADEXEnums.PropertyPageTypes.OptionsObject, ElvaVo.MELRADEXEnums.PropertyPageTypes.DefaultOptionsObject
            End Select

            Dim wcd As New WizardForm(objectItem, False)
            wcd.Owner = Application.Current.MainWindow

            'Check if user cancelled
            If wcd.ShowDialog() <> True Then Exit Sub

            ' These steps run only after the wizard is confirmed, in this order: apply the change
            ' to the folder set relative to the current selection, run action checks, then send
            ' the change record.
            m_DesktopFoldersSet.UpdateDesktopItem(objectItem.UpdateObjectChange, DirectCast(treeObjects.SelectedItem, TreeObjectItem))

            CheckActionsForInternalObjectChange(objectItem.UpdateObjectChange, True, Nothing)
            Globals.SendChangeRec(objectItem.UpdateObjectChange, "")

        Catch ex As Exception
            ' Every exception, including a missing parent folder, is reported here and not
            ' rethrown.
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' The help topic is reset only for the SQL and endpoint tabs; other tabs keep their
            ' current topic.
            If Globals.g_SelectedRibbonTab = SyncDesktop.MainWindow.SelectedTabType.SQLProtection Then
                Globals.g_HelpTopicId = "400"
            ElseIf Globals.g_SelectedRibbonTab = SyncDesktop.MainWindow.SelectedTabType.SyncEndpoint Then
                Globals.g_HelpTopicId = ""
            End If
            cSPI.MELRADEXExit(level)
            m_StatusUpdateLock.ReleaseMutex()
        End Try
    End Sub


    ''' <summary>
    ''' Opens the relation import dialog and then reloads the server set and the SureSync folder
    ''' tree.
    ''' </summary>
    Public Sub ImportRelations()
        Dim level As Integer
        Try
            level = cSPI.MELRADEXEnter("SureSyncUI.ImportRelations", cSPI.EnterExitTraceLevels.FunctionSpew)

            Dim relationRootFolder As String = ""
            If Not treeObjects.SelectedItem Is Nothing Then
                Dim treeItem As TreeObjectItem = DirectCast(treeObjects.SelectedItem, TreeObjectItem)
                relationRootFolder = treeItem.Path
            End If

            Dim relationObject As New ImportRelationsForm
            relationObject.Owner = Application.Current.MainWindow

            'Show the UI
            relationObject.ShowDialog()

            'Reload the server settings and the folder tree.

            Globals.ServerSet.InitializeFromDatabase()
            ' This reload runs whatever the dialog's result, because the value returned by
            ' ShowDialog is not checked.
            LoadDesktopFolders(MainWindow.SelectedTabType.SureSync)

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.MELRADEXExit(level)
        End Try
    End Sub

#End Region 'Object Creation

End Class

End Namespace
