' Wraps one archive rule row and its list of interval objects for a WPF view, loading the
' intervals from the database, tracking edits, and writing or deleting them. Rows are read through
' short-lived untracked database contexts, so saves and deletes attach the cached row to a fresh
' context. Property setters raise PropertyChanged and set ClassChanged, which WriteArchiveRule and
' CancelChanges clear. Each interval added here is subscribed to RuleInterval_PropertyChanged, and
' DeleteRule, DeleteInterval and Dispose unsubscribe and dispose each interval they remove. Writes
' and deletes run while holding the shared LockTables mutex.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Imports SPIComServiceSetLib
Imports LandaRia
Imports ElvaVo.MFTEnums
Imports WelreRix.EntityHelper

Imports SPIStdBaseWLib.SPIBaseW
Imports ValriRiaLib.ComConfigSettings
Imports SyncObjSecurityLib

Imports SyncCommonLib
Imports SyncCommonLib.SyncCommonDefs
Imports SyncSQLDBLib


Namespace SyncDesktop
Public Class ArchiveRuleItem : Implements IDisposable : Implements INotifyPropertyChanged

#Region "Local Variables"

  Private Const ModuleName = "ArchiveRuleItem"

#Region "Global Variables"

  ' Changed event
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#End Region

#Region "Public Interface"

#Region "Properties"

  ''' <summary>
  ''' WithEvents lets m_Intervals_CollectionChanged receive every add, remove, replace or clear on
  ''' this collection.
  ''' </summary>
  Private WithEvents m_Intervals As ObservableCollection(Of ArchiveRuleInterval) = New ObservableCollection(Of ArchiveRuleInterval)

  ''' <summary>
  ''' Returns the live collection. Items added directly through it are not wired to
  ''' RuleInterval_PropertyChanged; the constructor and NewRuleInterval do that wiring.
  ''' </summary>
  Public ReadOnly Property Intervals As ObservableCollection(Of ArchiveRuleInterval)
    Get
      Return m_Intervals
    End Get
  End Property

#End Region

#End Region

#Region "Internal Interface"

