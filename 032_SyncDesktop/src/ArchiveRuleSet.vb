' Keeps an observable in-memory list of archive rules read from the database, and re-raises
' changes to single rules and to the list as two class-level events. The constructor loads the
' rows ordered by name, wraps each in an item and subscribes to its two change events. It then
' deletes and drops any rule that has no intervals. New rules get a generated unique name; deleted
' rules are removed from the database and the list; UpdateDatabase asks every item to write
' itself. Every item added to the list is subscribed, and every item removed is unsubscribed and
' disposed.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data
Imports System.Reflection
Imports WelreRix
Imports LandaRia.MELRADEXBase
Imports SyncSQLDBLib
Imports SyncObjSecurityLib
Imports QuaroTo
Imports SyncCommonLib


Namespace SyncDesktop
Public Class ArchiveRuleSet
    Implements IDisposable
    Const ModuleName As String = "ArchiveRuleSet"

    ''' <summary>
    ''' WithEvents lets m_Rules_CollectionChanged attach through Handles, so every add, remove or
    ''' clear raises ArchiveRuleChanged.
    ''' </summary>
    Private WithEvents m_Rules As New ObservableCollection(Of ArchiveRuleItem)

    ''' <summary>
    ''' Returns the live collection itself, so bindings see later changes; items added through it
    ''' directly get no handlers from this class.
    ''' </summary>
    Public ReadOnly Property ArchiveRules As ObservableCollection(Of ArchiveRuleItem)
        Get
            Return Me.m_Rules
        End Get
    End Property

