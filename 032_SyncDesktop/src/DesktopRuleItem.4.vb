' Writes a rule's edited settings back to its database row and saves them. ApplyUpdates walks the
' property names recorded in m_ChangedHash and copies each matching field onto m_RelationRulesRow,
' packing many boolean options into bits of Flags and Flags2. It then adds the row to an Entity
' Framework context when new, or attaches it as modified when changed, and lets every deleted or
' changed RulePathItem apply its own updates through the same context. The method saves and
' disposes the context itself only when the caller passed none, so a caller's context batches all
' writes into one SaveChanges. Many cases set m_AskForPreview when the edited setting changes
' which files the rule selects.
Imports System.Data.Entity
Imports System.Text
Imports System.IO
Imports SyncSQLDBLib
Imports Microsoft.Windows.Controls
Imports SPIStdBaseWLib
Imports System.Windows
Imports SPICommonSource
Imports SyncObjSecurityLib

Namespace SyncDesktop
Partial Public Class DesktopRuleItem
    Inherits TreeObjectItem

#Region "Public Methods"
    ''' <summary>
    ''' Validation runs before any context is created, so an item with errors never opens a database
    ''' context. Passing a context makes the caller responsible for saving and disposing it. Without
    ''' one, this method creates, saves and disposes its own.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
        Dim lMethodPntr As Integer
        Const ProcName As String = "ApplyUpdates"

        Dim ctx As SureSyncEntities = PassedContext

        Try
            ' The pointer returned here is handed back to MELRADEXExit in the Finally block, so
            ' every exit path, including the early Exit Sub statements, closes the trace entry.
            lMethodPntr = cSPI.MELRADEXEnter(ModuleName & "." & ProcName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)

            ' Exit Sub inside the Try still runs Finally, so RuleName and HasChanges notifications
            ' fire and tracing ends. ctx is still only the passed value here, so nothing is
            ' disposed.
            If IsDeleted Then Exit Sub

            ' In wizard mode this item does not validate itself, but HasErrors is still checked
            ' below and can block the save.
            If Not m_AsWizard Then
                ValidateInput(TreeObjectItem.UIPropertyTabs.None)
            End If

            If HasErrors Then
                ' The alert shows a fixed message followed by the current Error text. The property
                ' errors are then re-raised so bound controls redisplay them, and nothing is
                ' written.
                Dim errmsg As New StringBuilder(SPI_Msg(5919) & vbNewLine, 1024)
                errmsg.AppendFormat("{0}" & vbNewLine, [Error])
                g_WPFThemes.DisplayAlert(errmsg.ToString, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                RaisePropChngOnChangedPropertyErrors()
                Exit Sub
            End If
            'if we were not given a database context to save changes to, create one now
            If ctx Is Nothing Then
                ' A context created here is owned by this call. The Finally block disposes it
                ' because PassedContext is Nothing.
                ctx = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            End If

            ' This becomes True as soon as any changed property, row action or path update occurs.
            ' Together with the context ownership check, it decides whether SaveChanges runs.
            Dim madeChanges As Boolean = False

            ' Each key is matched by exact text, so a key whose spelling differs from every Case
            ' is skipped. Keys whose cases have no statements still count as a change through
            ' madeChanges.
            For Each propName As String In m_ChangedHash.Keys.Cast(Of String)()
                Select Case propName
                    Case "RuleNumber"
                        m_RelationRulesRow.RuleNumber = CShort(m_RuleNumber)
                    Case "RuleMethod"
                        m_RelationRulesRow.Method = CShort(m_RuleMethod)
                        ' Moving to method 10 or keeping content compare on sets the bit that the
                        ' CompareFileContents case also uses. Any other method with content
                        ' compare off clears that bit.
                        m_AskForPreview = True
                        'if changing to file compare, force file contents compares to ON
                        If m_RuleMethod = 10 OrElse m_CompareFileContents Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 524288
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 524288)
                        End If

                    Case "DoSubs"
                        m_RelationRulesRow.DoSubs = m_DoSubs
                        m_AskForPreview = True
                    Case "SubDirs"
                        m_RelationRulesRow.SubDir = m_SubDirs
                        m_AskForPreview = True
                    Case "FileMasks"
                        m_RelationRulesRow.FileMask = m_FileMasks
                        m_AskForPreview = True
                    Case "DateHigh", "RelativeToDays", "RelativeToTime"
                        If DateRelative Then
                            ' A relative date is stored as an offset from DBDateZero. For example,
                            ' 3 days with a time of 02:00 gives DBDateZero plus 2 hours plus 3
                            ' days. The actual date is then rebuilt relative to when the rule
                            ' runs.
                            m_RelationRulesRow.DateHigh =
                            LandaRia.MELRADEXBase.DBDateZero.AddTicks(m_RelativeToTime.Ticks).AddDays(m_RelativeToDays)
                        Else
                            m_RelationRulesRow.DateHigh = m_DateHigh
                        End If
                        m_AskForPreview = True
                    Case "DateLow", "RelativeFromDays", "RelativeFromTime"
                        If DateRelative Then
                            ' This uses the same encoding as DateHigh. For example, 1 day and
                            ' 00:30 stores DBDateZero plus 30 minutes plus 1 day.
                            m_RelationRulesRow.DateLow =
                            LandaRia.MELRADEXBase.DBDateZero.AddTicks(m_RelativeFromTime.Ticks).AddDays(m_RelativeFromDays)
                        Else
                            m_RelationRulesRow.DateLow = m_DateLow
                        End If
                        m_AskForPreview = True
                    Case "DateRelative"
                        m_RelationRulesRow.DateRelative = m_DateRelative
                        m_AskForPreview = True
                    Case "ForceAttrOnOnlyIfCopied"
                        ' Like the other boolean options below, this sets or clears only its own
                        ' bit, so the rest of Flags is kept.
                        If m_ForceAttrOnlyIfCopied Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 4
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 4)
                            m_AskForPreview = True
                        End If
                    Case "AllowMoveFolders"       'this is stored as a dont allow flag so clears will work more quickly
                        If m_AllowMoveFolders Then 'because objects w/o data will not be loaded (only the don't allow option)
                            'do not set the "don't allow flag", but clear the don't allow flag
                            m_RelationRulesRow.Flags2 = m_RelationRulesRow.Flags2 And (Not 4194304)
                        Else
                            m_RelationRulesRow.Flags2 = m_RelationRulesRow.Flags2 Or 4194304
                        End If
                    Case "UseFolderAttributes"
                        'now uses include Attrs for all folder
                    Case "ClearSourceArchvie"
                        ' The Case text must equal the key stored in m_ChangedHash for this branch
                        ' to run.
                        If m_ClearSourceArchive Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 64
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 64)
                        End If
                    Case "CopyIdxAttr"
                        If m_CopyIdxAttr Then
                            m_RelationRulesRow.Flags2 = m_RelationRulesRow.Flags2 Or 2097152
                        Else
                            m_RelationRulesRow.Flags2 = m_RelationRulesRow.Flags2 And (Not 2097152)
                        End If
                        m_AskForPreview = True
                    Case "IncludeAttrs"
                        m_RelationRulesRow.IncludeAttr = m_IncludeAttrs
                        m_AskForPreview = True
                    Case "ExcludeAttrs"
                        m_RelationRulesRow.ExcludeAttr = m_ExludeAttrs
                        m_AskForPreview = True
                    Case "ForceOnAttrs"
                        m_RelationRulesRow.ForceAttrOn = m_ForceOnAttrs
                    Case "ForceOffAttrs"
                        m_RelationRulesRow.ForceAttrOff = m_ForceOffAttrs
                    Case "FolderExcludeAttrs"
                        m_RelationRulesRow.FolderExcludeAttr = m_FolderExludeAttrs
                    Case "FolderIncludeAttrs"
                        m_RelationRulesRow.FolderIncludeAttr = m_FolderIncludeAttrs
                    Case "FolderForceOffAttrs"
                        m_RelationRulesRow.FolderForceAttrOff = m_FolderForceOffAttrs
                    Case "FolderForceOnAttrs"
                        m_RelationRulesRow.FolderForceAttrOn = m_FolderForceOnAttrs
                    Case "FileMustExist"
                        If m_FileMustExist Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 512
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 512)
                        End If
                    Case "FolderMustExist"
                        If m_FolderMustExist Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 1024
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 1024)
                        End If
                    Case "DeleteFileSize"
                        ' The field holds kilobytes and the column holds bytes. For example, 10
                        ' becomes 10240. The Long literal keeps the multiplication in 64-bit
                        ' arithmetic.
                        m_RelationRulesRow.DeleteFileSize = m_DeleteFileSize * 1024L
                    Case "CopyStreams"
                        ' The bit logic is inverted here: turning the option on clears bit 131072,
                        ' and turning it off sets it.
                        If m_CopyStreams Then
                            m_RelationRulesRow.Flags2 = m_RelationRulesRow.Flags2 And (Not 131072)
                        Else
                            m_RelationRulesRow.Flags2 = m_RelationRulesRow.Flags2 Or 131072
                        End If
                        m_AskForPreview = True
                    Case "CompareFileContents"
                        If m_CompareFileContents Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 524288
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 524288)
                        End If
                    Case "CopyLargerFile", "CopySmallerFile", "IgnoreFileSizeDiffs", "LogErrorOnFileDiffs"
                        ' Bits 16384 and 32768 together hold one of four choices, checked in this
                        ' priority order. Log error clears both bits, ignore sets only 32768, copy
                        ' smaller sets only 16384, and copy larger sets both. If none of the four
                        ' fields is True, Flags keeps its previous value.
                        If m_LogErrorOnFileDiffs Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags _
                                And (Not 16384) _
                                And (Not 32768)
                        ElseIf m_IgnoreFileSizeDiffs Then
                            m_RelationRulesRow.Flags = (m_RelationRulesRow.Flags _
                                And (Not 16384)) _
                                Or 32768
                        ElseIf m_CopySmallerFile Then
                            m_RelationRulesRow.Flags = (m_RelationRulesRow.Flags _
                                Or 16384) _
                                And (Not 32768)
                        ElseIf m_CopyLargerFile Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags _
                               Or 16384 _
                               Or 32768
                        End If
                        m_AskForPreview = True
                    Case "DeltasAutomatic", "DeltasForceOff", "DeltasForceOn"
                        ' The two highest bits of Flags encode three delta modes. Masking with
                        ' 1073741823 clears bits 30 and 31, which gives automatic.
                        If m_DeltasAutomatic Then
                            'this is the default setting
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And 1073741823
                        ElseIf m_DeltasForceOff Then
                            ' Masking with Integer.MaxValue clears only the sign bit (31), and OR
                            ' 1073741824 sets bit 30, so force off is stored as bit 30 alone.
                            m_RelationRulesRow.Flags = (m_RelationRulesRow.Flags _
                                And Integer.MaxValue) _
                                Or 1073741824
                        Else 'force On
                            'this ensures that the delta is forced on, even for file compare method rules
                            m_RelationRulesRow.Flags = (m_RelationRulesRow.Flags _
                                And (Not 1073741824)) _
                                Or Integer.MinValue
                        End If
                    Case "CopyOpen"
                        If m_CopyOpen Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 128
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 128)
                        End If
                    Case "UseVSS"
                        If m_UseVSS Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 268435456
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 268435456)
                        End If
                    Case "ForceVSS"
                        If m_ForceVSS Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 536870912
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 536870912)
                        End If
                    Case "ForceDestClosed"
                        If m_ForceDestClosed Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 256
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 256)
                        End If
                    Case "RetryBusyCount"
                        m_RelationRulesRow.RetryBusyCount = CShort(m_RetryBusyCount)
                    Case "RetryBusyWait"
                        ' The TimeSpan is stored as total seconds. For example, 1 minute 30
                        ' seconds becomes 90.0.
                        m_RelationRulesRow.RetryBusyWait = CDbl(m_RetryBusyWait.TotalSeconds)
                    Case "CopyPermissions"
                        If m_CopyPermissions Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 8
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 8)
                        End If
                        m_AskForPreview = True
                    Case "CopyAuditing"
                        If m_CopyAuditing Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 16
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 16)
                        End If
                        m_AskForPreview = True
                    Case "CopyOwnership"
                        If m_CopyOwnership Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 32
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 32)
                        End If
                        m_AskForPreview = True
                    Case "KeepOrigSecurity"
                        If m_KeepOrigSecurity Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 2048
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 2048)
                        End If
                    ' These names only drive the user interface and have no column, so no value is
                    ' written for them.
                    Case "KeepOrigSecurityMessage", "KeepOrigSecurityVisibility"
                    Case "CopyFolderSecurity"
                        If m_CopyFolderSecurity Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 4096
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 4096)
                        End If
                        m_AskForPreview = True
                    Case "CopyFileSecurity"
                        If m_CopyFileSecurity Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 8192
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 8192)
                        End If
                        m_AskForPreview = True
                    Case "SaveHistory"
                        m_RelationRulesRow.SaveHistory = m_SaveHistory
                        ' Turning history off sets m_NeedHistoryPurge. This method only sets that
                        ' flag and never clears or acts on it.
                        If m_SaveHistory = False Then
                            m_NeedHistoryPurge = True
                        End If
                    Case "RestoreDate", "RestoreToPointInTime", "RestoreMostRecent"
                        ' DBDateZero marks "most recent" in the column. Any chosen point in time
                        ' is stored in UTC, and ToUniversalTime treats a Local or Unspecified
                        ' value as local time.
                        If m_RestoreMostRecent Then
                            m_RelationRulesRow.RestoreDate = LandaRia.MELRADEXBase.DBDateZero
                        Else
                            m_RelationRulesRow.RestoreDate = m_RestoreDate.ToUniversalTime
                        End If
                        m_AskForPreview = True
                    Case "CopyLatest"
                        If m_CopyLatest Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 1
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 1)
                        End If
                        m_AskForPreview = True
                    Case "AllDestinations"
                        If m_AllDestinations Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 65536
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 65536)
                        End If
                        m_AskForPreview = True
                    Case "ArchivingSecurity"
                        If m_ArchivingSecurity Then
                            'use this bit to indicate that destination updates have occured
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 4194304
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 4194304)
                        End If
                        m_AskForPreview = True
                    Case "RestorePermissions"
                        If m_RestorePermissions Then
                            'use this bit to indicate that the user wants to restore permissions onto the destination
                            'files in addition to copying them
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 2097152
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 2097152)
                        End If
                        m_AskForPreview = True
                    Case "ArchiveRuleId"
                        m_RelationRulesRow.ArchiveRuleId = m_ArchiveRuleId
                    Case "ArchiveAccessInherit"
                        If m_ArchiveAccessInherit Then
                            'use this bit to indicate that the user wants to inheriest parents permissions
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 8388608
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 8388608)
                        End If
                    Case "ArchiveAccessCopied"
                        If m_ArchiveAccessCopied Then
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags Or 16777216
                        Else
                            m_RelationRulesRow.Flags = m_RelationRulesRow.Flags And (Not 16777216)
                        End If
                    Case "PriorityAdjust"
                        m_RelationRulesRow.PriorityAdjust = m_PriorityAdjust
                End Select
                madeChanges = True
            Next

            ' A new row is added as Added. Stamping AlterDate and AlterUser after Add still
            ' reaches the database, because the context tracks the row until SaveChanges.
            If m_IsNewRow Then
                ctx.RelationRules.Add(m_RelationRulesRow)
                m_RelationRulesRow.AlterDate = DateTime.UtcNow
                m_RelationRulesRow.AlterUser = SPIBaseW.UserAndMachineNames
                madeChanges = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_RelationRulesRow.ToString, True, True)
            ElseIf HasChanges Then
                ' Attaching and then marking the row Modified makes Entity Framework write every
                ' column, not only the properties changed in the loop above.
                ctx.RelationRules.Attach(m_RelationRulesRow)
                ctx.Entry(m_RelationRulesRow).State = EntityState.Modified
                m_RelationRulesRow.AlterDate = DateTime.UtcNow
                m_RelationRulesRow.AlterUser = SPIBaseW.UserAndMachineNames
                madeChanges = True
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_RelationRulesRow.ToString, True, True)
            End If

            ' This runs after the rule row is added or attached and before the path items apply
            ' their changes into the same context.
            CreateRulePaths()

            ' Deleted paths are applied with no HasChanges check, so any pending deletion marks
            ' the rule as changed and invalidates the preview.
            For Each item As RulePathItem In m_DeletedRulePaths
                item.ApplyUpdates(ctx)
                madeChanges = True
                'Any change to the path and include text boxes needs to invalidate the preview
                m_AskForPreview = True
            Next
            ' Only changed paths are applied, so unchanged paths add no work to the context.
            For Each item As RulePathItem In m_RulePaths
                If item.HasChanges Then
                    item.ApplyUpdates(ctx)
                    madeChanges = True
                    'Any change to the path and include text boxes needs to invalidate the preview
                    m_AskForPreview = True
                End If
            Next
            ' When the caller supplied the context, saving and the update notification are left to
            ' the caller, even if changes were queued here.
            If madeChanges AndAlso PassedContext Is Nothing Then
                cSyncDBAccess.SaveChanges(ctx)
                Dim updType As TreeObjectItem.UpdateType = TreeObjectItem.UpdateType.Update
                ' The update type is chosen as Add in wizard mode, Delete for a deleted item, and
                ' Update otherwise. DbUpdateCompleted is called only outside wizard mode.
                If m_AsWizard Then
                    updType = TreeObjectItem.UpdateType.Add
                ElseIf IsDeleted Then
                    updType = TreeObjectItem.UpdateType.Delete
                End If
                If Not m_AsWizard Then DbUpdateCompleted(updType, False)
            End If
        Catch ex As Exception
            ' The exception is reported and then rethrown with its original stack. The Finally
            ' block still disposes an owned context and raises the notifications.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Throw
        Finally
            'if we were not given a database context to save changes to, dispose the context here
            If PassedContext Is Nothing AndAlso ctx IsNot Nothing Then
                ctx.Dispose()
            End If
            ' These notifications fire on every exit, including the deleted, validation-error and
            ' exception paths, so bound views refresh the name and change state.
            OnPropertyChanged("RuleName", True, False)
            OnPropertyChanged("HasChanges", True, False)
            cSPI.MELRADEXExit(lMethodPntr)
        End Try
    End Sub

#End Region 'Public Methods

End Class
End Namespace
