Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Effects
Imports LandaRia
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls

Namespace SyncLog
Partial Public Class SyncLog
    Inherits RadRibbonWindow

#Region "FIELDS"

    ''' <summary>
    ''' SwitchDatabase resets this event and waits on it after running RefreshJobList.
    ''' </summary>
    Private m_RefreshJobListExited As System.Threading.ManualResetEvent

#End Region

#Region "WPF CONTROL DECLARATIONS"

#End Region

#Region "METHODS"

    Private Sub MRUDatabaseUpdate()
        Dim SPI_hndl As Integer
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            SPI_hndl = cSPI.MELRADEXEnter("MainWindow.MRUDatabaseUpdate", MELRADEXBase.EnterExitTraceLevels.Standard)

            ' First update the in-memory list
            Dim i, j As Integer

            Dim currentDbItem As New MRUDbItem
            currentDbItem.IsSQL = True
            currentDbItem.Register1 = cSyncDBAccess.Register1
            currentDbItem.Register2 = cSyncDBAccess.Register2
            currentDbItem.SqlDbName = cSyncDBAccess.SQLDatabaseName
            currentDbItem.SQLServerName = cSyncDBAccess.SQLServerName
            currentDbItem.SQLFailServer = cSyncDBAccess.SQLFailoverPartner

            ' FIRST: UPDATE IN-MEMORY LIST OF MRUs
            i = DbMRUList.IndexOf(currentDbItem)
            If i <> -1 Then

                ' Existing item in DBMRU list. Pull it up to the top of the list to indicate it was
                '  most recently used, or decrement the order of db's that were already higher up...
                With DbMRUList.Item(i)
                    If .MRUOrder = 1 Then
                        ' Exit Try skips the view refresh and the registry write, but the schedule
                        ' and job lists below are still reloaded because they sit in a separate
                        ' Try.
                        Exit Try                        ' current database is already at the top of the MRU list
                    Else

                        ' increment order of all items in the list that are above this item in the list
                        '  (Lower number = higher up in the list)
                        For j = 0 To DbMRUList.Count - 1
                            ' Only items above the selected one move down, so the ranks stay
                            ' contiguous. Moving rank 4 to the top makes 1,2,3 into 2,3,4, while 5
                            ' and 6 stay as they are. Rank 0 items are unranked and are never
                            ' shifted.
                            If DbMRUList(j).MRUOrder <> 0 AndAlso _
                               DbMRUList(j).MRUOrder < .MRUOrder Then

                                DbMRUList(j).MRUOrder = DbMRUList(j).MRUOrder + 1
                            End If
                        Next

                        ' And now set the order of the MRU item to one (top) in the list
                        .MRUOrder = 1
                    End If
                End With


            Else                ' it's not already in the list. Add it to the list

                ' And increment the order of all items already in the list
                currentDbItem.MRUOrder = 1
                Dim deletedLastMRU As MRUDbItem = Nothing
                Dim dbItem As MRUDbItem

                ' A new item pushes every ranked item down one. The item at rank 6 drops off, so
                ' at most six ranked entries are kept.
                For Each dbItem In DbMRUList
                    If dbItem.MRUOrder <> 0 Then
                        If dbItem.MRUOrder = 6 Then
                            deletedLastMRU = dbItem
                        Else
                            dbItem.MRUOrder = dbItem.MRUOrder + 1
                        End If
                    End If
                Next dbItem
                DbMRUList.Add(currentDbItem)

                ' The dropped item is removed after the loop because removing it inside the For
                ' Each would break the enumeration.
                If Not deletedLastMRU Is Nothing Then
                    DbMRUList.Remove(deletedLastMRU)
                End If
            End If

            ' Refresh the MRU list view so the display is updated
            CType(Me.Resources("dbMRUView"), CollectionViewSource).View.Refresh()

            ' SECONDLY: UPDATE THE REGISTRY
            ' Open the registry MRU keys for save. If the subkey doesn't exist yet create it...
            ' Everytime a DB is selected, need to insert at the top of the list and adjust everything that was already
            '  in the lists
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options", True)
            ' If the Options key cannot be opened or created, an error is raised and handled by
            ' the Catch below.
            If regKey Is Nothing Then
                regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options")
                If regKey Is Nothing Then
                    cSPI.MELRADEX_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\Options", False, -1, False, MELRADEXBase.EventSeverity.None, MELRADEXBase.EventCategory.None, Nothing, "")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            ' UPDATE DBMRU list in registry
            Dim iMaxUsedMruOrder As Integer = 0
            Dim dbCheckItem As MRUDbItem

            For Each dbCheckItem In DbMRUList
                If dbCheckItem.MRUOrder <> 0 AndAlso Not dbCheckItem.IsSeparator Then
                    Dim sMruFilename As String = dbCheckItem.JetPath

                    If dbCheckItem.IsSQL Then
                        ' With a failover server the name is "[server|failover]db" with no space.
                        ' Without one it is "[server] db". "|Register1|Register2" is appended only
                        ' when Register1 is non-empty.
                        If Len(dbCheckItem.SqlFailServer) > 0 Then
                            sMruFilename = String.Format("[{0}|{1}]{2}", dbCheckItem.SQLServerName, dbCheckItem.SqlFailServer, dbCheckItem.SqlDbName)
                        Else
                            sMruFilename = "[" & dbCheckItem.SQLServerName & "] " & dbCheckItem.SqlDbName
                        End If
                        If Len(dbCheckItem.Register1) > 0 Then
                            sMruFilename &= "|" & dbCheckItem.Register1 & "|" & dbCheckItem.Register2
                        End If
                    End If
                    ' Value names are zero-based: rank 1 is stored as DBMRU0 and rank 6 as DBMRU5.
                    regKey.SetValue("DBMRU" & (dbCheckItem.MRUOrder - 1).ToString, sMruFilename)
                    If dbCheckItem.MRUOrder > iMaxUsedMruOrder Then
                        iMaxUsedMruOrder = dbCheckItem.MRUOrder
                    End If
                End If
            Next

            ' This clears stale values left from a longer list. With ranks up to 3, it deletes
            ' DBMRU3 through DBMRU6. Passing False means a missing value is not an error.
            If iMaxUsedMruOrder < 6 Then
                ' Delete any MRU items all the way up to the maximum of MRUDB_MAX
                For i = iMaxUsedMruOrder + 1 To 7
                    regKey.DeleteValue("DBMRU" & (i - 1).ToString, False)
                Next
            End If

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' The key is closed even when the Try exits early.
            If regKey IsNot Nothing Then
                regKey.Close()
                regKey = Nothing
            End If
        End Try

        ' POPULATE THE SCHEDULE & MONITOR LISTS
        Try
            Using dctx = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim query = From s In dctx.Schedules
                            Order By s.ScheduleName
                            Select New ScheduleNameListItem With {.ScheduleId = s.ScheduleId, .ScheduleName = s.ScheduleName}

                ' Update the lookup dictionaries used by the converter class to translate Schedule, Monitor and Job ID's to text

                g_ScheduleNameDictionary = query.ToDictionary(Function(x) x.ScheduleId)

                dim lstscheduleNames = new System.Collections.Generic.List(Of ScheduleNameListItem)(g_ScheduleNameDictionary.Values)
                ' ID 0 is the no-filter entry placed first in the list.
                lstScheduleNames.Insert(0,
                    New ScheduleNameListItem() With
                                {.ScheduleName = " <Do not filter by Schedule or Monitor>", .ScheduleId = 0})
                CType(Me.Resources("SchedulesView"), CollectionViewSource).Source = lstscheduleNames
                cmbJobNameFilter.SelectedIndex = 0


                ' Next, the list of relation names
                Dim jobQuery = From j In dctx.RelationJobs
                               Order By j.RelationName
                               Select New JobNameListItem With {.RelationId = j.RelationId, .RelationName = j.RelationName}

                ' Update the lookup dictionaries used by the converter class to translate Schedule, Monitor and Job ID's to text
                g_JobNameDictionary = jobQuery.ToDictionary(Function(x) x.RelationId)

                ' This is a left join filtered to rows with no JobDefinitions match, so the filter
                ' offers only relations without a job definition. The lookup dictionary above
                ' still holds every relation, so any ID can be translated.
                dim lstRelationNames = (From j In dctx.RelationJobs
                                        From sd In dctx.JobDefinitions.Where(Function(x) x.RelationId = j.RelationId).DefaultIfEmpty()
                                        Where sd Is Nothing
                                        Order By j.RelationName
                                        Select New JobNameListItem With {.RelationId = j.RelationId, .RelationName = j.RelationName}).ToList()
                lstRelationNames.Insert(0,
                    New JobNameListItem() _
                        With {.RelationName = " <Do not filter by Job Name>", .RelationId = 0})
                CType(Me.Resources("RelationsView"), CollectionViewSource).Source = lstRelationNames
                cmbRelationNameFilter.SelectedIndex = 0
            End Using
        Catch ex As System.Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            ' The trace handle is released here, after both Try blocks, so it closes once on every
            ' path, including the early Exit Try.
            cSPI.MELRADEXExit(SPI_hndl)
        End Try
    End Sub

    Private Sub SwitchDatabase(Optional NewSQLDBName As String = "", Optional NewSQLServer As String = "", Optional NewSQLFailServer As String = "", Optional Register1 As String = "", Optional Register2 As String = "")

        ' VERIFY THAT NEW DATABASE IS BOTH SYNC AND CURRENT SESSION COMPATIBLE
        Dim newOptionsHndl As Integer
        ' These start as empty strings and are filled before validation, so the Catch block can
        ' rebuild the previous connection even if a later step throws.
        Dim oldProduct As String = "", oldSQLServerName As String = "", _
            oldSQLFailoverPartner As String = "", oldRegister1 As String = "", oldRegister2 As String = ""
        Try
            newOptionsHndl = cSPI.MELRADEXEnter("MainWindow.SwitchDatabase", MELRADEXBase.EnterExitTraceLevels.Standard)
            ' This keeps the current execution ID so it can be reselected if the switch falls back
            ' to the old database.
            m_SelectedExecIdOnRefresh = g_ExecId
            oldProduct = cSyncDBAccess.SQLDatabaseName
            oldSQLServerName = cSyncDBAccess.SQLServerName
            oldSQLFailoverPartner = cSyncDBAccess.SQLFailoverPartner
            oldRegister1 = cSyncDBAccess.Register1
            oldRegister2 = cSyncDBAccess.Register2

            BusyTaskMessage = "Switching databases..."
            cSPI.MELRADEX_ErrClear()

            Dim valDBOptions As SyncSQLDB.ValidateDB_Options = SyncSQLDB.ValidateDB_Options.VALIDATE_DB_IGNORE_DB_VERSION
            ' An empty database name is validated with the DB version check ignored. A named
            ' database is validated by connecting to it.
            If Len(NewSQLDBName) > 0 Then
                valDBOptions = SyncSQLDB.ValidateDB_Options.VALIDATE_DB_CONNECT
            End If
            Dim mruDbItemForDbVal As New DbMRUItem With
                    {
                        .DatabaseName = NewSQLDBName,
                        .Register1 = Register1,
                        .Register2 = Register2,
                        .SQLInstanceName = NewSQLServer,
                        .SQLFailoverPartner = NewSQLFailServer
                    }
            Dim spiExcpt As MELRADEXException = cSyncDBAccess.ValidateDB(valDBOptions, mruDbItemForDbVal, Nothing)
            If spiExcpt IsNot Nothing Then
                cSPI.MELRADEXErr_Description = MELRADEXException.MELRADEX_ExceptionMessage(spiExcpt)
                ' Errors 1001 and -2147217842 show no alert. The code still falls through to
                ' restore the previous database.
                If cSPI.SPIErr_Number <> 1001 AndAlso _
                    cSPI.SPIErr_Number <> -2147217842 Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(4692) & vbCrLf & SPI_Msg(1871) & cSPI.SPIErr_Number & vbCrLf & cSPI.MELRADEXErr_Description, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                End If
            Else
                ' On success the saved exec ID is dropped, so the refresh does not try to reselect
                ' an execution from the old database.
                m_SelectedExecIdOnRefresh = -1
                Exit Try
            End If

            ' Reaching this point means the new database was rejected. The previous one is
            ' reconnected, and the window closes if that also fails.
            Dim mruDbItemForDbRestore = New DbMRUItem With
                                        {
                                            .DatabaseName = oldProduct,
                                            .Register1 = oldRegister1,
                                            .Register2 = oldRegister2,
                                            .SQLInstanceName = oldSQLServerName,
                                            .SQLFailoverPartner = oldSQLFailoverPartner
                                        }
            Dim spiExcptRestore = cSyncDBAccess.ValidateDB(SyncSQLDB.ValidateDB_Options.VALIDATE_DB_CONNECT, mruDbItemForDbRestore, Nothing)
            If spiExcptRestore IsNot Nothing Then
                g_WPFThemes.DisplayAlert(SPI_Msg(786) & MELRADEXException.MELRADEX_ExceptionMessage(spiExcptRestore) & vbCrLf & vbCrLf & _
                                             SPI_Msg(3184), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Me.Close()
            End If

        Catch ex As System.Exception
            ' An unexpected error during the switch also attempts to restore the old database
            ' before closing.
            cSyncCommon.DebugNotify("", MsgBoxStyle.OkOnly, True, "", "", ex)
            Try

                Dim mruDbItemForDbRestore = New DbMRUItem With
                                            {
                                                .DatabaseName = oldProduct,
                                                .Register1 = oldRegister1,
                                                .Register2 = oldRegister2,
                                                .SQLInstanceName = oldSQLServerName,
                                                .SQLFailoverPartner = oldSQLFailoverPartner
                                            }
                Dim spiExcptRestore = cSyncDBAccess.ValidateDB(SyncSQLDB.ValidateDB_Options.VALIDATE_DB_CONNECT, mruDbItemForDbRestore, Nothing)
                If spiExcptRestore IsNot Nothing Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(786) & MELRADEXException.MELRADEX_ExceptionMessage(spiExcptRestore) & vbCrLf & vbCrLf & _
                                                 SPI_Msg(3184), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Me.Close()
                    Exit Try
                End If
            Catch exRestore As System.Exception
                g_WPFThemes.DisplayAlert(SPI_Msg(786) & SPI_Msg(3184) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(exRestore), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Me.Close()
                Exit Try
            End Try
            Exit Try
        End Try

        Try
            ' UPDATE THE CURRENT SESSION DATABASE OPTIONS FILE PATH IN REGISTRY
            cSyncCommon.GetDatabaseGUID(True)

            ' REFRESH THE JOBLIST...reset schedule and monitor filter list combo
            BusyTaskMessage = "Switching databases..."
            ' The event is reset before the refresh, so WaitOne waits for this refresh and not for a
            ' signal left by an earlier one. This is the UI thread: Invoke runs RefreshJobList here
            ' before the wait (a queued one could not run while the wait blocks the thread).
            m_RefreshJobListExited.Reset()
            Dispatcher.Invoke(
                Sub()
                    RefreshJobList()
                End Sub)
            m_RefreshJobListExited.WaitOne()
            ' This runs only after the wait returns, so the MRU list and the filter lists are
            ' rebuilt after the job list refresh.
            MRUDatabaseUpdate()

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            ' The busy message is cleared on every path, including a failed switch.
            BusyTaskMessage = ""
            cSPI.MELRADEXExit(newOptionsHndl)
        End Try
    End Sub


    Private Sub SyncLog_Activated(sender As Object, e As EventArgs)

        ' This closes the window whenever it is activated after program termination has been
        ' requested.
        If cSPI.MELRADEX_TerminateProgram Then
            Me.Close()
        End If
    End Sub


#End Region

End Class
End Namespace