#Region "Database Interface Routines"

    ''' <summary>
    ''' Rebuilds the list from scratch while holding the shared LockTables mutex, which the Finally
    ''' always releases.
    ''' </summary>
    Private Sub LoadRules()
        Dim ProcName As String = "LoadRules"

        Dim EnterExitTraceLevel As Integer
        EnterExitTraceLevel = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName, EnterExitTraceLevels.Function)

        Try
            Globals.cSyncCommon.LockTables.WaitOne()

            ' Old items are unsubscribed and disposed before Clear so they cannot keep raising
            ' events into this set.
            For Each Rule As ArchiveRuleItem In Me.m_Rules
                RemoveHandler Rule.PropertyChanged, AddressOf Me.RuleItem_PropertyChanged
                RemoveHandler Rule.ArchiveRuleIntervalChanged, AddressOf Me.RuleIntervalItem_PropertyChanged
                Rule.Dispose()
            Next Rule
            Me.m_Rules.Clear()

            ' AsNoTracking reads rows as detached snapshots; each row is only used to construct an
            ' ArchiveRuleItem.
            Using db As SureSyncEntities = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Dim rows As List(Of ArchiveRule) = EntityHelper.ExecuteLinqQuery(Of List(Of ArchiveRule))(
                function() (From r As SyncSQLDBLib.ArchiveRule In db.ArchiveRules.AsNoTracking() Order By r.ArchiveRuleName Select r).ToList(), "RuleRows")

                For Each row As ArchiveRule In rows
                    Dim RuleItem As New ArchiveRuleItem(row)
                    AddHandler RuleItem.PropertyChanged, AddressOf Me.RuleItem_PropertyChanged
                    AddHandler RuleItem.ArchiveRuleIntervalChanged, AddressOf Me.RuleIntervalItem_PropertyChanged
                    Me.m_Rules.Add(RuleItem)
                Next row

                ' Remove any rules that dont have any intervals (Corrupt rules)

                For i As Integer = Me.m_Rules.Count - 1 To 0 Step -1
                    ' The loop walks backwards so RemoveAt never shifts an index still to be
                    ' visited. For example, with three rules where indexes 1 and 2 have no
                    ' intervals, 2 is removed and then 1, and index 0 is kept.
                    If Me.m_Rules(i).NumIntervals = 0 Then
                        ' Rule is not correct so we should delete it
                        Me.m_Rules(i).DeleteRule()
                        RemoveHandler Me.m_Rules(i).PropertyChanged, AddressOf Me.RuleItem_PropertyChanged
                        RemoveHandler Me.m_Rules(i).ArchiveRuleIntervalChanged, AddressOf Me.RuleIntervalItem_PropertyChanged
                        Me.m_Rules(i).Dispose()
                        Me.m_Rules.RemoveAt(i)
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Errors are reported, not rethrown, so the list can be left partly loaded.
            Call Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            Call SPICommonSource.cSPI.MELRADEXExit(EnterExitTraceLevel)
            Globals.cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Removes a rule from the database & from the rule collection
    ''' </summary>
    ''' <param name="ArchiveRule"></param>
    ''' <remarks></remarks>
    Friend Sub DeleteArchiveRule(ByVal ArchiveRule As ArchiveRuleItem)
        ' The database delete runs first; if it throws, the item stays in the list with its
        ' handlers attached. This method does not take LockTables.
        Dim ProcName As String = "DeleteArchiveRule"

        Dim EnterExitTraceLevel As Integer
        EnterExitTraceLevel = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName, EnterExitTraceLevels.Function)

        Try
            ' Remove the entry in the database
            ArchiveRule.DeleteRule()

            ' Remove the item from the collection
            RemoveHandler ArchiveRule.PropertyChanged, AddressOf Me.RuleItem_PropertyChanged
            RemoveHandler ArchiveRule.ArchiveRuleIntervalChanged, AddressOf Me.RuleIntervalItem_PropertyChanged
            ' Remove raises CollectionChanged, which surfaces as ArchiveRuleChanged.
            m_Rules.Remove(ArchiveRule)
            ArchiveRule.Dispose()
        Catch ex As Exception
            Call Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            Call SPICommonSource.cSPI.MELRADEXExit(EnterExitTraceLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Linear search by id that returns the first match, or Nothing when no rule has that id.
    ''' </summary>
    Default ReadOnly Property Item(ByVal RuleId As System.Guid) As ArchiveRuleItem
        Get
            Dim Rule As ArchiveRuleItem = Nothing

            For Each r As ArchiveRuleItem In Me.m_Rules
                If r.ArchiveRuleId = RuleId Then
                    Rule = r
                    Exit For
                End If
            Next r
            Return Rule
        End Get
    End Property

    Public Function NewRule() As ArchiveRuleItem
        Dim ProcName As String = "NewRule"

        Dim EnterExitTraceLevel As Integer
        EnterExitTraceLevel = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName, EnterExitTraceLevels.Function)

        Try
            Globals.cSyncCommon.LockTables.WaitOne()
            ' Now i have to ensure the Rule name is unique - we want to find an not existing name i.e LocationCount + 1 or +2 
            Dim Count As Integer
            Dim ArchiveRuleName As String