#Region "Constructor"

  ''' <summary>
  ''' Builds the item for an existing rule and loads its intervals in ascending IntervalEnd order.
  ''' Errors are reported through DebugNotify and not rethrown, so the caller may get an item with
  ''' only some intervals loaded.
  ''' </summary>
  Friend Sub New(ByVal RuleRow As ArchiveRule)

    Dim EnterLevel As Integer

    Try
      ' The level returned here is handed back to MELRADEXExit in Finally, so the pair stays
      ' balanced on every exit path.
      EnterLevel = cSPI.MELRADEXEnter("ArchiveRuleItem.LoadRule")

      m_ArchiveRuleRow = RuleRow

      If cSPI.cMELRADEXLog.LogIsActive Then
        cSPI.cMELRADEXLog.InsertMsg(m_ArchiveRuleRow.ToString)
      End If

      Using db = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)

        ' Go get the Archive Rule Interval rows
        Dim query = From r In db.ArchiveRuleIntervals.AsNoTracking
                    Where r.ArchiveRuleId = Me.m_ArchiveRuleRow.ArchiveRuleId
                    Order By r.IntervalEnd
                    Select r

        Dim RuleIntervalRows = ExecuteLinqQuery(Of List(Of SyncSQLDBLib.ArchiveRuleInterval))(Function() query.ToList, "RuleIntervalRows")

        For Each RuleIntervalRow In RuleIntervalRows

          Dim NewInterval As New ArchiveRuleInterval(RuleIntervalRow, False)

          AddHandler NewInterval.PropertyChanged, AddressOf RuleInterval_PropertyChanged

          m_Intervals.Add(NewInterval)
        Next

        If cSPI.cMELRADEXLog.LogIsActive Then
          cSPI.cMELRADEXLog.InsertMsg(ToString)
        End If
      End Using
    Catch ex As Exception
      Globals.g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterLevel)
    End Try

  End Sub

#End Region

#Region "Properties"

  Public ReadOnly Property ArchiveRuleId As Guid
    Get
      Return m_ArchiveRuleRow.ArchiveRuleId
    End Get
  End Property


  Public Property RecentVersions As Integer
    Get
      Return m_ArchiveRuleRow.RecentVersions
    End Get
    Set(value As Integer)
      If m_ArchiveRuleRow.RecentVersions <> value Then
        m_ArchiveRuleRow.RecentVersions = value

        OnPropertyChanged("RecentVersions")
        ClassChanged = True
      End If
    End Set
  End Property

  Public ReadOnly Property NumIntervals As Integer
    Get
      Return m_Intervals.Count
    End Get
  End Property

  ''' <summary>
  ''' The index is 1-based: Interval(1) returns m_Intervals(0), and Interval(NumIntervals) returns
  ''' the last item.
  ''' </summary>
  Default Public ReadOnly Property Interval(Index As Integer) As ArchiveRuleInterval
    Get
      Return m_Intervals(Index - 1)
    End Get
  End Property


#End Region

#End Region

#Region "Local Variables"

  Private m_ArchiveRuleRow As ArchiveRule
  ''' <summary>
  ''' True only for items built by the public constructor. WriteArchiveRule uses it to choose
  ''' between insert and update, and clears it after the first save.
  ''' </summary>
  Private m_IsNewArchiveRule As Boolean

  ''' <summary>
  ''' Raised with the interval as sender when an interval property changes, and with the collection
  ''' as sender and Nothing as arguments when the collection itself changes.
  ''' </summary>
  Public Event ArchiveRuleIntervalChanged(sender As Object, e As PropertyChangedEventArgs)

#End Region

#Region "Constructor"

  ''' <summary>
  ''' Creates an unsaved rule with no intervals. Unlike the loading constructor, errors here are
  ''' attached and rethrown.
  ''' </summary>
  Public Sub New(NewRuleId As Guid, NewArchiveRuleName As String, NewRecentVersions As Integer)

    Dim EnterLevel As Integer

    Try
      EnterLevel = cSPI.MELRADEXEnter("ArchiveRuleItem." & System.Reflection.MethodBase.GetCurrentMethod.Name)

      m_ArchiveRuleRow = New ArchiveRule

      With m_ArchiveRuleRow
        ' Retention is held in seconds: 30 × 86400 = 2592000, which ArchiveRetentionDays reads
        ' back as 30.
        .ArchiveRetention = 30 * 86400.0
        .ArchiveRuleId = NewRuleId
        .ArchiveRuleName = NewArchiveRuleName
        .Flags = 0
        .AlterDate = DateTime.UtcNow
        .AlterUser = UserAndMachineNames
        .RecentVersions = NewRecentVersions
      End With

      m_IsNewArchiveRule = True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterLevel)
    End Try

  End Sub

  ''' <summary>
  ''' Appends one interval that ends one unit past the current last interval, using that interval's
  ''' unit. Errors are only reported, and Nothing is returned if the new interval could not be
  ''' built.
  ''' </summary>
  Public Function NewRuleInterval() As ArchiveRuleInterval

    Dim EnterLevel As Integer
    Dim IntervalEnd As Double
    Dim IntervalNumberType As ArchiveRuleInterval_Flags
    Dim NewInterval As ArchiveRuleInterval = Nothing

    Try
      EnterLevel = cSPI.MELRADEXEnter("ArchiveRuleItem." & System.Reflection.MethodBase.GetCurrentMethod.Name)

      ' With no intervals the loop leaves these values, so the first interval ends at 0 + 2592000
      ' seconds with the Months flag.
      IntervalEnd = 0 : IntervalNumberType = ArchiveRuleInterval_Flags.IntervalFlag_Months

      For Each item In m_Intervals
        ' The strict greater-than means that when two intervals tie on the largest end, the flags
        ' of the first one found are used.
        If item.IntervalEnd > IntervalEnd Then
          IntervalEnd = item.IntervalEnd
          IntervalNumberType = item.Flags
        End If
        item = Nothing
      Next

      ' Each unit is a fixed number of seconds: a day 86400, a week 604800, a 30-day month
      ' 2592000, a 365-day year 31536000. Example: a last interval ending at 2592000 with Months
      ' gives 5184000 with Months. Any other flag value, including combined flags, falls to Case
      ' Else and adds one day.
      Select Case IntervalNumberType

        Case ArchiveRuleInterval_Flags.IntervalFlag_Days
          IntervalEnd += 86400

        Case ArchiveRuleInterval_Flags.IntervalFlag_Weeks
          IntervalEnd += 604800

        Case ArchiveRuleInterval_Flags.IntervalFlag_Months
          IntervalEnd += 2592000

        Case ArchiveRuleInterval_Flags.IntervalFlag_Years
          IntervalEnd += 31536000

        Case Else
          IntervalEnd += 86400

      End Select


      ' Loaded rows are wrapped with False as the second argument; new ones pass True. MaxVersions
      ' starts at 3.
      NewInterval = New ArchiveRuleInterval(
        New SyncSQLDBLib.ArchiveRuleInterval With
        {
          .ArchiveRuleId = m_ArchiveRuleRow.ArchiveRuleId,
          .ArchiveRuleIntervalId = Guid.NewGuid,
          .Flags = IntervalNumberType,
          .IntervalEnd = IntervalEnd,
          .AlterDate = DateTime.UtcNow,
          .AlterUser = UserAndMachineNames,
          .MaxVersions = 3
        }, True)

      AddHandler NewInterval.PropertyChanged, AddressOf RuleInterval_PropertyChanged

      m_Intervals.Add(NewInterval)

      OnPropertyChanged("Intervals")

    Catch ex As Exception
      Globals.g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterLevel)
    End Try

    Return NewInterval

  End Function

