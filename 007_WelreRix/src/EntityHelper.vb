Imports System.Text
Imports LandaRia
Imports SPIStdBaseWLib
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Validation
Imports System.Data.SqlClient

Partial Public Class EntityHelper
	Private Shared ModuleName As String = "EntityHelper"

	''' <summary>
	''' Receives the error text together with the full exception message, after the event has been
	''' logged.
	''' </summary>
	Public Delegate Sub SevereDBErrorDelegate(ErrorMessage As String)

	''' <summary>
	''' This property will be called if there is a severe database connection issue.  It is only
	''' called when MELRADEXEntityConfiguration.SuspendExecutionStrategy=True.
	''' The only parameter is the text of the error message.
	''' </summary>
	Public Shared SevereDBErrorCallback As SevereDBErrorDelegate

	''' <summary>
	''' Every other method here reads cMELRADEX without checking it, so this must be called first.
	''' Only the DataTable time methods test IsMELRADEXCommonInitialized.
	''' </summary>
	Public Shared Sub SetMELRADEXCommon(clsMELRADEX As MELRADEXBase)
		cSPI = clsMELRADEX
		cSPI.TraceDLLVersion()
	End Sub

	''' <summary>
	''' Holds the number of pending adds, deletes and updates for one entity type during
	''' TraceSaveChanges.
	''' </summary>
	Private Class EntityChangeCounts
		Public Property Adds As Integer
		Public Property Deletes As Integer
		Public Property Updates As Integer
	End Class

	Private Shared Function ProcessSQLException(ex As SqlClient.SqlException, ByRef RetryCommand As Boolean, RetryTimeout As DateTime, DBProviderConnectionString As String) As String
		Dim MsgBuilder As New StringBuilder(4096)
		Dim IsSevereError As Boolean = False
		' Nothing for a Byte or Integer is zero, so every "= Nothing" and "<> Nothing" test on
		' these values, and on the SqlError fields below, is a test against zero.
		Dim SqlState As Byte = Nothing
		Dim SqlNumber As Integer = Nothing

		For Each sqlE As SqlError In ex.Errors
			If MsgBuilder.Length > 0 Then MsgBuilder.Append(Environment.NewLine)
			MsgBuilder.Append("SqlError.State=" & sqlE.State)
			' Keeps the State of the first error that has a nonzero State, even when later errors
			' in the collection also have one.
			If SqlState = Nothing AndAlso sqlE.State <> Nothing Then SqlState = sqlE.State
			If sqlE.Class <> Nothing Then
				' A severity class of 20 or above marks the whole exception as severe. That
				' triggers the event log entry and SevereDBErrorCallback below, whether or not a
				' retry is also scheduled.
				If sqlE.Class >= 20 Then IsSevereError = True
				MsgBuilder.Append(", Severity/Class=" & sqlE.Class)
			End If
			If sqlE.LineNumber > 0 Then MsgBuilder.Append(", LineNumber=" & sqlE.LineNumber)
			If sqlE.Number <> Nothing Then
				MsgBuilder.Append(", SqlError.Number=" & sqlE.Number)
				If SqlNumber = Nothing Then SqlNumber = sqlE.Number
				' An empty connection string is what ExecuteLinqQuery passes. It always allows the
				' retry check here, because that caller has already tested
				' SuspendExecutionStrategy.
				If MELRADEXEntityConfiguration.SuspendExecutionStrategy OrElse String.IsNullOrEmpty(DBProviderConnectionString) Then
					' Only perform retries if the execution strategy has been suspended.  If this is the namespace version, then decide whether
					'   to call the execution strategy below based on MELRADEXEntityConfiguration.SuspendExecutionStrategy.
					If sqlE.Number = 1205 OrElse sqlE.Number = -2 OrElse ex.ErrorCode = -2 OrElse ex.Message.Contains("wait operation timed out") Then
						' All attempts share one deadline, set by the caller when its loop starts.
						' Once it passes, RetryCommand stays False and the caller throws. Each
						' retry waits a random 500 to 1500 ms first.
						If DateTime.UtcNow < RetryTimeout Then
							cSPI.MELRADEX_SleepRandom(500, 1500)
							RetryCommand = True
						End If
					End If
				End If
			End If
			If Len(sqlE.Procedure) > 0 Then
				MsgBuilder.Append(", Procedure=" & sqlE.Procedure)
			End If
			If Len(sqlE.Server) > 0 Then
				MsgBuilder.Append(", Server=" & sqlE.Server)
			End If
		Next

		If IsSevereError Then
			' Execute the callback before adding in the entire exception
			If Not String.IsNullOrEmpty(DBProviderConnectionString) Then
				Dim csb As New SqlClient.SqlConnectionStringBuilder
				csb.ConnectionString = DBProviderConnectionString
				' The database and server names are taken from the connection string, not from the
				' error. Without a connection string no header is added.
				MsgBuilder.Insert(0, String.Format("Unable to access the database '{0}' on '{1}.", csb.InitialCatalog, csb.DataSource) & Environment.NewLine)
			End If
			' The returned text holds only the per-error summary and the database header. The full
			' exception text is appended afterwards, so it goes only to the event log and the
			' callback.
			ProcessSQLException = MsgBuilder.ToString
			MsgBuilder.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
			Using MELRADEX As New SPIBaseW(cSPI)
				MELRADEX.SPI_LogEvent(MsgBuilder.ToString, EventLogEntryType.Error, 0)
			End Using
			If SevereDBErrorCallback IsNot Nothing Then SevereDBErrorCallback(MsgBuilder.ToString)
		Else
			ProcessSQLException = MsgBuilder.ToString
		End If
	End Function

	''' <summary>
	''' Turns an exception from a query, command or save into the MELRADEXException the caller
	''' throws. The text is the exception chain, then the entities of a failed update
	''' (DbUpdateException and DbUpdateConcurrencyException), then the summary of the first
	''' SqlException in the chain of inner exceptions. That SqlException goes through
	''' ProcessSQLException, which sets RetryCommand when the command is to be run again.
	''' </summary>
	Private Shared Function ProcessEntityException(ex As Exception, ByRef RetryCommand As Boolean, RetryTimeout As DateTime, DBProviderConnectionString As String) As MELRADEXException
		Dim MsgBuilder As New StringBuilder(4096)
		MsgBuilder.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
		If TypeOf ex Is DbUpdateException Then
			Dim Entries As String = DisplayEntityList(CType(ex, DbUpdateException).Entries)
			If Entries.Length > 0 Then
				MsgBuilder.Append(Environment.NewLine)
				MsgBuilder.Append(Entries)
			End If
		End If
		' Entity Framework wraps the provider's error (EntityCommandExecutionException,
		' UpdateException, RetryLimitExceededException), so the chain is searched for it.
		Dim InnerEx As Exception = ex
		Do While InnerEx IsNot Nothing
			If TypeOf InnerEx Is SqlException Then
				MsgBuilder.Append(Environment.NewLine)
				MsgBuilder.Append(ProcessSQLException(CType(InnerEx, SqlException), RetryCommand, RetryTimeout, DBProviderConnectionString))
				Exit Do
			End If
			InnerEx = InnerEx.InnerException
		Loop
		Return New MELRADEXException(MsgBuilder.ToString, ex)
	End Function

	''' <summary>
	''' Entries are separated by a blank line, which DisplayEntityItem adds before every entry but
	''' the first.
	''' </summary>
	Private Shared Function DisplayEntityList(Entries As IEnumerable(Of DbEntityEntry)) As String
		Dim MsgBuilder As New StringBuilder(2048)
		For Each DbEntity In Entries
			DisplayEntityItem(DbEntity, MsgBuilder)
		Next
		Return MsgBuilder.ToString
	End Function

	Private Shared Sub DisplayEntityItem(EntityEntry As DbEntityEntry, Msg As StringBuilder)
		With Msg
			If .Length > 0 Then
				.Append(Environment.NewLine)
				.Append(Environment.NewLine)
			End If
			.AppendFormat("[{0}] State={1}", EntityEntry.Entity.GetType.ToString, EntityEntry.State)
			Dim PropName As String
			' A deleted entry is listed with its original values only, since Entity Framework has
			' no current values for it.
			If EntityEntry.State = EntityState.Deleted Then
				.Append(Environment.NewLine)
				.Append("**Displaying Original Values**")
				For Each PropName In EntityEntry.OriginalValues.PropertyNames
					.Append(Environment.NewLine)
					Dim PropEntry As DbPropertyEntry = EntityEntry.Property(PropName)
					.Append(PropEntry.Name)
					.Append("="c)
					If PropEntry.OriginalValue Is Nothing Then
						.Append("(nothing)")
					Else
						.Append(FormatObject(PropEntry.OriginalValue))
					End If
				Next
			Else
				For Each PropName In EntityEntry.CurrentValues.PropertyNames
					.Append(Environment.NewLine)
					Dim PropEntry As DbPropertyEntry = EntityEntry.Property(PropName)
					.Append(PropEntry.Name)
					.Append("="c)
					If PropEntry.CurrentValue Is Nothing Then
						.Append("(nothing)")
					Else
						.Append(FormatObject(PropEntry.CurrentValue))
					End If
					' The original value is shown only for modified properties whose value really
					' differs by ObjectsAreEqual. This keeps unchanged columns of an updated row
					' short.
					If PropEntry.IsModified AndAlso Not ObjectsAreEqual(PropEntry.CurrentValue, PropEntry.OriginalValue) Then
						.Append(", OriginalValue=")
						If PropEntry.OriginalValue Is Nothing Then
							.Append("(nothing)")
						Else
							.Append(FormatObject(PropEntry.OriginalValue))
						End If
					End If
				Next
			End If
		End With
	End Sub

	''' <summary>
	''' Numbers use the current culture. For example, Long 1234567 gives "1,234,567" and Decimal
	''' 12.5 gives "12.5000". DateTime drops fractions of a second.
	''' </summary>
	Private Shared Function FormatObject(Obj As Object) As String
		If Obj Is Nothing Then
			FormatObject = "(nothing)"
		ElseIf TypeOf Obj Is String Then
			FormatObject = Obj.ToString
		ElseIf TypeOf Obj Is Long Then
			FormatObject = CLng(Obj).ToString("n0")
		ElseIf TypeOf Obj Is Integer Then
			FormatObject = CInt(Obj).ToString("n0")
		ElseIf TypeOf Obj Is Decimal Then
			FormatObject = CDec(Obj).ToString("n4")
		ElseIf TypeOf Obj Is Single Then
			FormatObject = CSng(Obj).ToString("g")
		ElseIf TypeOf Obj Is Double Then
			FormatObject = CDbl(Obj).ToString("g")
		ElseIf TypeOf Obj Is Guid Then
			FormatObject = CType(Obj, Guid).ToString
		ElseIf TypeOf Obj Is DateTime Then
			FormatObject = CDate(Obj).ToString("yyyy-MM-dd HH:mm:ss")
		Else
			FormatObject = Obj.ToString
		End If
	End Function

	Private Shared Function ObjectsAreEqual(Obj1 As Object, Obj2 As Object) As Boolean
		If Obj1 Is Nothing Then
			Return Obj2 Is Nothing
		Else
			If TypeOf Obj1 Is String Then
				' CStr and CLng turn Nothing into an empty string or zero. An empty string
				' compared with Nothing, or zero compared with Nothing, therefore counts as equal.
				ObjectsAreEqual = CStr(Obj1) = CStr(Obj2)
			ElseIf TypeOf Obj1 Is Long Then
				ObjectsAreEqual = CLng(Obj1) = CLng(Obj2)
			ElseIf TypeOf Obj1 Is Integer Then
				ObjectsAreEqual = CInt(Obj1) = CInt(Obj2)
			ElseIf TypeOf Obj1 Is Guid Then
				ObjectsAreEqual = CType(Obj1, Guid) = CType(Obj2, Guid)
			ElseIf TypeOf Obj1 Is DateTime Then
				ObjectsAreEqual = CDate(Obj1) = CDate(Obj2)
			Else
				' Any type not listed, including Decimal, Double and Boolean, counts as unequal. A
				' modified property of such a type always shows its original value, even when the
				' value is unchanged.
				Return False
			End If
		End If
	End Function

	''' <summary>
	''' Executes the specified query and returns the enumerated result.
	''' </summary>
	''' <returns>The list of entities requested.  If executing an asynchronous query, the result waits for the ToListAsync before returning.
	''' If the async version the SqlQueryAsync function should be called instead.</returns>
	Public Shared Function SqlQuery(Of T)(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, ParamArray parameters() As Object) As List(Of T)
		' Implements an execution strategy to support DB Reconfiguration
		Dim RetryCommand As Boolean
		' The deadline is fixed once per call, so all retries together are limited to about four
		' minutes.
		Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
		Dim Entities As List(Of T) = Nothing
		Dim SaveTaskId As String = cSPI.LogTaskId

		Do
			RetryCommand = False
			Try
				' The statement is logged here only when no Database.Log interceptor is attached,
				' so it is not written twice.
				If cSPI.cMELRADEXLog.LogIsActive AndAlso EntitiesContext.Database.Log Is Nothing Then
					' Only log the Query if the logging is active and an interceptor process is not monitoring this
					'  Normal unitary SaveChanges call will have the interceptor called from a separate tread later
					Dim MsgBuilder As New StringBuilder(4096)
					MsgBuilder.Append("SqlQuery:")
					MsgBuilder.Append(Environment.NewLine)
					MsgBuilder.Append(sql)
					If parameters IsNot Nothing Then
						MsgBuilder.Append(Environment.NewLine)
						For Idx As Integer = 0 To parameters.Count - 1
							Dim dbP As Object = parameters(Idx)
							If TypeOf dbP Is SqlParameter Then
							Dim p As SqlParameter = CType(dbP, SqlParameter)

							MsgBuilder.Append(p.ParameterName)
							MsgBuilder.Append("="c)
							MsgBuilder.Append(FormatObject(p.Value))
							Else
								' Non-SqlParameter values are labelled by their position in the
								' array.
								MsgBuilder.AppendFormat("@P{0}=", Idx)
								MsgBuilder.Append(FormatObject(dbP))
							End If
							MsgBuilder.Append(", ")
						Next
						' Drops the trailing ", " left by the last parameter.
						MsgBuilder.Remove(MsgBuilder.Length - 2, 2)
					End If
					cSPI.cMELRADEXLog.InsertMsg(MsgBuilder.ToString, True, True)
				End If
				' Place values into a list
				Entities = EntitiesContext.Database.SqlQuery(Of T)(sql, parameters).ToList
				' LogTaskId is restored after the query, after a failure and in Finally. The query
				' and the exception handling run with the ID the caller started with.
				cSPI.LogTaskId = SaveTaskId
				If cSPI.cMELRADEXLog.LogIsActive Then
					cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records returned.", Entities.Count), True, True)
				End If
			Catch ex As Exception
				cSPI.LogTaskId = SaveTaskId
				Dim ExMELRADEX As MELRADEXException = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
				' When ProcessEntityException asks for a retry, the exception is dropped and the
				' loop runs the query again.
				If Not RetryCommand Then
					ExMELRADEX.AddMessage(Environment.NewLine & MELRADEXBase.StackTrace(True, 1))
					Throw ExMELRADEX
				End If
			Finally
				cSPI.LogTaskId = SaveTaskId
			End Try
		Loop While RetryCommand
		Return Entities
	End Function

	''' <summary>
	''' Executes the specified query and returns the enumerated result.
	''' </summary>
	''' <returns>Always returns a List.  If executing an asynchronous query, the result waits for the ToListAsync before returning.
	''' If the async version the SqlQueryAsync function should be called instead.</returns>
	Public Shared Async Function SqlQueryAsync(Of T)(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, ParamArray parameters() As Object) As Task(Of List(Of T))
		' Implements an execution strategy to support DB Reconfiguration
		Dim RetryCommand As Boolean
		Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
		Dim Entities As List(Of T) = Nothing
		Dim SaveTaskId As String = cSPI.LogTaskId

		Do
			RetryCommand = False
			Try
				If cSPI.cMELRADEXLog.LogIsActive AndAlso EntitiesContext.Database.Log Is Nothing Then
					' Only log the query if the logging is active and an interceptor process is not monitoring this
					' Normal unitary SaveChanges call will have the interceptor called from a separate tread later
					Dim MsgBuilder As New StringBuilder(4096)
					MsgBuilder.Append("SqlQuery:")
					MsgBuilder.Append(Environment.NewLine)
					MsgBuilder.Append(sql)
					If parameters IsNot Nothing Then
						MsgBuilder.Append(Environment.NewLine)
						For Idx As Integer = 0 To parameters.Count - 1
							Dim dbP As Object = parameters(Idx)
							If TypeOf dbP Is SqlParameter Then
								Dim p As SqlParameter = CType(dbP, SqlParameter)

								MsgBuilder.Append(p.ParameterName)
								MsgBuilder.Append("="c)
								MsgBuilder.Append(FormatObject(p.Value))
							Else
								MsgBuilder.AppendFormat("@P{0}=", Idx)
								MsgBuilder.Append(FormatObject(dbP))
							End If
							MsgBuilder.Append(", ")
						Next
						MsgBuilder.Remove(MsgBuilder.Length - 2, 2)
					End If
					cSPI.cMELRADEXLog.InsertMsg(MsgBuilder.ToString, True, True)
				End If
				' Place values into a list
				Entities = Await EntitiesContext.Database.SqlQuery(Of T)(sql, parameters).ToListAsync
				' Restored after the await, so the caller's LogTaskId is in place for the record
				' count line.
				cSPI.LogTaskId = SaveTaskId
				If cSPI.cMELRADEXLog.LogIsActive Then
					cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records returned.", Entities.Count), True, True)
				End If
			Catch ex As Exception
				cSPI.LogTaskId = SaveTaskId
				Dim ExMELRADEX As MELRADEXException = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
				If Not RetryCommand Then
					ExMELRADEX.AddMessage(Environment.NewLine & MELRADEXBase.StackTrace(True, 1))
					Throw ExMELRADEX
				End If
			Finally
				cSPI.LogTaskId = SaveTaskId
			End Try
		Loop While RetryCommand
		Return Entities
	End Function

	Public Shared Function SaveChanges(EntitiesContext As DbContext, DBProviderConnectionString As String) As Integer
		' The calling routine is captured here, so the log names the caller of this overload and
		' not this wrapper.
		Return SaveChanges(EntitiesContext, DBProviderConnectionString, MELRADEXBase.StackFrame(True, 2))
	End Function

	''' <summary>
	''' Executes SaveChanges against the contexts database connection. If the target database is offline or is currently upgrading,
	''' or one of many other transient errors occurs, the save call will automatically retry.
	''' </summary>
	Public Shared Function SaveChanges(EntitiesContext As DbContext, DBProviderConnectionString As String, CallingRoutine As String) As Integer
		' Implements an execution strategy to support DB Reconfiguration
		Dim RecordsUpdated As Integer = 0
		Dim RetryCommand As Boolean
		Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
		Dim Timer As Stopwatch = Nothing
		Dim MELRADEXEx As MELRADEXException = Nothing

		Do
			' If SaveChanges failed, then this status could be looping back and starting over again.
			' Save initial status values prior to calling SaveChanges.
			Dim cSaveLog As Action(Of String) = EntitiesContext.Database.Log
			RetryCommand = False
			MELRADEXEx = Nothing
			Try
				If cSPI.cMELRADEXLog.LogIsActive Then
					' Clear the entity interceptor log so the following routine can log the SaveChanges
					Timer = Stopwatch.StartNew
					TraceSaveChanges(EntitiesContext)
					RecordsUpdated = EntitiesContext.SaveChanges
					If cSPI.cMELRADEXLog.LogIsActive AndAlso Timer IsNot Nothing Then
						Timer.Stop()
						cSPI.cMELRADEXLog.InsertMsg(String.Format("SaveChanges: {0:n0} records updated, Duration={1:n3}ms, {2}", RecordsUpdated, Timer.ElapsedMilliseconds, CallingRoutine), True, True)
						Timer = Nothing
					End If
				Else
					RecordsUpdated = EntitiesContext.SaveChanges
				End If
			Catch ex As DbEntityValidationException
				Dim MsgBuilder As New StringBuilder(2048)
				MsgBuilder.Append("DbEntityValidationException: ")
				For Each EntityEntry In ex.EntityValidationErrors
					For Each ValueError In EntityEntry.ValidationErrors
						If MsgBuilder.Length > 0 Then MsgBuilder.Append(Environment.NewLine)
						MsgBuilder.AppendFormat("Property={0}, Message={1}", ValueError.PropertyName, ValueError.ErrorMessage)
					Next
					DisplayEntityItem(EntityEntry.Entry, MsgBuilder)
				Next
				MELRADEXEx = New MELRADEXException(MsgBuilder.ToString, ex)
			Catch ex As Exception
				MELRADEXEx = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
			Finally
				EntitiesContext.Database.Log = cSaveLog
				' On a retry the timer is left for the next pass, which replaces it with a new
				' one.
				If Timer IsNot Nothing AndAlso Not RetryCommand Then
					Timer.Stop()
					Timer = Nothing
				End If
			End Try
		Loop While RetryCommand
		' The exception is thrown only after the loop ends, so a failure that was retried and then
		' succeeded never reaches the caller.
		If MELRADEXEx IsNot Nothing Then
			MELRADEXEx.AddMessage(Environment.NewLine & MELRADEXBase.StackTrace(True, 1))
			Throw MELRADEXEx
		End If
		Return RecordsUpdated
	End Function

	Private Shared Sub TraceSaveChanges(EntitiesContext As DbContext)
		' Only log the SaveChanges event if the logging is active and an interceptor process is not monitoring this
		' Normal unitary SaveChanges call will have the interceptor called from a separate tread later
		If ((cSPI.cMELRADEXLog.DetailLevel And 65536) <> 0) OrElse ((cSPI.cMELRADEXLog.DetailLevel And 1048576) <> 0) Then
			' Turning off the context's Log here keeps the interceptor from logging the same save
			' again. The caller saves the previous Log delegate and puts it back in its Finally
			' block.
			EntitiesContext.Database.Log = Nothing
			Dim StringBuild As New StringBuilder(2048)

			' Iterate the entities and display the info
			Dim Counts As New Dictionary(Of String, EntityChangeCounts)(256, StringComparer.OrdinalIgnoreCase)
			For Each DbEntityEntry In EntitiesContext.ChangeTracker.Entries
				If DbEntityEntry.State <> EntityState.Unchanged Then
					DisplayEntityItem(DbEntityEntry, StringBuild)
					StringBuild.Append(Environment.NewLine)
					Dim EntityTypeText As String = DbEntityEntry.Entity.GetType.ToString
					Dim EntityCount As EntityChangeCounts = Nothing
					If Not Counts.TryGetValue(EntityTypeText, EntityCount) Then
						EntityCount = New EntityChangeCounts
						Counts.Add(EntityTypeText, EntityCount)
					End If
					Select Case DbEntityEntry.State
						Case EntityState.Added
							EntityCount.Adds += 1
						Case EntityState.Deleted
							EntityCount.Deletes += 1
						Case EntityState.Modified
							EntityCount.Updates += 1
					End Select
				End If
			Next
			For Each Cnt As KeyValuePair(Of String, EntityChangeCounts) In Counts
				Dim val As EntityChangeCounts = Cnt.Value
				If val.Adds > 0 OrElse val.Deletes > 0 OrElse val.Updates > 0 Then StringBuild.AppendLine(String.Format("{0}: {1:n0} adds, {2:n0} deletes, {3:n0} updates", Cnt.Key, val.Adds, val.Deletes, val.Updates))
			Next
			cSPI.cMELRADEXLog.InsertMsg(StringBuild.ToString, True, True)
		End If
	End Sub

	Public Shared Function ExecuteSqlCommand(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, ParamArray parameters() As Object) As Integer
		' The calling routine is captured here, so the log names the caller of this overload and
		' not this wrapper.
		Return ExecuteSqlCommand(EntitiesContext, sql, DBProviderConnectionString, MELRADEXBase.StackFrame(True, 2), parameters)
	End Function

	Public Shared Function ExecuteSqlCommand(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, CallingRoutine As String, ParamArray parameters() As Object) As Integer
		' Implements an execution strategy to support DB Reconfiguration
		Dim RecordsUpdated As Integer = 0
		Dim RetryCommand As Boolean
		Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)

		Do
			' If ExecuteSqlCommand failed, then this status could be looping back and starting over again.
			RetryCommand = False
			Try
				If cSPI.cMELRADEXLog.LogIsActive AndAlso EntitiesContext.Database.Log Is Nothing Then
					' Only log the SqlCommand if the logging is active and an interceptor process is not monitoring this
					' Normal unitary SaveChanges call will have the interceptor called from a separate tread later
					TraceExecuteSqlParameters(sql, parameters)
				End If
				RecordsUpdated = EntitiesContext.Database.ExecuteSqlCommand(sql, parameters)
				If cSPI.cMELRADEXLog.LogIsActive Then
					cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records affected, {1}", RecordsUpdated, CallingRoutine), True, True)
				End If
			Catch ex As Exception
				Dim ExMELRADEX As MELRADEXException = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
				If Not RetryCommand Then
					ExMELRADEX.AddMessage(Environment.NewLine & MELRADEXBase.StackTrace(True, 1))
					Throw ExMELRADEX
				End If
			End Try
		Loop While RetryCommand
		Return RecordsUpdated
	End Function

	Private Shared Sub TraceExecuteSqlParameters(sql As String, ParamArray parameters() As Object)
		Dim MsgBuilder As New StringBuilder(4096)
		MsgBuilder.Append("ExecuteSqlCommand:")
		MsgBuilder.Append(Environment.NewLine)
		MsgBuilder.Append(sql)
		If parameters IsNot Nothing Then
			MsgBuilder.Append(Environment.NewLine)
			For Idx As Integer = 0 To parameters.Count - 1
				Dim dbP As Object = parameters(Idx)
				If TypeOf dbP Is SqlParameter Then
				Dim p As SqlParameter = CType(dbP, SqlParameter)

					MsgBuilder.Append(p.ParameterName)
					MsgBuilder.Append("="c)
					MsgBuilder.Append(FormatObject(p.Value))
				Else
					MsgBuilder.AppendFormat("@P{0}=", Idx)
					MsgBuilder.Append(FormatObject(dbP))
				End If
				MsgBuilder.Append(", ")
			Next
			MsgBuilder.Remove(MsgBuilder.Length - 2, 2)
		End If
		cSPI.cMELRADEXLog.InsertMsg(MsgBuilder.ToString, True, True)
	End Sub

	''' <summary>
	''' Executes the specified LINQ functions and returns the requested result.  This function will call the LinqFunction
	''' and set the generic result.  If a deadlock or lost connection occurs, the LinqFunction is called a second time.
	''' </summary>
	''' <returns>The specified type result.</returns>
	Public Shared Function ExecuteLinqQuery(Of T)(LinqFunction As Func(Of T), Optional Description As String = Nothing) As T
		' Implements an execution strategy to support DB Reconfiguration
		Dim RetryCommand As Boolean
		Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
		Dim Executions As Integer = 0
		Dim Result As T = Nothing
		Dim SaveTaskId As String = cSPI.LogTaskId
		Dim Timer As New Stopwatch

		Do
			RetryCommand = False
			Executions += 1
			' The stopwatch is never reset, so the duration logged after a retry includes all
			' earlier attempts.
			Timer.Start()
			Try
				If Not String.IsNullOrEmpty(Description) AndAlso cSPI.cMELRADEXLog.LogIsActive Then
					cSPI.cMELRADEXLog.InsertMsg(String.Format("Executing Query for {0}", Description), True, True)
				End If
				Result = LinqFunction.Invoke
				cSPI.LogTaskId = SaveTaskId
			Catch ex As Exception
				cSPI.LogTaskId = SaveTaskId
				Dim SqlEx As SqlException = Nothing
				If TypeOf ex Is SqlException Then
					SqlEx = CType(ex, SqlException)
				ElseIf ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is SqlException Then
					SqlEx = CType(ex.InnerException, SqlException)
				End If
				' With the execution strategy suspended, deadlocks and timeouts are retried until
				' the four-minute deadline, with a random pause before each retry. Otherwise only
				' the three message texts below are retried, at once, for at most three executions
				' in total.
				If MELRADEXEntityConfiguration.SuspendExecutionStrategy Then
					' Only perform retries if the execution strategy has been suspended.  If this is the namespace version, then decide whether
					'   to call the execution strategy below based on MELRADEXEntityConfiguration.SuspendExecutionStrategy.
					If SqlEx IsNot Nothing Then
						Dim RetMsg As String = ProcessSQLException(SqlEx, RetryCommand, RetryTimeout, "")
						If cSPI.cMELRADEXLog.LogIsActive Then
							cSPI.cMELRADEXLog.InsertMsg(RetMsg, True, True)
						End If
					Else
						If cSPI.cMELRADEXLog.LogIsActive Then
							cSPI.cMELRADEXLog.InsertMsg(MELRADEXException.MELRADEX_ExceptionMessage(ex), True, True)
						End If
					End If
				Else
					If SqlEx IsNot Nothing AndAlso (SqlEx.Message.Contains("Physical connection is not usable") OrElse SqlEx.Message.Contains("wait operation timed out") OrElse SqlEx.Message.Contains("deadlocked")) Then
						If Executions < 3 Then
							If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Retrying error: " & MELRADEXException.MELRADEX_ExceptionMessage(ex), True, True)
							RetryCommand = True
						End If
					End If
				End If
				' Throw without an argument rethrows the original exception with its stack trace.
				' Unlike the other methods, it is not wrapped in MELRADEXException.
				If Not RetryCommand Then Throw
			Finally
				cSPI.LogTaskId = SaveTaskId
				Timer.Stop()
				If cSPI.cMELRADEXLog.LogIsActive Then
					' Up to 2000 ms the time is logged in milliseconds, for example "1,234.567
					' ms". Longer times are logged as TimeSpan text, for example
					' "00:00:02.5000000".
					If Timer.Elapsed.TotalMilliseconds > 2000 Then
						cSPI.cMELRADEXLog.InsertMsg(String.Format("Query Duration={0}", Timer.Elapsed.ToString), True, True)
					Else
						cSPI.cMELRADEXLog.InsertMsg(String.Format("Query Duration={0:n3} ms", Timer.Elapsed.TotalMilliseconds), True, True)
					End If
				End If
			End Try
		Loop While RetryCommand
		cSPI.LogTaskId = SaveTaskId
		Return Result
	End Function

	''' <summary>
	''' The clock value is unchanged; only DateTimeKind becomes Unspecified, whatever the name says.
	''' For example, a UTC value of 10:30 stays 10:30.
	''' </summary>
	Public Shared Sub ForceAllUTCTimes(DataSet As DataSet)
		' This will adjust all the date/time values to be in Unspecified date/time format.  This is necessary since the XML
		' of dates is being use by Entity Framework.  When the XML is set in this manner, then it is re-created using 
		' Unspecified timing.  This function should be used after the record is inserted from the client and before serialization
		' back to the client.  For the server to get a set, then also operate on the Server.
		For Each Table As DataTable In DataSet.Tables
			ForceAllUTCTimes(Table)
		Next
	End Sub

	Public Shared Sub ForceAllUTCTimes(Table As DataTable)
		Dim CountModified As Integer
		For Each Row As DataRow In Table.Rows
			With Row
				If .RowState <> DataRowState.Deleted Then
					Dim WasState As DataRowState = Row.RowState
					For Each FldInfo As DataColumn In Table.Columns
						' Deleted rows are skipped because their current values cannot be read.
						' CountModified counts every non-null DateTime value touched, even one
						' that was already Unspecified.
						If Not IsDBNull(.Item(FldInfo.Ordinal)) AndAlso FldInfo.DataType Is GetType(DateTime) Then
							.Item(FldInfo) = DateTime.SpecifyKind(CDate(.Item(FldInfo)), DateTimeKind.Unspecified)
							CountModified += 1
						End If
					Next
					' Changing only the Kind marks an Unchanged row as Modified. AcceptChanges
					' returns it to Unchanged so the adjustment is not saved back. Added and
					' Modified rows keep their state.
					If .RowState = DataRowState.Modified AndAlso WasState = DataRowState.Unchanged Then .AcceptChanges()
				End If
			End With
		Next
		' Checked so this method can run before SetMELRADEXCommon has set cMELRADEX.
		If IsSPICommonInitialized AndAlso cSPI.cMELRADEXLog.LogIsActive Then
			cSPI.cMELRADEXLog.InsertMsg(String.Format("AdjustTimeValues altered {0} values for table={1}", CountModified, Table.TableName), True, True)
		End If
	End Sub

	Public Shared Sub AdjustTimeValues(TimeDelta As TimeSpan, Table As DataTable)
		Dim CountModified As Integer
		' A zero delta changes nothing and writes no log line.
		If TimeDelta <> TimeSpan.Zero Then
			For Each Row As DataRow In Table.Rows
				With Row
					If .RowState <> DataRowState.Deleted Then
						Dim WasState As DataRowState = Row.RowState
						For Each FldInfo As DataColumn In Table.Columns
							If Not IsDBNull(.Item(FldInfo.Ordinal)) AndAlso FldInfo.DataType Is GetType(DateTime) Then
								' The delta is subtracted. A value of 10:30 with a delta of +01:00
								' becomes 09:30, and a negative delta moves values later.
								.Item(FldInfo) = CDate(.Item(FldInfo)) - TimeDelta
								CountModified += 1
							End If
						Next
						If .RowState = DataRowState.Modified AndAlso WasState = DataRowState.Unchanged Then .AcceptChanges()
					End If
				End With
			Next
			If IsSPICommonInitialized AndAlso cSPI.cMELRADEXLog.LogIsActive Then
				cSPI.cMELRADEXLog.InsertMsg(String.Format("AdjustTimeValues altered {0} values for table={1}", CountModified, Table.TableName), True, True)
			End If
		End If
	End Sub

	Public Shared Sub AdjustTimeValues(TimeDelta As TimeSpan, DataSet As DataSet)
		For Each Table As DataTable In DataSet.Tables
			AdjustTimeValues(TimeDelta, Table)
		Next
	End Sub

	Public Shared Function FindAdjustTime(Table As DataTable) As TimeSpan
		Dim SampleOk As DateTime = MELRADEXBase.DBDateZero.AddDays(1)
		Dim SampleBad As DateTime = MELRADEXBase.DBDateZero.AddDays(-1)
		FindAdjustTime = TimeSpan.Zero
		For Each Row As DataRow In Table.Rows
			With Row
				If .RowState <> DataRowState.Deleted Then
					For Each FldInfo As DataColumn In Table.Columns
						If Not IsDBNull(.Item(FldInfo.Ordinal)) AndAlso FldInfo.DataType Is GetType(DateTime) Then
							Dim CheckDate As DateTime = CDate(.Item(FldInfo))
							' Only a value within one day of DBDateZero, but not equal to it, is
							' taken as a shifted DBDateZero. Its distance from DBDateZero is the
							' offset. For example, a value five hours after DBDateZero gives
							' +05:00, and AdjustTimeValues with that offset moves it back onto
							' DBDateZero.
							If CheckDate <= SampleOk AndAlso CheckDate >= SampleBad AndAlso CheckDate <> MELRADEXBase.DBDateZero Then
								FindAdjustTime = CheckDate - MELRADEXBase.DBDateZero
								' This leaves only the column loop. Later rows are still scanned,
								' so the last matching row decides the result.
								Exit For
							End If
						End If
					Next
				End If
			End With
		Next
		If IsSPICommonInitialized AndAlso cSPI.cMELRADEXLog.LogIsActive Then
			If FindAdjustTime <> TimeSpan.Zero Then
				cSPI.cMELRADEXLog.InsertMsg(String.Format("FindAdjustTime computed as {0} minutes from table={1}", FindAdjustTime.TotalMinutes, Table.TableName), True, True)
			End If
		End If
	End Function

	Public Shared Function FindAdjustTime(DataSet As DataSet) As TimeSpan
		For Each Table As DataTable In DataSet.Tables
			FindAdjustTime = FindAdjustTime(Table)
			' Returns the offset of the first table that yields a nonzero one, or zero if none
			' does.
			If FindAdjustTime <> TimeSpan.Zero Then Exit Function
		Next
	End Function

	Public Shared Function DisplayDatasetRows(Dataset As DataSet, Optional AllRows As Boolean = True) As String
		Try
			Dim Sb As New StringBuilder(512)
			For Each Table As DataTable In Dataset.Tables
				DisplayTableRows(Table, Sb, AllRows)
			Next
			Return Sb.ToString
		Catch ex As Exception
			SPI_AssertErrAttach(ex, "", "")
			Throw
		End Try
	End Function

	Public Shared Function DisplayTableRows(Table As DataTable, Optional AllRows As Boolean = True) As String
		Dim Sb As New StringBuilder(2048)
		DisplayTableRows(Table, Sb, AllRows)
		Return Sb.ToString
	End Function

	''' <summary>
	''' Appends to the given builder, so several tables can be written into one text.
	''' </summary>
	Private Shared Sub DisplayTableRows(Table As DataTable, OutputString As StringBuilder, Optional AllRows As Boolean = True)
		Try
			With OutputString
				.Append(String.Format("--- {0} Rows in Table {1} ---", Table.Rows.Count, Table.TableName))
				.Append(vbCrLf)
				Dim Cnt As Integer
				For Each Row As DataRow In Table.Rows
					' With AllRows False, only the first four rows are listed. The header still
					' gives the full row count.
					If Cnt > 3 AndAlso Not AllRows Then Exit For
					.Append(DisplayRow(Table, Row))
					.Append(vbCrLf)
					Cnt += 1
				Next
			End With
		Catch ex As Exception
			SPI_AssertErrAttach(ex, "", "")
			Throw
		End Try
	End Sub

	Public Shared Function DisplayRow(Table As DataTable, Row As DataRow) As String
		Try
			Dim Sb As New StringBuilder(512)
			Sb.Append("[RowState=")
			Sb.Append(Row.RowState.ToString)
			Sb.Append("]"c)
			If Row.RowState = DataRowState.Deleted Then
				Sb.Append(" --- Original values displayed for deleted record ---")
			End If
			If Len(Row.RowError) > 0 Then
				Sb.Append(vbCrLf)
				Sb.Append("[RowError=")
				Sb.Append(Row.RowError.ToString)
				Sb.Append("]"c)
			End If
			Sb.Append(vbCrLf)
			For Each Fld As DataColumn In Table.Columns
				' Columns are labelled by Caption, which may differ from ColumnName.
				Sb.Append(Fld.Caption)
				Sb.Append("="c)
				If Row.RowState = DataRowState.Deleted Then
					' Deleted rows can only be read through their Original version, so that is
					' what is shown.
					If IsDBNull(Row.Item(Fld.Ordinal, DataRowVersion.Original)) Then
						Sb.Append("<DBNull>")
					Else
						Sb.Append(MELRADEXBase.DisplayObject(Row.Item(Fld.Ordinal, DataRowVersion.Original)))
					End If
				Else
					If IsDBNull(Row.Item(Fld.Ordinal)) Then
						Sb.Append("<DBNull>")
						If Row.RowState = DataRowState.Modified AndAlso Row.HasVersion(DataRowVersion.Original) _
						  AndAlso Not IsDBNull(Row.Item(Fld.Ordinal, DataRowVersion.Original)) Then
							Sb.Append(", Original=")
							Sb.Append(MELRADEXBase.DisplayObject(Row.Item(Fld.Ordinal, DataRowVersion.Original)))
						End If
					Else
						Sb.Append(MELRADEXBase.DisplayObject(Row.Item(Fld.Ordinal)))
						If Row.RowState = DataRowState.Modified AndAlso Row.HasVersion(DataRowVersion.Original) Then
							If IsDBNull(Row.Item(Fld.Ordinal, DataRowVersion.Original)) Then
								Sb.Append(", Original=<DBNull>")
							ElseIf MELRADEXBase.DisplayObject(Row.Item(Fld.Ordinal)) <> MELRADEXBase.DisplayObject(Row.Item(Fld.Ordinal, DataRowVersion.Original)) Then
								Sb.Append(", Original=")
								Sb.Append(MELRADEXBase.DisplayObject(Row.Item(Fld.Ordinal, DataRowVersion.Original)))
							End If
						End If
					End If
				End If
				Sb.Append(vbCrLf)
			Next
			DisplayRow = Sb.ToString
		Catch ex As Exception
			SPI_AssertErrAttach(ex, "", "")
			Throw
		End Try
	End Function

	Public Shared Async Function SaveChangesAsync(EntitiesContext As DbContext, DBProviderConnectionString As String) As Task(Of Integer)
		Return Await SaveChangesAsync(EntitiesContext, DBProviderConnectionString, MELRADEXBase.StackFrame(True, 2))
	End Function

	''' <summary>
	''' Executes SaveChanges against the contexts database connection. If the target database is offline or is currently upgrading,
	''' or one of many other transient errors occurs, the save call will automatically retry.
	''' </summary>
	Public Shared Async Function SaveChangesAsync(EntitiesContext As DbContext, DBProviderConnectionString As String, CallingRoutine As String) As Task(Of Integer)
		' Implements an execution strategy to support DB Reconfiguration
		Dim RecordsUpdated As Integer = 0
		Dim RetryCommand As Boolean
		Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
		Dim Timer As Stopwatch = Nothing
		Dim MELRADEXEx As MELRADEXException = Nothing

		Do
			' If SaveChanges failed, then this status could be looping back and starting over again.
			' Save initial status values prior to calling SaveChanges.
			Dim cSaveLog As Action(Of String) = EntitiesContext.Database.Log
			RetryCommand = False
			MELRADEXEx = Nothing
			Try
				If cSPI.cMELRADEXLog.LogIsActive Then
					' Clear the entity interceptor log so the following routine can log the SaveChanges
					Timer = Stopwatch.StartNew
					TraceSaveChanges(EntitiesContext)
					RecordsUpdated = Await EntitiesContext.SaveChangesAsync()
					If cSPI.cMELRADEXLog.LogIsActive AndAlso Timer IsNot Nothing Then
						Timer.Stop()
						cSPI.cMELRADEXLog.InsertMsg(String.Format("SaveChanges: {0:n0} records updated, Duration={1:n3}ms, {2}", RecordsUpdated, Timer.ElapsedMilliseconds, CallingRoutine), True, True)
						Timer = Nothing
					End If
				Else
					' When logging is off, the save runs synchronously on the calling thread, even
					' in this Async method.
					RecordsUpdated = EntitiesContext.SaveChanges
				End If
			Catch ex As DbEntityValidationException
				Dim MsgBuilder As New StringBuilder(2048)
				MsgBuilder.Append("DbEntityValidationException: ")
				For Each EntityEntry In ex.EntityValidationErrors
					For Each ValueError In EntityEntry.ValidationErrors
						If MsgBuilder.Length > 0 Then MsgBuilder.Append(Environment.NewLine)
						MsgBuilder.AppendFormat("Property={0}, Message={1}", ValueError.PropertyName, ValueError.ErrorMessage)
					Next
					DisplayEntityItem(EntityEntry.Entry, MsgBuilder)
				Next
				MELRADEXEx = New MELRADEXException(MsgBuilder.ToString, ex)
			Catch ex As Exception
				MELRADEXEx = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
			Finally
				EntitiesContext.Database.Log = cSaveLog
				If Timer IsNot Nothing AndAlso Not RetryCommand Then
					Timer.Stop()
					Timer = Nothing
				End If
			End Try
		Loop While RetryCommand
		If MELRADEXEx IsNot Nothing Then
			MELRADEXEx.AddMessage(Environment.NewLine & MELRADEXBase.StackTrace(True, 1))
			Throw MELRADEXEx
		End If
		Return RecordsUpdated
	End Function

	Public Shared Async Function ExecuteSqlCommandAsync(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, ParamArray parameters() As Object) As Task(Of Integer)
		Return Await ExecuteSqlCommandAsync(EntitiesContext, sql, DBProviderConnectionString, MELRADEXBase.StackFrame(True, 2), parameters)
	End Function

	Public Shared Async Function ExecuteSqlCommandAsync(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, CallingRoutine As String, ParamArray parameters() As Object) As Task(Of Integer)
		' Implements an execution strategy to support DB Reconfiguration
		Dim RecordsUpdated As Integer = 0
		Dim RetryCommand As Boolean
		Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)

		Do
			' If ExecuteSqlCommand failed, then this status could be looping back and starting over again.
			RetryCommand = False
			Try
				If cSPI.cMELRADEXLog.LogIsActive AndAlso EntitiesContext.Database.Log Is Nothing Then
					' Only log the SqlCommand if the logging is active and an interceptor process is not monitoring this
					' Normal unitary SaveChanges call will have the interceptor called from a separate tread later
					TraceExecuteSqlParameters(sql, parameters)
				End If
				RecordsUpdated = Await EntitiesContext.Database.ExecuteSqlCommandAsync(sql, parameters)
				If cSPI.cMELRADEXLog.LogIsActive Then
					cSPI.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records affected, {1}", RecordsUpdated, CallingRoutine), True, True)
				End If
			Catch ex As Exception
				Dim ExMELRADEX As MELRADEXException = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
				If Not RetryCommand Then
					ExMELRADEX.AddMessage(Environment.NewLine & MELRADEXBase.StackTrace(True, 1))
					Throw ExMELRADEX
				End If
			End Try
		Loop While RetryCommand
		Return RecordsUpdated
	End Function

End Class
