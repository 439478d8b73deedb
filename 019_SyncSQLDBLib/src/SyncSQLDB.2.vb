' Provides typed reading and writing of named settings kept in the MELRADEX_Controls table,
' pass-through helpers for raw SQL commands and queries, a runner that splits a SQL script into
' GO-separated batches, and loading of an XML database configuration into a typed DataSet. Each
' ControlValueGet/ControlValueSet overload opens its own ReadCommitted context, takes the first
' row whose ItemName matches, maps one column (StringValue, BigIntValue, FloatValue or DateValue)
' to the .NET type, and disposes the context before returning. Setters insert a row with default
' fields when none exists, then stamp AlterDate in UTC and AlterUser before saving. Integer, Long
' and Boolean items share BigIntValue, while String and Guid items share StringValue, so one item
' name can be read back through either overload of a pair. The traced members pair a MELRADEXEnter
' with a MELRADEXExit in Finally, attach the exception and rethrow it, so callers always see the
' failure.
Imports WelreRix
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports System.Data.Entity

Partial Public Class SyncSQLDB
#Region "Properties"
#End Region
#Region "Data"
#Region "Handling"
    ''' <summary>
    ''' Runs a non-query SQL command on the given context through EntityHelper, together with the
    ''' provider connection string and the value from MELRADEXBase.StackFrame(True, 2) passed as
    ''' Source, and returns the integer EntityHelper reports. ExecuteSQLScript sends each of its
    ''' batches through this method.
    ''' </summary>
    Public Function ExecuteSqlCommand(ByVal EntitiesContext As SureSyncEntities, ByVal sql As String, ByVal ParamArray parameters() As Object) As Integer
        Dim Source As String = MELRADEXBase.StackFrame(True, 2)
        ExecuteSqlCommand = EntityHelper.ExecuteSqlCommand(EntitiesContext, sql, DBProviderConnectionString, Source, parameters)
    End Function
    ''' <summary>
    ''' String overload. The result is the StringValue of the first matching row. A missing row and
    ''' a stored empty string both return DefaultValue, so an empty string written with
    ''' ControlValueSet reads back as the default.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As String) As String
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        ' The query lambda below captures this local copy of the item name. The Finally log also
        ' reports it.
        Dim _ItemName As String = ItemName
        ' The default is assigned before anything can fail, so the log line in Finally always has
        ' a value to report, even when the lookup throws.
        ControlValueGet = DefaultValue
        ' SPILevel comes from MELRADEXEnter and is handed back to MELRADEXExit in the outer
        ' Finally. If Enter itself throws, Exit still runs with SPILevel at zero.
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueGet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                ' FirstOrDefault yields Nothing when no row matches. When several rows share the
                ' name, one of them is taken without any defined order, because the query has no
                ' OrderBy.
                ControlValueGet = EntityHelper.ExecuteLinqQuery(Of String)(Function()
                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                       Where c.ItemName = _ItemName
                                                                                       Select c.StringValue).FirstOrDefault
                                                                           End Function, "ControlValueGet")
                ' Len(Nothing) is 0 in VB, so this single test covers both the missing row and the
                ' empty column.
                If Len(ControlValueGet) = 0 Then ControlValueGet = DefaultValue   'Return default if zero length
            Finally
                ' The inner Finally releases the context even when the query throws, and it does
                ' so before the outer Catch attaches and rethrows the error.
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            ' A bare Throw rethrows the original exception with its stack intact, after
            ' SPI_AssertErrAttach has recorded it.
            Throw
        Finally
            ' This runs on failure too, and in that case it logs the DefaultValue set at the top.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} returned as {1}", _ItemName, ControlValueGet), True, True)
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Function
    ''' <summary>
    ''' String overload of the upsert. It finds the row by name or creates one, replaces
    ''' StringValue, stamps the change and saves through the shared SaveChanges.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As String)
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueSet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim ControlItem As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                                   Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                               End Function, "ControlItem")
                ' A new row starts with DBDateZero as DateValue and empty strings for AlterUser,
                ' ItemDescription and StringValue. Adding it to the set makes the later
                ' SaveChanges insert it, while an existing row is updated instead.
                If ControlItem Is Nothing Then
                    ControlItem = New MELRADEX_Control With {.ItemName = _ItemName,
                                                        .DateValue = MELRADEXBase.DBDateZero,
                                                        .AlterUser = "",
                                                        .ItemDescription = "",
                                                        .StringValue = ""}
                    EntitiesContext.MELRADEX_Controls.Add(ControlItem)
                End If
                ' Concatenating with "" turns a Nothing argument into an empty string, so the
                ' column never receives a null from this overload.
                ControlItem.StringValue = NewValue & ""
                ' AlterDate is recorded in UTC, not local time.
                ControlItem.AlterDate = DateTime.UtcNow
                ControlItem.AlterUser = SPIBaseW.UserAndMachineNames
                ' SaveChanges writes both the insert and the update cases. If it throws, the
                ' success message below is skipped and the error is rethrown.
                SaveChanges(EntitiesContext)
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
            ' This line is reached only after a successful save, because it sits outside the inner
            ' Try. A failure jumps straight to Catch.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} saved in the database as {1}", _ItemName, NewValue & ""), True, True)
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
    ''' <summary>
    ''' Integer overload. It reads BigIntValue. A missing row gives DefaultValue, but an existing
    ''' row returns its BigIntValue even when only another column of that item was ever written.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Integer) As Integer
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        ControlValueGet = DefaultValue
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueGet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim DBValue As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "DBValue")
                If DBValue Is Nothing Then
                    ControlValueGet = DefaultValue
                Else
                    ControlValueGet = DBValue.BigIntValue
                End If
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' The n0 format adds group separators and drops decimals, so 1234567 logs as 1,234,567
            ' under an en-US culture.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} returned as {1:n0}", _ItemName, ControlValueGet), True, True)
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Function
    ''' <summary>
    ''' Boolean overload. Any nonzero BigIntValue reads as True, so 5, -1 and 1 all give True and
    ''' only 0 gives False.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Boolean) As Boolean
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        ControlValueGet = DefaultValue
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueGet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim DBValue As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "DBValue")
                If DBValue Is Nothing Then
                    ControlValueGet = DefaultValue
                Else
                    ControlValueGet = (DBValue.BigIntValue <> 0)
                End If
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} returned as {1}", _ItemName, ControlValueGet), True, True)
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Function
    ''' <summary>
    ''' Integer overload of the upsert. The value widens into BigIntValue and shares that column
    ''' with the Long and Boolean overloads.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Integer)
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueSet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim ControlItem As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                                   Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                                           Where c.ItemName = _ItemName).FirstOrDefault
                                                                                               End Function, "ControlItem")
                If ControlItem Is Nothing Then
                    ControlItem = New MELRADEX_Control With {.ItemName = _ItemName,
                                                        .DateValue = MELRADEXBase.DBDateZero,
                                                        .AlterUser = "",
                                                        .ItemDescription = "",
                                                        .StringValue = ""}
                    EntitiesContext.MELRADEX_Controls.Add(ControlItem)
                End If
                ControlItem.BigIntValue = NewValue
                ControlItem.AlterDate = DateTime.UtcNow
                ControlItem.AlterUser = SPIBaseW.UserAndMachineNames
                SaveChanges(EntitiesContext)
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} saved in the database as {1:n0}", _ItemName, NewValue), True, True)
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
    ''' <summary>
    ''' Boolean overload of the upsert. VB converts True to -1 and False to 0 when assigning to
    ''' BigIntValue. The Boolean reader treats any nonzero as True, so the pair round-trips.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Boolean)
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueSet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim ControlItem As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                                   Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                               End Function, "ControlItem")
                If ControlItem Is Nothing Then
                    ControlItem = New MELRADEX_Control With {.ItemName = _ItemName,
                                                        .DateValue = MELRADEXBase.DBDateZero,
                                                        .AlterUser = "",
                                                        .ItemDescription = "",
                                                        .StringValue = ""}
                    EntitiesContext.MELRADEX_Controls.Add(ControlItem)
                End If
                ControlItem.BigIntValue = NewValue
                ControlItem.AlterDate = DateTime.UtcNow
                ControlItem.AlterUser = SPIBaseW.UserAndMachineNames
                SaveChanges(EntitiesContext)
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
            ' Boolean does not take the n0 format, so the log shows True or False as text.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} saved in the database as {1:n0}", _ItemName, NewValue), True, True)
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
    ''' <summary>
    ''' Long overload. It reads the same BigIntValue column as the Integer and Boolean overloads,
    ''' with DefaultValue only when the row is missing.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Long) As Long
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        ControlValueGet = DefaultValue
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueGet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim DBValue As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "DBValue")
                If DBValue Is Nothing Then
                    ControlValueGet = DefaultValue
                Else
                    ControlValueGet = DBValue.BigIntValue
                End If
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} returned as {1:n0}", _ItemName, ControlValueGet), True, True)
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Function
    ''' <summary>
    ''' Long overload of the upsert. It writes BigIntValue directly, so a value stored here reads
    ''' back unchanged through the Long getter.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Long)
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueSet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim ControlItem As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "ControlItem")
                If ControlItem Is Nothing Then
                    ControlItem = New MELRADEX_Control With {.ItemName = _ItemName,
                                                        .DateValue = MELRADEXBase.DBDateZero,
                                                        .AlterUser = "",
                                                        .ItemDescription = "",
                                                        .StringValue = ""}
                    EntitiesContext.MELRADEX_Controls.Add(ControlItem)
                End If
                ControlItem.BigIntValue = NewValue
                ControlItem.AlterDate = DateTime.UtcNow
                ControlItem.AlterUser = SPIBaseW.UserAndMachineNames
                SaveChanges(EntitiesContext)
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} saved in the database as {1:n0}", _ItemName, NewValue), True, True)
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
    ''' <summary>
    ''' Double overload. It reads FloatValue, with DefaultValue only when no row matches.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Double) As Double
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        ControlValueGet = DefaultValue
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueGet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim DBValue As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "DBValue")
                If DBValue Is Nothing Then
                    ControlValueGet = DefaultValue
                Else
                    ControlValueGet = DBValue.FloatValue
                End If
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} returned as {1}", _ItemName, ControlValueGet), True, True)
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Function
    ''' <summary>
    ''' Double overload of the upsert. It writes FloatValue and leaves the other columns of an
    ''' existing row as they were.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Double)
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueSet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim ControlItem As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "ControlItem")
                If ControlItem Is Nothing Then
                    ControlItem = New MELRADEX_Control With {.ItemName = _ItemName,
                                                        .DateValue = MELRADEXBase.DBDateZero,
                                                        .AlterUser = "",
                                                        .ItemDescription = "",
                                                        .StringValue = ""}
                    EntitiesContext.MELRADEX_Controls.Add(ControlItem)
                End If
                ControlItem.FloatValue = NewValue
                ControlItem.AlterDate = DateTime.UtcNow
                ControlItem.AlterUser = SPIBaseW.UserAndMachineNames
                SaveChanges(EntitiesContext)
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} saved in the database as {1}", _ItemName, NewValue), True, True)
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
    ''' <summary>
    ''' Date overload. It reads DateValue. A row created by any setter starts with DBDateZero in
    ''' that column, so an item first written through another type reads back as DBDateZero, not as
    ''' DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Date) As Date
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        ControlValueGet = DefaultValue
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueGet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim DBValue As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "DBValue")
                If DBValue Is Nothing Then
                    ControlValueGet = DefaultValue
                Else
                    ControlValueGet = DBValue.DateValue
                End If
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' The log uses a fixed sortable 24-hour pattern, for example 2000-01-02 13:04:05,
            ' whatever the current culture is.
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} returned as {1:yyyy-MM-dd HH:mm:ss}", _ItemName, ControlValueGet), True, True)
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Function
    ''' <summary>
    ''' Guid overload. It parses StringValue, which is the column the Guid setter writes.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Guid) As Guid
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        ControlValueGet = DefaultValue
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueGet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim DBValue As String = EntityHelper.ExecuteLinqQuery(Of String)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName
                                                                                               Select c.StringValue).FirstOrDefault
                                                                                           End Function, "DBValue")
                ' A missing row or an empty StringValue gives DefaultValue.
                If Len(DBValue) = 0 Then
                    ControlValueGet = DefaultValue
                Else
                    ' Text that is not a valid Guid makes the constructor throw FormatException.
                    ' That error is attached and rethrown, and the Finally log still reports
                    ' DefaultValue.
                    ControlValueGet = New Guid(DBValue)
                End If
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} returned as {1}", _ItemName, ControlValueGet), True, True)
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Function
    ''' <summary>
    ''' Date overload of the upsert, with an optional compare-before-write. When OriginalValue is
    ''' given and is not DBDateZero, the write happens only if the stored DateValue still equals
    ''' OriginalValue and the new value differs from it. Otherwise the method returns quietly,
    ''' without raising an error.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Date, Optional OriginalValue As Date? = Nothing)
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueSet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim ControlItem As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "ControlItem")
                If ControlItem Is Nothing Then
                    ControlItem = New MELRADEX_Control With {.ItemName = _ItemName,
                                                        .DateValue = MELRADEXBase.DBDateZero,
                                                        .AlterUser = "",
                                                        .ItemDescription = "",
                                                        .StringValue = ""}
                    EntitiesContext.MELRADEX_Controls.Add(ControlItem)
                ElseIf OriginalValue.HasValue Then
                    ' Passing DBDateZero as OriginalValue turns the check off and behaves as if no
                    ' original value had been given.
                    If OriginalValue <> MELRADEXBase.DBDateZero Then
                        ' If stored is T1 and OriginalValue is T0, nothing is saved and only a log
                        ' line records the mismatch. If stored is T1, OriginalValue is T1 and
                        ' NewValue is T2, the write goes ahead.
                        If ControlItem.DateValue <> OriginalValue Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} OriginalValue={1:yyyy-MM-dd HH:mm:ss} does not match current value of {2:yyyy-MM-dd HH:mm:ss}", _ItemName, OriginalValue, ControlItem.DateValue), True, True)
                            ' Exit Sub inside the Try still runs both Finally blocks, so the
                            ' context is disposed and MELRADEXExit is called. The saved message at
                            ' the end is not written.
                            Exit Sub
                        End If
                        ' This skips a write that would change nothing, so AlterDate and AlterUser
                        ' keep their earlier values. The test runs only inside the original-value
                        ' branch.
                        If NewValue = ControlItem.DateValue Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} is unchanged as {1:yyyy-MM-dd HH:mm:ss}", _ItemName, NewValue), True, True)
                            Exit Sub
                        End If
                    End If
                End If
                ControlItem.DateValue = NewValue
                ControlItem.AlterDate = DateTime.UtcNow
                ControlItem.AlterUser = SPIBaseW.UserAndMachineNames
                SaveChanges(EntitiesContext)
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} saved in the database as {1:yyyy-MM-dd HH:mm:ss}", _ItemName, NewValue), True, True)
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
    ''' <summary>
    ''' Guid overload of the upsert. It stores the Guid as text in StringValue, which the Guid
    ''' getter parses back.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Guid)
        Dim SPILevel As Integer
        Dim EntitiesContext As SureSyncEntities
        Dim _ItemName As String = ItemName
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".ControlValueSet", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            EntitiesContext = CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
            Try
                Dim ControlItem As MELRADEX_Control = EntityHelper.ExecuteLinqQuery(Of MELRADEX_Control)(Function()
                                                                                               Return (From c In EntitiesContext.MELRADEX_Controls
                                                                                               Where c.ItemName = _ItemName).FirstOrDefault
                                                                                           End Function, "ControlItem")
                If ControlItem Is Nothing Then
                    ControlItem = New MELRADEX_Control With {.ItemName = _ItemName,
                                                        .DateValue = MELRADEXBase.DBDateZero,
                                                        .AlterUser = "",
                                                        .ItemDescription = "",
                                                        .StringValue = ""}
                    EntitiesContext.MELRADEX_Controls.Add(ControlItem)
                End If
                ' ToString produces the hyphenated 36-character form, which the Guid(String)
                ' constructor in the getter accepts.
                ControlItem.StringValue = NewValue.ToString
                ControlItem.AlterDate = DateTime.UtcNow
                ControlItem.AlterUser = SPIBaseW.UserAndMachineNames
                SaveChanges(EntitiesContext)
            Finally
                If EntitiesContext IsNot Nothing Then EntitiesContext.Dispose()
            End Try
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Item={0} saved in the database as {1}", _ItemName, NewValue), True, True)
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
    ''' <summary>
    ''' Splits a script into lines, removes comments, and collects the remaining lines into batches
    ''' separated by GO lines. Each batch runs through ExecuteSqlCommand on the given context, in
    ''' script order, and the first failing batch stops the rest.
    ''' </summary>
    Private Sub ExecuteSQLScript(ByVal SQLScript As String, ByVal EntitiesContext As SureSyncEntities)
        Dim SPILevel As Integer
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.traceMethod)
            ' Tabs become spaces before splitting. Lines are split only on Environment.NewLine,
            ' and empty entries are dropped, so blank lines never reach the loop.
            Dim Scripts() As String = SQLScript.Replace(vbTab, " ").Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Dim Script As String = ""
            Dim InBlockComment As Boolean = False
            For Each txt As String In Scripts
                txt = txt.Trim
                ' Lines inside a block comment are skipped up to its closing */, and any text
                ' after the closing */ on that line is kept.
                If InBlockComment OrElse txt.StartsWith("/*") Then
                    Dim EndIndex As Integer = txt.IndexOf("*/", If(InBlockComment, 0, 2))
                    If EndIndex < 0 Then
                        InBlockComment = True
                        Continue For
                    End If
                    InBlockComment = False
                    txt = txt.Substring(EndIndex + 2).Trim
                End If
                ' This runs after any block-comment text has been removed, so a line that held
                ' only a comment, or is now empty, adds nothing to the batch.
                If txt.StartsWith("--") OrElse Len(txt) = 0 Then Continue For
                ' A "--" anywhere after the first character cuts the rest of the line, so "SELECT
                ' 1 -- note" becomes "SELECT 1 ". Index 0 never reaches here, because the line
                ' above already skips it.
                Dim CharIndex As Integer = txt.IndexOf("--")
                If CharIndex > 0 Then
                    txt = txt.Substring(0, CharIndex)
                End If
                ' Any line that starts with uppercase GO closes the current batch and is itself
                ' discarded. The test is case-sensitive, so "go" in lowercase is kept as SQL. A GO
                ' with no pending text is ignored.
                If txt.StartsWith("GO") Then
                    If Len(Script) > 0 Then
                        ExecuteSqlCommand(EntitiesContext, Script)
                        Script = ""
                    End If
                Else
                    ' Lines are joined with a leading space, so "SELECT 1" followed by "FROM t"
                    ' becomes " SELECT 1 FROM t".
                    Script = Script & " " & txt
                End If
            Next
            ' Text left after the last GO, or a script with no GO at all, still runs as a final
            ' batch.
            If Len(Script) > 0 Then
                ExecuteSqlCommand(EntitiesContext, Script)
            End If
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Runs a raw SQL query on the given context through EntityHelper, with the provider connection
    ''' string, and returns the rows as a List(Of T).
    ''' </summary>
    Public Function SqlQuery(Of T)(ByVal EntitiesContext As SureSyncEntities, ByVal sql As String, ByVal ParamArray parameters() As Object) As List(Of T)
        SqlQuery = EntityHelper.SqlQuery(Of T)(EntitiesContext, sql, DBProviderConnectionString, parameters)
    End Function
#End Region
#Region "SureSync (Database Configuration)"
    ''' <summary>
    ''' Ensures the configuration folder and the SyncDBConfig DataSet exist, then replaces the
    ''' DataSet contents with the XML file when that file is present. If the file is absent, the
    ''' method returns and any rows already in SyncDBConfig stay as they were.
    ''' </summary>
    Private Sub LoadSyncDbConfig()
        Dim SPILevel As Integer
        Try : SPILevel = cSPI.MELRADEXEnter(ModuleName & ".LoadSyncDbConfig", MELRADEXBase.EnterExitTraceLevels.traceMethod)
            ' The folder is created even when no file will be read, so later code can write the
            ' file there.
            If Not IO.Directory.Exists(SyncDBConfigFolder) Then IO.Directory.CreateDirectory(SyncDBConfigFolder)
            If SyncDBConfig Is Nothing Then SyncDBConfig = New SureSyncDBConfig
            ' The path is built by plain string concatenation, so SyncDBConfigFolder must already
            ' end with a path separator.
            Dim DBfileName As String = SyncDBConfigFolder & DBInfoFileName
            If Not IO.File.Exists(DBfileName) Then
                Exit Sub
            Else
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Loading database configuration from {0}", DBfileName), True, True)
                ' Constraints are suspended while the DataSet is cleared and refilled, so rows can
                ' arrive in any order from the file without tripping keys or relations part way
                ' through.
                SyncDBConfig.EnforceConstraints = False
                ' Clearing first makes the read a replacement, not a merge with rows from an
                ' earlier load.
                SyncDBConfig.Clear()
                SyncDBConfig.ReadXml(DBfileName, System.Data.XmlReadMode.Auto)
                For Each DBConfigItem As SureSyncDBConfig.DBConfigRow In SyncDBConfig.DBConfig
                    ' A null Flags is set to 0, because reading a null column through a typed
                    ' DataSet row property throws. Later readers of Flags can then read it
                    ' directly.
                    If DBConfigItem.IsFlagsNull Then DBConfigItem.Flags = 0
                Next
                ' AcceptChanges marks every loaded row, including the Flags fixes, as Unchanged,
                ' so the load itself is not reported as pending edits.
                SyncDBConfig.AcceptChanges()
                ' Turning constraints back on checks every loaded row at once. If the file's data
                ' breaks a constraint, this throws, and the error is attached and rethrown.
                SyncDBConfig.EnforceConstraints = True
            End If
        Catch ex As Exception : SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(SPILevel)
        End Try
    End Sub
#End Region
End Class
