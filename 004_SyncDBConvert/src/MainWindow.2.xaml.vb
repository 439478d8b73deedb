' Converts a legacy database into the new sync database in two phases: first a chain of Convert
' steps runs against the legacy connection, then a single data context adds the gathered rows
' table by table. Each table is saved on its own before the next one starts, so referenced rows
' such as folders, schedules, servers, agent configs and jobs are committed before the rows that
' point to them. Skip sets for relations and schedules filter out orphaned rows at save time.
' Progress goes to status messages, and the run ends with a success or failure alert.
Imports System.Data
Imports LandaRia
Imports GalbeTec
Imports SPIEnumLib
Imports SPIDBLib
Imports ElvaVo
Imports SyncDBLib
Imports SyncSQLDBLib
Imports ValriRiaLib
Imports SPIStdBaseWLib
Imports SPILicenseLib
Imports System.Windows.Markup

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs the whole conversion on the caller's thread. Any exception from a conversion step or a
    ''' save is caught here, so callers never see it. Success is reported only if every step and
    ''' every save finished.
    ''' </summary>
    Private Sub ConvertDatabase()
        ' The key from the trace enter call is handed back to the exit call in Finally, so each
        ' entry is paired with an exit whether or not the conversion throws.
        Dim nTraceKey As Integer = cSPI.MELRADEXEnter("MainWindow.ConvertDatabase")
        ' Stays False unless the last statement of the Try block runs, so any exception leads to
        ' the failure alert in Finally.
        Dim bDbConverted As Boolean = False
        Try
            SetStatusMessage("Database conversion started.")
            ' Records the UTC start time in a shared field before any legacy data is read.
            g_DBCopyStart = DateTime.UtcNow
            '   Attach to the legacy database
            cAdoNet.OpenDatabase()

            '   Convert each of the elements in turn
            ConvertDesktopFolders()
            ' All Convert calls run before the new database context is opened. Nothing is written
            ' to the new database until every one of them returns, and an exception in any of them
            ' skips the whole save phase.
            ConvertPriorityDefinitions()
            ConvertServers()
            ConvertAgentConfigs()
            ConvertAgentAdapters()
            ConvertAgentConnections()
            ConvertArchiveRules()
            ConvertArchiveRuleIntervals()
            ConvertSmtpProfiles()
            ConvertAlertDefns()
            ConvertAlertFilters()
            ConvertFtpProfiles()
            ConvertMonitorIntervals()
            ConvertSchedules()
            ConvertRelationRoots()
            ConvertRootPaths()
            ConvertRules()
            ConvertJobDefinitions()
            ConvertSecurity()
            ConvertControlTable()

            '   Save the converted data
            BusyTaskMessage = "Saving new database records..."
            ' Clears the progress text so the busy display shows only the saving task.
            BusyProgressMessage = ""
            ' One context serves every table below and is disposed at End Using, even when a save
            ' throws part way through.
            Using cDB = g_cSyncDB.CreateDBContext
                '   DesktopFolder must come first
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding DesktopFolders", True, True)
                End If
                ' Count is an Integer used as a Boolean, so zero skips the block and any positive
                ' count enters it. The same test guards every table below.
                If m_MigratedDesktopFolders.Count Then
                    cDB.DesktopFolders.AddRange(m_MigratedDesktopFolders)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Remove all predefined priority definitions
                If m_MigratedPriorityDefinitions.Count Then
                    ' Only the default rows whose RelationPriority and StatisticPriority pair
                    ' matches a migrated definition are removed. Defaults with other pairs stay in
                    ' place.
                    cSPI.cMELRADEXLog.InsertMsg("Removing default PriorityDefinitions.", True, True)
                    ' Loads all existing definitions into memory once, so the matching inside the
                    ' loop runs over this list instead of querying the context again for each
                    ' migrated row.
                    Dim cDefPriority = cDB.PriorityDefinitions.Select(Function(d) d).ToList
                    For Each cPriority In m_MigratedPriorityDefinitions
                        ' For example, a migrated definition with RelationPriority 3 and
                        ' StatisticPriority 2 removes the first default row holding that same
                        ' pair. If no default row matches, nothing is removed.
                        Dim cRemove = cDefPriority.Where(Function(d) d.RelationPriority = cPriority.RelationPriority AndAlso d.StatisticPriority = cPriority.StatisticPriority).Select(Function(d) d).FirstOrDefault
                        If cRemove IsNot Nothing Then
                            cDB.PriorityDefinitions.Remove(cRemove)
                        End If
                    Next
                    ' The removals are saved before the migrated rows are added, so the deletes
                    ' are committed ahead of the inserts for the same priority pairs.
                    g_cSyncDB.SaveChanges(cDB)

                    '   Add the PriorityDefinitions
                    cSPI.cMELRADEXLog.InsertMsg("Adding PriorityDefinitions.", True, True)
                    cDB.PriorityDefinitions.AddRange(m_MigratedPriorityDefinitions)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add Schedules first
                If m_MigratedSchedules.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding Schedules.", True, True)
                    cDB.Schedules.AddRange(m_MigratedSchedules)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add MonitorIntervals, but skip intervals that are orphaned
                If m_MigratedIntervals.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding MonitorIntervals.", True, True)
                    ' Drops every interval whose ScheduleId is in m_ScheduleIdsToSkip. Intervals
                    ' whose schedule is not in the skip set pass through unchanged.
                    Dim cIntervals As List(Of MonitorInterval) = (From j In m_MigratedIntervals
                                                                  Where Not m_ScheduleIdsToSkip.Contains(j.ScheduleId)).Select(Function(j) j).ToList
                    cDB.MonitorIntervals.AddRange(cIntervals)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add Servers before they are referenced
                If m_MigratedServers.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding Servers.", True, True)
                    '   Convert old fully qualified server names to unqualified names when possible
                    If m_SourceDBVersion < 70 Then
                        ' The domain suffix is the host's fully qualified name with the computer
                        ' name cut off the front, upper-cased so the test below ignores case. For
                        ' example, "PC1.corp.local" with computer name "PC1" gives ".CORP.LOCAL",
                        ' leading dot included, so "FS2.corp.local" becomes "FS2". A host without a
                        ' domain suffix gives an empty suffix, and no name is changed.
                        Dim cDomainName As String = System.Net.Dns.GetHostEntry("localhost").HostName.Substring(SPIStdBaseWLib.MachineName.LocalMachine.ComputerName.Length).ToUpperInvariant
                        For Each cServer In m_MigratedServers.Values
                            ' A server is renamed only when the suffix is non-empty, its
                            ' upper-cased name ends with that suffix, and bit 64 of its Flags is
                            ' clear. Servers with that bit set keep their full name.
                            If (cDomainName.Length > 0) AndAlso (cServer.ServerName.ToUpperInvariant.EndsWith(cDomainName)) AndAlso ((cServer.Flags And 64) = 0) Then
                                ' Cuts the suffix off the original-case name. Because the suffix
                                ' includes its leading dot, the dot is removed too.
                                Dim cName As String = cServer.ServerName.Substring(0, cServer.ServerName.Length - cDomainName.Length)
                                ' FirstOrDefault on a Boolean query gives False when no server
                                ' already has the short name. Only then is the rename applied;
                                ' otherwise the full name is kept and the user is told about the
                                ' conflict.
                                If Not (From s In m_MigratedServers.Values Where s.ServerName = cName Select (True)).FirstOrDefault Then
                                    cServer.ServerName = cName
                                Else
                                    Dim sMsg As String = ""
                                    sMsg &= String.Format("The Server Name='{0}' cannot be used. ", cServer.ServerName)
                                    sMsg &= "You must use the unqualified computer name, which is already defined and conflicts. You must replace the server reference to this machine when the conversion is complete. "
                                    SetStatusMessage(sMsg)
                                    g_WPFThemes.DisplayAlert(sMsg)
                                End If
                            End If
                        Next
                    End If

                    ' All servers are added after the renaming pass, including any whose shorter
                    ' name was refused.
                    cDB.Servers.AddRange(m_MigratedServers.Values)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add AgentConfigs before AgentAdapters reference them
                If m_MigratedAgentConfigs.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding AgentConfigs.", True, True)
                    cDB.AgentConfigs.AddRange(m_MigratedAgentConfigs.Values)
                    ' Any generated configs are added next to the migrated ones and committed in
                    ' the same save, before the adapters that follow.
                    If m_GeneratedConfigs.Count Then
                        cDB.AgentConfigs.AddRange(m_GeneratedConfigs)
                    End If
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add AgentAdapters before AgentConnections
                If m_ConvertedAgentAdapters.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding AgentAdapters.", True, True)
                    cDB.AgentAdapters.AddRange(m_ConvertedAgentAdapters)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add AgentConnections
                If m_MigratedAgentConnections.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding AgentConnections.", True, True)
                    cDB.AgentConnections.AddRange(m_MigratedAgentConnections)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add ArchiveRules before adding RelationJobs
                If m_MigratedArchiveRules.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding ArchiveRules.", True, True)
                    cDB.ArchiveRules.AddRange(m_MigratedArchiveRules.Values)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add ArchiveRuleIntervals before adding RelationJobs
                If m_MigratedArchiveRuleIntervals.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding ArchiveRuleIntervals.", True, True)
                    cDB.ArchiveRuleIntervals.AddRange(m_MigratedArchiveRuleIntervals)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add SmtpProfiles before adding alerts
                If m_MigratedSmtpProfiles.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding SMTPProfiles.", True, True)
                    cDB.SmtpProfiles.AddRange(m_MigratedSmtpProfiles)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add AlertDefns before RelationJobs
                If m_MigratedAlertDefns.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding AlertDefns.", True, True)
                    cDB.AlertDefns.AddRange(m_MigratedAlertDefns)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add AlertFilters before RelationJobs
                If m_MigratedAlertFilters.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding AlertFilters.", True, True)
                    cDB.AlertFilters.AddRange(m_MigratedAlertFilters)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add FtpProfiles before RelationJobs
                If m_MigratedFtpProfiles.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding FTPProfiles.", True, True)
                    cDB.FtpProfiles.AddRange(m_MigratedFtpProfiles)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add RelationJobs before RelationRules and RootPaths, but skip jobs that are orphaned
                '   and groups that merge to either ancestors or descendants
                If m_MigratedJobs.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding RelationJobs.", True, True)

                    ' Jobs whose RelationId is in m_RelationIdsToSkip are left out. The same
                    ' filter is applied to root paths, relation rules, rule paths and security, so
                    ' rows that belong to a dropped relation are dropped as well.
                    Dim cJobs As List(Of RelationJob) = (From j In m_MigratedJobs.Values
                                                Where Not m_RelationIdsToSkip.Contains(j.RelationId)).Select(Function(j) j).ToList

                    cDB.RelationJobs.AddRange(cJobs)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add RootPaths after RelationJobs
                If m_MigratedRootPaths.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding RootPaths.", True, True)

                    Dim cRoots As List(Of RootPath) = (From j In m_MigratedRootPaths.Values
                                                Where Not m_RelationIdsToSkip.Contains(j.RelationId)).Select(Function(j) j).ToList

                    cDB.RootPaths.AddRange(cRoots)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add RelationRules after RelationJobs
                If m_MigratedRelationRules.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding RelationRules.", True, True)

                    ' Filters relation rules by the same relation skip set before saving.
                    Dim cRoots As List(Of RelationRule) = (From j In m_MigratedRelationRules.Values
                                                Where Not m_RelationIdsToSkip.Contains(j.RelationId)).Select(Function(j) j).ToList

                    cDB.RelationRules.AddRange(cRoots)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add RelationRulePaths after parent rows
                If m_MigratedRulePaths.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding RelationRulePaths.", True, True)

                    ' Rule paths are filtered by their own RelationId and saved after the rules.
                    Dim cRoots As List(Of RelationRulePath) = (From j In m_MigratedRulePaths
                                                Where Not m_RelationIdsToSkip.Contains(j.RelationId)).Select(Function(j) j).ToList

                    cDB.RelationRulePaths.AddRange(cRoots)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add JobDefinitions after  AlertDefns, RelationJobs, ArchiveRules and ArchiveRuleIntervals
                If m_MigratedJobDefinitions.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding JobDefinitions.", True, True)
                    ' Added without filtering, after the alert, job, archive rule and archive
                    ' interval tables they follow have been saved.
                    cDB.JobDefinitions.AddRange(m_MigratedJobDefinitions)
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add SecurityDefns after RelationJobs
                If m_MigratedSecurity.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding SecurityDefns.", True, True)

                    ' The first filter removes security rows for skipped relations. The loop below
                    ' then applies the folder, schedule and job checks.
                    Dim cSecurities As List(Of SecurityDefn) = (From j In m_MigratedSecurity
                                                Where Not m_RelationIdsToSkip.Contains(j.RelationId)).Select(Function(j) j).ToList

                    '   Only add security whose folder, schedule and relation were migrated
                    For Each cSecurity In cSecurities
                        ' A row is kept only if its DesktopFolderId matches a migrated folder. For
                        ' example, a row with folder 5, ScheduleId 0 and RelationId 12 is added
                        ' when folder 5 was migrated and 12 is a migrated job key.
                        If (From f In m_MigratedDesktopFolders Where f.DesktopFolderId = cSecurity.DesktopFolderId Select (True)).FirstOrDefault Then
                            ' The Integer ScheduleId is used as a Boolean, so any non-zero value
                            ' means a schedule is referenced and must match a migrated schedule.
                            ' If that same row had ScheduleId 9 and schedule 9 was not migrated,
                            ' it is skipped.
                            If (cSecurity.ScheduleId) Then
                                If Not (From s In m_MigratedSchedules Where s.ScheduleId = cSecurity.ScheduleId Select (True)).FirstOrDefault Then
                                    Continue For
                                End If
                            End If
                            ' A RelationId of zero means no relation is referenced, so the row is
                            ' added without a job check.
                            If (cSecurity.RelationId = 0) OrElse m_MigratedJobs.ContainsKey(cSecurity.RelationId) Then
                                cDB.SecurityDefns.Add(cSecurity)
                            End If
                        End If
                    Next
                    ' The rows from the loop are saved together. The save still runs even if no
                    ' row passed the checks.
                    g_cSyncDB.SaveChanges(cDB)
                End If

                '   Add SPI_Control rows
                If m_MigratedControlRows.Count Then
                    cSPI.cMELRADEXLog.InsertMsg("Adding SPI_Controls.", True, True)
                    For Each cSetting In m_MigratedControlRows
                        '   Detect if the item name was already inserted and update it instead
                        Dim cRow As MELRADEX_Control = (From c In cDB.MELRADEX_Controls Where c.ItemName = cSetting.ItemName Select (c)).FirstOrDefault
                        If cRow IsNot Nothing Then
                            ' The copied fields replace the stored values. ItemName and any fields
                            ' not listed here keep what the new database already held.
                            cRow.AlterDate = cSetting.AlterDate
                            cRow.AlterUser = cSetting.AlterUser
                            cRow.BigIntValue = cSetting.BigIntValue
                            cRow.CurrencyValue = cSetting.CurrencyValue
                            cRow.DateValue = cSetting.DateValue
                            cRow.FloatValue = cSetting.FloatValue
                            cRow.ItemDescription = cSetting.ItemDescription
                            cRow.StringValue = cSetting.StringValue
                        Else
                            ' Settings with an ItemName that is not found are inserted as new
                            ' rows.
                            cDB.MELRADEX_Controls.Add(cSetting)
                        End If
                    Next
                    g_cSyncDB.SaveChanges(cDB)
                End If
            End Using

            '   Display a warning after a monitor upgrade
            If m_MonitorUpgrade Then
                ' Runs after the context has been disposed, so the warning appears only once every
                ' table has saved without error.
                Dim sMsg As String = "Your new database contains Real-Time Monitors. "
                sMsg &= "You must use a Communications Agent on each machine referenced by a Real-Time Monitor and only local paths are permitted. "
                sMsg &= "Please review the Jobs used by your Real-Time Monitors. "
                If m_MonitorHeld Then
                    ' Added only when monitors were put on hold, separated from the rest of the
                    ' message by a blank line.
                    sMsg &= $"{Environment.NewLine}{Environment.NewLine}All Real-Time Monitors have been altered to a 'Hold' status to prevent them from running until your complete your review. "
                End If
                g_WPFThemes.DisplayAlert(sMsg)
            End If
            SetStatusMessage("Database conversion Complete.")
            ' Reached only if the convert steps, every save and the monitor warning all completed.
            bDbConverted = True
        Catch ex As Exception
            ' The exception is handled here and not rethrown. The outcome shows only through the
            ' flag checked in Finally.
            SPI_AssertNotify(ex)
        Finally
            ' Runs on both success and failure, so the busy message never stays on screen after
            ' the conversion.
            BusyTaskMessage = ""
            If bDbConverted Then
                g_WPFThemes.DisplayAlert("Your SureSync database upgrade completed.")
            Else
                ' On failure the partly filled new database is left in place. Earlier tables may
                ' already be saved, because each table is committed on its own, and the alert
                ' tells the user not to use it.
                g_WPFThemes.DisplayAlert("Your upgrade failed. The SureSync database that was created must not be used and should be deleted. ")
            End If
            cSPI.MELRADEXExit(nTraceKey)
        End Try
    End Sub

End Class