#Region "Disposable Interface"

  ' Public implementation of Dispose pattern callable by consumers.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Takes the non-finalizer branch, which releases the intervals.
    Dispose(False)
    GC.SuppressFinalize(Me)
  End Sub

  ' Protected implementation of Dispose pattern.
  Protected Overridable Sub Dispose(FromFinalize As Boolean)

    If FromFinalize Then

      If IsSPICommonInitialized Then
        cSPI.cMELRADEXLog.InsertMsg("ArchiveRuleItem.Finalize called")
      End If
    Else

      Try
        For index As Integer = 0 To Me.NumIntervals - 1
          RemoveHandler m_Intervals(index).PropertyChanged, AddressOf RuleInterval_PropertyChanged
          m_Intervals(index).Dispose()
          ' Writing Nothing into a slot raises a Replace change on the collection, so listeners
          ' get ArchiveRuleIntervalChanged for each slot before Clear raises a Reset.
          m_Intervals(index) = Nothing
        Next

        m_Intervals.Clear()

      Catch ex As Exception
        Globals.g_WPFThemes.DebugNotify(ex)
      End Try

    End If

  End Sub

#End Region

#Region "ToString"

  Public Overrides Function ToString() As String

    Dim ReportLine As New System.Text.StringBuilder(2048)

    ReportLine.Append("ArchiveRuleItem ")
    ReportLine.AppendFormat("ArchiveRuleId={0}", m_ArchiveRuleRow.ArchiveRuleId)
    ReportLine.AppendFormat(", ArchiveRuleName={0}", m_ArchiveRuleRow.ArchiveRuleName)
    ReportLine.AppendFormat(", Flags={0}", m_ArchiveRuleRow.Flags)
    ReportLine.Append(vbCrLf)

    ReportLine.AppendFormat("RecentVersions={0}", m_ArchiveRuleRow.RecentVersions)
    ReportLine.AppendFormat(", AlterDate={0}", m_ArchiveRuleRow.AlterDate)
    ReportLine.AppendFormat(", AlterUser={0}", m_ArchiveRuleRow.AlterUser)
    ReportLine.Append(vbCrLf)

    For Each Item In m_Intervals

      ' Skips Nothing slots, such as those left during Dispose before Clear runs.
      If Item IsNot Nothing Then

        ReportLine.Append(vbCrLf)
        ReportLine.Append(Item.ToString)
        ReportLine.Append(vbCrLf)

      End If

    Next

    Return ReportLine.ToString

  End Function

#End Region

#End Region

