' Holds the desktop rule item's restore-permissions flag, reloads the rule from the database after
' an object change, and steps the rule wizard from page to page. UpdateFolderItem replaces
' m_RelationRulesRow through a short-lived context, then rebuilds the baseline values and the
' path, source and destination lists, and raises refresh notifications even when loading fails.
' RunWizard moves WizPropertyIdx through UIPropertyControls as WizNav.NextOperation directs,
' validating the shown page before it advances or finishes, and then builds the control for the
' page it lands on. Pages that do not apply set GoBack, so the loop repeats the same move. An
' index of -1, as left by Cancel, makes GoToNext and GoToPrevious throw.
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports ZendaTec
Imports WelreRix

Namespace SyncDesktop

    Partial Public Class DesktopRuleItem
        Inherits TreeObjectItem
#Region " Private Variables "
#End Region

#Region " Properties "
        ''' <summary>
        ''' Notifies listeners only on a real change, and passes False for both flags, unlike the
        ''' forced refreshes in UpdateFolderItem.
        ''' </summary>
        Public Property RestorePermissions() As Boolean
            Get
                Return m_RestorePermissions
            End Get
            Set(ByVal value As Boolean)
                ' Skipping equal values means repeated assignments from the UI raise no
                ' notification.
                If value <> m_RestorePermissions Then
                    m_RestorePermissions = value
                    OnPropertyChanged("RestorePermissions", False, False)
                End If
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Reloads the rule row named by ObjectChange.RelationId and RuleNumber, and the lists derived from it.
        ''' Errors are only reported, never rethrown, and Me is always returned.
        ''' </summary>
        Public Overrides Function UpdateFolderItem(ObjectChange As ZendaTec.ObjectChange) As TreeObjectItem
            ' Stays 0 if the enter call throws, and the Finally block then passes 0 to the exit
            ' trace.
            Dim EnterId As Integer
            Try
                EnterId = cSPI.MELRADEXEnter(ModuleName & ".UpdateFolderItem", CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))
                ' The full change text is built only while logging is active.
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(ObjectChange.ToString(), True, True)

                ' The context is disposed before the list loads below, so it serves only this
                ' single query.
                Using DBContext As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
                    ' If no rule matches both RelationId and RuleNumber, FirstOrDefault yields
                    ' Nothing and that still replaces the previous row.
                    m_RelationRulesRow = EntityHelper.ExecuteLinqQuery(
                        Of RelationRule)(
                        Function() (From JobRule In DBContext.RelationRules
                                    Where JobRule.RelationId = ObjectChange.RelationId AndAlso JobRule.RuleNumber = ObjectChange.RuleNumber).FirstOrDefault,
                        "RelationJobsRow")
                End Using
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updated m_RelationRulesRow", True, True)
                ' Runs after the new row is stored and before the lists reload, so it works from
                ' the refreshed row.
                SetOriginalValues(False, True)
                ' Multi-way sources are loaded only when m_RuleMethod is 2, from the paths
                ' reloaded just before. The paths and destinations load for every method.
                LoadRulePaths()
                If m_RuleMethod = 2 Then
                    LoadPossibleMultiWaySources()
                End If
                LoadPossibleDests()
            Catch ex As Exception
                ' The exception is only reported, so the notifications in Finally still run and
                ' the caller gets Me.
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                ' Raised even after a failed load, so bound views re-read the name and update
                ' state either way.
                OnPropertyChanged("RuleName", True, False) ' Force a refresh.
                OnPropertyChanged("CanUpdate", True, False)
                cSPI.MELRADEXExit(EnterId)
            End Try
            Return Me
        End Function

        ''' <summary>
        ''' WizNav is ByRef because the method writes HasErrors, HasNext and HasPrevious into it,
        ''' and may switch NextOperation to Finish when it skips the last page.
        ''' </summary>
        Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
            Dim EnterId As Integer
            Dim UserControl As Object = Nothing

            Try
                EnterId = cSPI.MELRADEXEnter(ModuleName & ".RunWizard", CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))
                ' Cleared first so an error from an earlier step does not carry into this one.
                WizNav.HasErrors = False
                ' Marks the page just reached as skipped. While it is True, the loop repeats the
                ' same NextOperation, moving one more page in the same direction without
                ' validating the skipped page.
                Dim GoBack As Boolean = False
                Do
                    Select Case WizNav.NextOperation
                        Case WizardNavigation.Direction.Start
                            ' Start goes straight to the first page with no validation.
                            WizPropertyIdx = 0
                        Case WizardNavigation.Direction.GoToNext
                            Dim ErrorText As System.Text.StringBuilder

                            ' -1 is the value Cancel leaves, so moving on from a cancelled wizard
                            ' is a programming error.
                            If WizPropertyIdx = -1 Then
                                Throw New ArgumentException(SPI_Msg(msgWizardDirectionBad), SPI_Msg(msgDevProgErr))
                            End If
                            ' Only a page the user actually saw is validated. During a skip pass,
                            ' GoBack is True and the skipped page is not checked.
                            If Not GoBack Then ValidateInput(UIPropertyControls.Item(WizPropertyIdx))
                            If HasErrors Then
                                ' The alert lists the general must-fix message, then the item's
                                ' [Error] text when there is one.
                                ErrorText = New System.Text.StringBuilder(SPI_Msg(msgWizardMustFixErrors) & vbCrLf, 1024)
                                If Not String.IsNullOrEmpty([Error]) Then
                                    ErrorText.AppendFormat("{0}{1}", [Error], vbCrLf)
                                End If
                                Globals.g_WPFThemes.DisplayAlert(ErrorText.ToString,
                                                        Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                                ' Raises change notifications for the properties in error, so
                                ' their error markers appear on the page.
                                RaisePropChngOnChangedPropertyErrors()
                                WizNav.HasErrors = True
                                ' The index stays put and UserControl is still Nothing, so the
                                ' caller gets Nothing with HasErrors True.
                                Exit Do
                            Else
                                WizPropertyIdx += 1
                                ' Moving past the last page restores the index before throwing, so
                                ' the wizard remains on a valid page after the Catch rethrows.
                                If WizPropertyIdx >= UIPropertyControls.Count Then
                                    ' Not sure if this if necessary, but keep it just in case we didn't catch a different action...
                                    WizPropertyIdx -= 1
                                    Throw New ArgumentException(SPI_Msg(msgWizardEndOfWizard), SPI_Msg(msgDevProgErr))
                                End If
                            End If
                        Case WizardNavigation.Direction.GoToPrevious
                            If WizPropertyIdx = -1 Then
                                Throw New ArgumentException(SPI_Msg(msgWizardDirectionBad), SPI_Msg(msgDevProgErr))
                            End If
                            If WizPropertyIdx = 0 Then
                                Throw New ArgumentException(SPI_Msg(msgWizardPrvBeforeFirst), SPI_Msg(msgDevProgErr))
                            End If
                            ' Pending errors from the page being left are dropped, so they cannot
                            ' block the earlier page.
                            m_PropertiesWithErrors.Clear()
                            WizPropertyIdx -= 1
                        Case WizardNavigation.Direction.Cancel
                            ' The list is cleared as well, so only Start can follow; any other
                            ' move throws at the -1 check.
                            WizPropertyIdx = -1
                            UIPropertyControls.Clear()
                            Exit Do
                        Case WizardNavigation.Direction.Finish
                            Dim ErrorText As System.Text.StringBuilder
                            ' Reached with GoBack True only when a skipped last page turned the
                            ' move into Finish, and then that page is not validated.
                            If Not GoBack Then ValidateInput(UIPropertyControls.Item(WizPropertyIdx))
                            If HasErrors Then
                                ErrorText = New System.Text.StringBuilder(SPI_Msg(msgWizardMustFixErrors) & vbCrLf, 1024)
                                If Not String.IsNullOrEmpty([Error]) Then
                                    ErrorText.AppendFormat("{0}{1}", [Error], vbCrLf)
                                End If
                                Globals.g_WPFThemes.DisplayAlert(ErrorText.ToString,
                                                        Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                                RaisePropChngOnChangedPropertyErrors()
                                WizNav.HasErrors = True
                                Exit Do
                            End If
                            ' Lets the caller finish the wizard without saving the changes.
                            If Not WizNav.SkipApplyUpdates Then
                                ApplyUpdates(Nothing)
                            End If
                            ' Checked again because ApplyUpdates can itself leave errors.
                            If Not HasErrors Then
                                ' Leaves wizard mode and rebuilds the page list through
                                ' SetUIProperties. No new control is built, so a normal Finish
                                ' returns Nothing.
                                m_AsWizard = False ' Once the wizard is finished, in case we go back we turn off the wizard.
                                UIPropertyControls.Clear()
                                SetUIProperties()
                                WizNav.HasErrors = False
                            Else
                                WizNav.HasErrors = True
                            End If
                            Exit Do
                        Case Else
                            Throw New ArgumentException("Invalid NextOperation passed.")
                    End Select
                    ' Cleared before the page is built, so only a skip decision below can make the
                    ' loop repeat.
                    GoBack = False
                    With WizNav
                        ' Example: with 4 pages at index 3, HasNext = 3 < 3 is False. HasPrevious
                        ' stays True on the first page of a nested wizard, so the outer wizard can
                        ' step back.
                        .HasNext = WizPropertyIdx < UIPropertyControls.Count - 1
                        .HasPrevious = WizPropertyIdx <> 0 OrElse .IsNestedWizard
                    End With
                    ' Start with an empty UIPropertyControls fails here, because Item(0) is out of
                    ' range.
                    Dim PropToShow As UIPropertyTabs = UIPropertyControls.Item(WizPropertyIdx)
                    Select Case PropToShow
                        Case UIPropertyTabs.RuleGeneral
                            UserControl = New RuleGeneralControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleGeneral)
                            ' The help topic depends first on the endpoint or sync object, then on
                            ' whether the parent job is a restore, then on whether the wizard is
                            ' nested.
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = HelpTopicIds.RuleLocalAgent
                            ElseIf IsSureSyncObject Then
                                If m_RuleSet.ParentJob.IsRestore Then
                                    WizardHelpTopicId = HelpTopicIds.RestoreRuleGeneralTab
                                Else
                                    If WizNav.IsNestedWizard Then
                                        WizardHelpTopicId = HelpTopicIds.WizRuleGeneralTab
                                    Else
                                        WizardHelpTopicId = HelpTopicIds.IRuleGeneralTab
                                    End If
                                End If
                            End If
                        Case UIPropertyTabs.RuleSource
                            ' Only one-way rules show the source page. Continue Do jumps straight
                            ' to the Loop While test, which bypasses the GoBack reset and the
                            ' last-page check at the end of the loop.
                            If Not IsOneWay Then
                                GoBack = True
                                Continue Do
                            End If
                            UserControl = New RuleSetSourceControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleSource)
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = HelpTopicIds.RuleLocalAgentSource
                            Else
                                ' Rules with archive paths get the agent source help topic.
                                If m_HasArchivePaths Then
                                    WizardHelpTopicId = HelpTopicIds.AgntRuleSourceTab
                                Else
                                    WizardHelpTopicId = HelpTopicIds.IRuleSourceTab
                                End If
                            End If
                        Case UIPropertyTabs.RuleFileMasks
                            UserControl = New RuleFileMasksControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleFileMasks)
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = HelpTopicIds.RuleLocalAgentMask
                            Else
                                If m_HasArchivePaths Then
                                    WizardHelpTopicId = HelpTopicIds.AgRuleMasksTab
                                Else
                                    If m_RuleSet.ParentJob.IsRestore Then
                                        WizardHelpTopicId = HelpTopicIds.RestoreRuleFileMasksTab
                                    Else
                                        If WizNav.IsNestedWizard Then
                                            WizardHelpTopicId = HelpTopicIds.WizRuleFileMasksTab
                                        Else
                                            WizardHelpTopicId = HelpTopicIds.IRuleFileMasksTab
                                        End If
                                    End If
                                End If
                            End If
                        Case UIPropertyTabs.RuleDates
                            UserControl = New RuleDatesControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleDates)
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = ""
                            Else
                                If m_RuleSet.ParentJob.IsRestore Then
                                    WizardHelpTopicId = HelpTopicIds.RestoreRuleDatesTab
                                Else
                                    WizardHelpTopicId = HelpTopicIds.IRuleDatesTab
                                End If
                            End If
                        Case UIPropertyTabs.RuleAttributes
                            UserControl = New RuleAttributesControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleAttributes)
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = ""
                            Else
                                If m_RuleSet.ParentJob.IsRestore Then
                                    WizardHelpTopicId = HelpTopicIds.RestoreRuleAttributesTab
                                Else
                                    WizardHelpTopicId = HelpTopicIds.IRuleAttributesTab
                                End If
                            End If
                        Case UIPropertyTabs.RuleOptions
                            UserControl = New RuleOptionsControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleOptions)
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = ""
                            Else
                                If m_RuleSet.ParentJob.IsRestore Then
                                    WizardHelpTopicId = HelpTopicIds.RestoreRuleOptionsTab
                                Else
                                    WizardHelpTopicId = HelpTopicIds.IRuleOptionsTab
                                End If
                            End If
                        Case UIPropertyTabs.RuleCopySecurity
                            UserControl = New RuleCopySecurityControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleCopySecurity)
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = ""
                            Else
                                WizardHelpTopicId = HelpTopicIds.IRuleCopySecurityTab
                            End If
                        Case UIPropertyTabs.RuleOpenFiles
                            UserControl = New RuleOpenFilesControl()
                            WizardHeader = SPI_Msg(msgHeaderRuleOpenFiles)
                            If IsSyncEndpointObject Then
                                WizardHelpTopicId = ""
                            Else
                                If m_RuleSet.ParentJob.IsRestore Then
                                    WizardHelpTopicId = HelpTopicIds.RestoreRuleOpenFilesTab
                                Else
                                    WizardHelpTopicId = HelpTopicIds.IRuleOpenFilesTab
                                End If
                            End If
                        Case UIPropertyTabs.RuleRestoreOptions
                            ' For the archive (backup) methods this page is skipped. The control is still built,
                            ' so if it is the last page, the Finish pass runs with it.
                            If m_RuleMethod = SureSyncEnums.RuleMethods.eArchive OrElse
                                                                m_RuleMethod = SureSyncEnums.RuleMethods.eArchiveAndRemoveDups Then
                                ' Unlike the source page, this skip does not leave early. It falls
                                ' through to the last-page check below once the control is built.
                                GoBack = True
                            End If
                            UserControl = New RuleRestoreOptionsControl()
                            WizardHeader = SPI_Msg(msgHeaderRestoreOptions)
                            WizardHelpTopicId = HelpTopicIds.CreateVersionToRestoreJobTab
                        Case UIPropertyTabs.RuleArchive
                            UserControl = New RuleArchive()
                            WizardHeader = SPI_Msg(msgHeaderRuleArchiveCreate)
                            WizardHelpTopicId = ""
                        Case Else
                            Throw New ArgumentException(String.Format(SPI_Msg(msgInvUIPropTab), PropToShow))
                    End Select
                    ' Example: with 8 pages, reaching index 7 on RuleRestoreOptions for an
                    ' eArchive rule switches the move to Finish. The next pass then finishes
                    ' without validating, and returns the restore options control already built.
                    If GoBack AndAlso WizPropertyIdx = UIPropertyControls.Count - 1 Then WizNav.NextOperation = WizardNavigation.Direction.Finish
                Loop While GoBack
            Catch ex As Exception
                ' Unlike UpdateFolderItem, errors here are reported and then rethrown to the
                ' caller.
                Globals.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            Finally
                cSPI.MELRADEXExit(EnterId)
            End Try

            ' Nothing after Cancel, a validation failure or a normal Finish. Otherwise it is the
            ' control for the page at WizPropertyIdx.
            Return UserControl
        End Function

    End Class
End Namespace