' Count is declared above the label, so the GoTo does not reset it. Given existing "New Archive
' Rule 1" and "new archive rule 2", Count 1 and 2 match case-insensitively and restart the search,
' and Count 3 gives "New Archive Rule 3".
SearchList:
            Do
                Count += 1
                ArchiveRuleName = String.Format("New Archive Rule {0}", Count)
                For Each existingRule As ArchiveRuleItem In m_Rules
                    If existingRule.ArchiveRuleName.ToUpperInvariant = ArchiveRuleName.ToUpperInvariant Then
                        'Need a new name
                        GoTo SearchList
                    End If
                Next existingRule
                ' If we get here it didnt match anything so we can use it as a new name
                Exit Do
            Loop
            ' We have a new unique name 
            Dim Rule As New ArchiveRuleItem(Guid.NewGuid, ArchiveRuleName, ElvaVo.MFTEnums.ArchiveRuleInterval_Flags.IntervalFlag_Days)
            ' Subscribes the same way LoadRules does, so changes to the new item are forwarded.
            AddHandler Rule.PropertyChanged, AddressOf Me.RuleItem_PropertyChanged
            AddHandler Rule.ArchiveRuleIntervalChanged, AddressOf Me.RuleIntervalItem_PropertyChanged
            m_Rules.Add(Rule)
            NewRule = Rule
        Catch ex As Exception
            ' Unlike the other methods, failures here propagate to the caller after the mutex is
            ' released.
            Throw
        Finally
            Call SPICommonSource.cSPI.MELRADEXExit(EnterExitTraceLevel)
            Globals.cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Function

    ''' <summary>Writes all the changed rules to the database </summary>
    ''' <remarks>Returns true if successful</remarks>
    Friend Function UpdateDatabase() As Boolean
        Dim ProcName As String = "UpdateDatabase"

        Dim EnterExitTraceLevel As Integer

        Try
            EnterExitTraceLevel = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName, EnterExitTraceLevels.Function)
            Globals.cSyncCommon.LockTables.WaitOne()

            UpdateDatabase = True
            ' Every rule is written even after one fails. The result is False if any write returns
            ' False or an exception occurs.
            For Each Rule As ArchiveRuleItem In m_Rules
                If Not Rule.WriteArchiveRule Then
                    UpdateDatabase = False
                End If
            Next Rule
        Catch ex As Exception
            UpdateDatabase = False
            Call Globals.g_WPFThemes.DebugNotify(ex)
        Finally
            Call SPICommonSource.cSPI.MELRADEXExit(EnterExitTraceLevel)
            Globals.cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Function

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False takes the full cleanup path that detaches and disposes the items.
        Dispose(False)
        GC.SuppressFinalize(Me) 'No need for Finalize
    End Sub

    ' Destructor
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Dim ProcName As String = "Destructor"

        Dim EnterExitTraceLevel As Integer
        ' With FromFinalize True, the method only logs a message, and only when the tracing source
        ' is initialized. It never touches the items then.
        If FromFinalize Then
            If SPICommonSource.IsSPICommonInitialized Then
                SPICommonSource.cSPI.cMELRADEXLog.InsertMsg("ArchiveRuleSet.Finalize called", True, True)
            End If
        Else
            EnterExitTraceLevel = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName, EnterExitTraceLevels.Function)
            Try
                ' Destruction code here
                For Each Rule As ArchiveRuleItem In Me.m_Rules
                    RemoveHandler Rule.PropertyChanged, AddressOf Me.RuleItem_PropertyChanged
                    RemoveHandler Rule.ArchiveRuleIntervalChanged, AddressOf Me.RuleIntervalItem_PropertyChanged
                    Rule.Dispose()
                Next Rule
                Me.m_Rules.Clear()
            Catch ex As Exception
                Call Globals.g_WPFThemes.DebugNotify(ex)
            Finally
                Call SPICommonSource.cSPI.MELRADEXExit(EnterExitTraceLevel)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rules are loaded as soon as the set is created. LoadRules reports its own errors, so this
    ''' Catch sees only failures raised outside its Try.
    ''' </summary>
    Public Sub New()
        Dim ProcName As String = MethodBase.GetCurrentMethod.Name

        Dim EnterExitTraceLevel As Integer

        Try
            EnterExitTraceLevel = SPICommonSource.cSPI.MELRADEXEnter(ModuleName & "." & ProcName, EnterExitTraceLevels.Function)
            Me.LoadRules()
        Catch ex As System.Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            Throw
        Finally
            Call SPICommonSource.cSPI.MELRADEXExit(EnterExitTraceLevel)
        End Try
    End Sub

    Public Event ArchiveRuleChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    ''' <summary>
    ''' Forwards an item's property change unchanged, keeping the item as sender.
    ''' </summary>
    Private Sub RuleItem_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent ArchiveRuleChanged(sender, e)
    End Sub
    Public Event ArchiveRuleIntervalChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    ''' <summary>
    ''' Forwards interval changes separately, so listeners can tell interval edits apart from edits
    ''' to the rule's own fields.
    ''' </summary>
    Private Sub RuleIntervalItem_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent ArchiveRuleIntervalChanged(sender, e)
    End Sub
    ''' <summary>
    ''' List changes are raised with the collection as sender and Nothing as the event args, so
    ''' ArchiveRuleChanged handlers must allow a null e.
    ''' </summary>
    Private Sub m_Rules_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles m_Rules.CollectionChanged
        RaiseEvent ArchiveRuleChanged(sender, Nothing)
    End Sub

End Class

End Namespace