#Region "Methods"


  Public Property ArchiveRuleName As String
    Get
      Return m_ArchiveRuleRow.ArchiveRuleName
    End Get

    Set(value As String)
      If m_ArchiveRuleRow.ArchiveRuleName <> value Then
        m_ArchiveRuleRow.ArchiveRuleName = value

        OnPropertyChanged("ArchiveRuleName")
        ClassChanged = True
      End If
    End Set
  End Property

  Public ReadOnly Property ArchiveRetention As Double
    Get
      Return m_ArchiveRuleRow.ArchiveRetention
    End Get
  End Property

  Public Property ArchiveRetentionDays As Integer
    Get
      ' CInt rounds half to even, so 129600 seconds (1.5 days) reads as 2, and 216000 seconds (2.5
      ' days) also reads as 2.
      Return CInt(m_ArchiveRuleRow.ArchiveRetention / 86400.0)
    End Get

    Set(value As Integer)
      ' Example: 7 days is stored as 604800 seconds. Events fire only if the stored seconds
      ' differ.
      Dim NewArchiveRetention As Double = value * 86400.0

      If m_ArchiveRuleRow.ArchiveRetention <> NewArchiveRetention Then
        m_ArchiveRuleRow.ArchiveRetention = NewArchiveRetention

        OnPropertyChanged("ArchiveRetentionDays")
        ClassChanged = True
      End If
    End Set
  End Property

  Private _ClassChanged As Boolean

  Public Property ClassChanged As Boolean
    Get
      ' Reads False once DeleteRule has set the rule row to Nothing, whatever the stored flag.
      Return (m_ArchiveRuleRow IsNot Nothing) AndAlso _ClassChanged
    End Get

    Set(value As Boolean)
      If value <> _ClassChanged Then
        _ClassChanged = value
        OnPropertyChanged("ClassChanged")
      End If
    End Set
  End Property

#Region "Intervals"

  ''' <summary>
  ''' Discards unsaved edits to the rule's own fields by rereading its row, then notifies the bound
  ''' fields and clears the edit flag.
  ''' </summary>
  Friend Sub CancelChanges()

    Dim EnterLevel As Integer

    Try
      EnterLevel = cSPI.MELRADEXEnter("ArchiveRuleItem.CancelChanges")

      ' Reload from the database
      Using db = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)

        Dim query1 = From r In db.ArchiveRules.AsNoTracking
                     Where (r.ArchiveRuleId = Me.m_ArchiveRuleRow.ArchiveRuleId)
                     Select r

        ' FirstOrDefault returns Nothing if the row is gone; the cached row is then kept. Only
        ' the rule row is reloaded. Intervals in m_Intervals are left as they are.
        Dim freshRow As ArchiveRule = ExecuteLinqQuery(Of ArchiveRule)(Function() query1.FirstOrDefault, "m_ArchiveRuleRow")
        If freshRow IsNot Nothing Then m_ArchiveRuleRow = freshRow

        ' Raise changed events for every potentially changed item
        OnPropertyChanged("ArchiveRuleName")
        OnPropertyChanged("RecentVersions")
        OnPropertyChanged("ArchiveRetentionDays")

        ' Cleared even when no row was found, so the edits are no longer flagged.
        ClassChanged = False

      End Using

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      cSPI.MELRADEXExit(EnterLevel)
    End Try

  End Sub

#End Region

#End Region

#Region "Internal Interface"

#Region "Delete Rule"

  ''' <summary>
  ''' Deletes every interval, then the rule row, while holding the table lock. The mutex is released
  ''' in Finally, and errors are rethrown to the caller.
  ''' </summary>
  Friend Sub DeleteRule()

    Dim EnterLevel As Integer

    Try
      EnterLevel = cSPI.MELRADEXEnter("ArchiveRuleItem.DeleteRule")

      Globals.cSyncCommon.LockTables.WaitOne()


      ' Walks backwards so that RemoveAt does not shift the indices still to be visited.
      For index As Integer = m_Intervals.Count - 1 To 0 Step -1

        With m_Intervals(index)

          .DeleteInterval()
          RemoveHandler .PropertyChanged, AddressOf RuleInterval_PropertyChanged

          m_Intervals.RemoveAt(index)
          .Dispose()
        End With
      Next


      Using db = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
        ' The row came from an untracked query or was built in memory, so it must be attached
        ' before Remove can mark it for deletion.
        db.ArchiveRules.Attach(Me.m_ArchiveRuleRow)
        db.ArchiveRules.Remove(Me.m_ArchiveRuleRow)

        If cSPI.cMELRADEXLog.LogIsActive Then
          cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_ArchiveRuleRow.ToString)
        End If

        Globals.cSyncDBAccess.SaveChanges(db)

      End Using

      ' After this, ClassChanged reads False and the item no longer refers to a row.
      m_ArchiveRuleRow = Nothing

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.MELRADEXExit(EnterLevel)
      ' Release Locked Tables
      Globals.cSyncCommon.LockTables.ReleaseMutex()
    End Try


  End Sub

  ''' <summary>
  ''' Deletes the interval whose Key matches. An unknown key does nothing and raises no change.
  ''' </summary>
  Friend Sub DeleteInterval(Key As Guid)

    Dim EnterLevel As Integer

    Try
      EnterLevel = cSPI.MELRADEXEnter("ArchiveRuleItem.DeleteInterval")

      Dim RuleInterval As ArchiveRuleInterval = GetIntervalByKey(Key)

      If RuleInterval IsNot Nothing Then

        RuleInterval.DeleteInterval()
        RemoveHandler RuleInterval.PropertyChanged, AddressOf RuleInterval_PropertyChanged

        m_Intervals.Remove(RuleInterval)
        RuleInterval.Dispose()
        OnPropertyChanged("Intervals")
      End If
    Catch ex As Exception
      Globals.g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(EnterLevel)
    End Try

  End Sub

#End Region

#End Region

#Region "Local Interface"

  ''' <summary>
  ''' Linear search that returns the first interval with a matching Key, or Nothing if there is
  ''' none.
  ''' </summary>
  Private Function GetIntervalByKey(Key As Guid) As ArchiveRuleInterval
    GetIntervalByKey = Nothing

    For Each item In m_Intervals
      If item.Key = Key Then
        GetIntervalByKey = item
        Exit For
      End If
    Next
  End Function

#Region "Methods"

  ''' <summary>
  ''' Saves the rule row, then every interval, under the table lock. Returns False if any interval
  ''' write fails. The other intervals are still written, and ClassChanged is still cleared.
  ''' </summary>
  Friend Function WriteArchiveRule() As Boolean

    Dim EnterLevel As Integer
    Dim Index As Integer

    Try
      EnterLevel = cSPI.MELRADEXEnter("ArchiveRuleItem.WriteArchiveRule")

      ' Lock Tables
      Globals.cSyncCommon.LockTables.WaitOne()

      Using db = Globals.cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted)
        db.ArchiveRules.Attach(Me.m_ArchiveRuleRow)

        ' Attach starts the entity as unchanged, so the state is set explicitly: Added inserts a
        ' new rule, and Modified updates every column of an existing one.
        If m_IsNewArchiveRule Then
          db.Entry(Me.m_ArchiveRuleRow).State = Entity.EntityState.Added

          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_ArchiveRuleRow.ToString)
          End If

        Else
          db.Entry(Me.m_ArchiveRuleRow).State = Entity.EntityState.Modified

          If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_ArchiveRuleRow.ToString)
          End If
        End If

        Globals.cSyncDBAccess.SaveChanges(db)
        ' Cleared only after SaveChanges succeeds, so a failed first save is retried as an insert.
        m_IsNewArchiveRule = False

      End Using

      WriteArchiveRule = True
      ' Intervals are written from last to first. A failure clears the result but does not stop
      ' the loop.
      For Index = NumIntervals - 1 To 0 Step -1
        If Not m_Intervals(Index).WriteArchiveRulesInterval() Then WriteArchiveRule = False
      Next

      ClassChanged = False

    Catch ex As Exception
      ' If the exception occurs before the interval loop, the result is still the default False
      ' and Index is 0 in the message.
      Globals.cSyncCommon.DebugNotify(ex, SPI_Msg(2315, ArchiveRuleName, Index.ToString), MsgBoxStyle.Exclamation)
    Finally
      cSPI.MELRADEXExit(EnterLevel)
      ' Release Locked Tables
      Globals.cSyncCommon.LockTables.ReleaseMutex()
    End Try

  End Function

#End Region

#End Region


#Region "Event Handlers"

  ''' <summary>
  ''' Forwards an interval's property change to ArchiveRuleIntervalChanged, then reports Intervals
  ''' as changed so bindings on the list refresh.
  ''' </summary>
  Private Sub RuleInterval_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    RaiseEvent ArchiveRuleIntervalChanged(sender, e)

    OnPropertyChanged("Intervals")

  End Sub


  Private Sub m_Intervals_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles m_Intervals.CollectionChanged
    RaiseEvent ArchiveRuleIntervalChanged(sender, Nothing)
  End Sub

#End Region

#Region "On Property Changed"

  ''' <summary>
  ''' Every property notification from this class goes through here, with Me as sender.
  ''' </summary>
  Private Sub OnPropertyChanged(name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
  End Sub

#End Region

End Class
End Namespace
