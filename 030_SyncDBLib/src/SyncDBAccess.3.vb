' Keeps named settings and counters in MELRADEX_Control, one row per ItemName with string,
' integer, currency, float and date columns. The ControlValueGet overloads read the column that
' matches the default's type and return the default when the row or value is missing. The
' ControlValueSet overloads insert the row on first use; otherwise they read the value and update
' it only if it is unchanged, repeating until one row is written. The two increment methods hand
' out numbers from the integer or currency column the same way, and every public method holds the
' cADONet mutex throughout.
Imports LandaRia

Partial Public Class SyncDBAccess
    '-----------------------------------------------------------------------------------------------------------
    '   Control values (get and update) in the MELRADEX_Control table
    '
    '   Increment (get and update) a Number value in a control record 
    '    Inputs:  ItemName     = Name of Item to get and increment
    '             Increment    = Amount to increment next value by (optional)
    '             Mod11        = If true will return a value that agrees with the 11mod check digit algorithm
    '    Outputs: A number (for use) and also known as the next number
    '             NextNum    = The lowest number of a range of numbers (actual value returned)
    '             EndOfRange = The highest number of a range of numbers
    '
    '-----------------------------------------------------------------------------------------------------------
    Private Const m_SQLGetInt As String = "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    ''' <summary>
    ''' These read queries, together with m_SQLGetInt above, each return one column of the ItemName
    ''' row. Boolean values share the integer query and the IntegerValue column.
    ''' </summary>
    Private Const m_SQLGetDate As String = "SELECT DateValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Private Const m_SQLGetDec As String = "SELECT CurrencyValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Private Const m_SQLGetFloat As String = "SELECT FloatValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Private Const m_SQLGetString As String = "SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    ''' <summary>
    ''' Used when a Set or increment finds no row. All ten columns are written: unused ones get
    ''' zero, DBDateZero or an empty string, and AlterUser gets the logon id.
    ''' </summary>
    Private Const m_SQLInsertCtl As String = "INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [Integer2Value], [ItemDescription], [ItemName], [AlterDate], [AlterUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @Integer2Value, @ItemDescription, @ItemName, @AlterDate, @AlterUser, @StringValue)"
    ''' <summary>
    ''' Optimistic concurrency: the update matches only while IntegerValue still holds the value
    ''' read before it, or is still NULL (read as 0). A concurrent change makes it affect 0 rows, and
    ''' the calling loop reads again and retries.
    ''' </summary>
    Private Const m_SQLIncrCtl As String = "UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and (IntegerValue = @Original_IntegerValue OR IntegerValue IS NULL)"
    ''' <summary>
    ''' Currency counterpart of m_SQLIncrCtl, used by the Decimal Set and by ControlNumIncrementDec.
    ''' It matches while CurrencyValue still equals the value read or is NULL.
    ''' </summary>
    Private Const m_SQLIncrDecCtl As String = "UPDATE MELRADEX_Control SET CurrencyValue = @CurrencyValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and (CurrencyValue = @Original_CurrencyValue OR CurrencyValue IS NULL)"

    ''' <summary>
    ''' Reads StringValue. Nothing in oValue is treated as no row for ItemName and DBNull as a NULL
    ''' column, and both cases return DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As String) As String
        Dim lMethEnter As Integer
        Dim RetVal As String
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueGet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            Dim oValue As Object = Nothing
            cADONet.ExecuteCmd(m_SQLGetString, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
            If oValue Is Nothing OrElse IsDBNull(oValue) Then
                RetVal = DefaultValue
            Else
                RetVal = cSPI.MELRADEX_StringFromObj(oValue)
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads IntegerValue. DefaultValue is returned when the row is missing or the column is NULL.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Integer) As Integer
        Dim lMethEnter As Integer
        Dim RetVal As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueGet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            Dim oValue As Object = Nothing
            cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
            If oValue Is Nothing OrElse IsDBNull(oValue) Then
                RetVal = DefaultValue
            Else
                RetVal = CInt(oValue)
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads the Boolean from IntegerValue. CBool makes any non-zero number True, so 1 and -1 both
    ''' read as True and 0 reads as False.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Boolean) As Boolean
        Dim lMethEnter As Integer
        Dim RetVal As Boolean
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueGet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            Dim oValue As Object = Nothing
            cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
            If oValue Is Nothing OrElse IsDBNull(oValue) Then
                RetVal = DefaultValue
            Else
                RetVal = CBool(oValue)
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads DateValue. A missing row or NULL column returns the caller's DefaultValue, not
    ''' DBDateZero.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Date) As Date
        Dim lMethEnter As Integer
        Dim RetVal As Date
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueGet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            Dim oValue As Object = Nothing
            cADONet.ExecuteCmd(m_SQLGetDate, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
            If oValue Is Nothing OrElse IsDBNull(oValue) Then
                RetVal = DefaultValue
            Else
                RetVal = CDate(oValue)
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads the Double from FloatValue, and the next overload reads the Decimal from
    ''' CurrencyValue, with the same default rule.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Double) As Double
        Dim lMethEnter As Integer
        Dim RetVal As Double
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueGet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            Dim oValue As Object = Nothing
            cADONet.ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
            If oValue Is Nothing OrElse IsDBNull(oValue) Then
                RetVal = DefaultValue
            Else
                RetVal = CDbl(oValue)
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Decimal) As Decimal
        Dim lMethEnter As Integer
        Dim RetVal As Decimal
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueGet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            Dim oValue As Object = Nothing
            cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
            If oValue Is Nothing OrElse IsDBNull(oValue) Then
                RetVal = DefaultValue
            Else
                RetVal = CDec(oValue)
            End If
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' The Long value is split across IntegerValue and CurrencyValue and rejoined by
    ''' MELRADEX_IntegersToLong. DateValue and AlterDate are returned ByRef. With no row, both are
    ''' DBDateZero and DefaultValue is returned.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Long, Optional ByRef AlterDate As Date? = Nothing, Optional ByRef DateValue As Date? = Nothing) As Long
        Dim lMethEnter As Integer
        Dim RetVal As Long
        Dim dt As New DataTable
        Dim SQL As String = ""
        ' Dates the caller did not supply start as DBDateZero. Both dates are then overwritten
        ' from the row, or set to DBDateZero again when no row exists.
        If Not AlterDate.HasValue Then AlterDate = MELRADEXBase.DBDateZero
        If Not DateValue.HasValue Then DateValue = MELRADEXBase.DBDateZero
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueGet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            ' Reads all four columns in one query, because the Long is rebuilt from two of them
            ' and the two dates go back through the ByRef parameters.
            cADONet.FillDataTable("SELECT CurrencyValue, IntegerValue, DateValue, AlterDate FROM MELRADEX_Control WHERE ItemName=@ItemName", Nothing, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, False, dt, 0, Nothing, Nothing, False)
            With dt
                If .Rows.Count > 0 Then
                    ' Only the first row is used. CurrencyValue is converted with CInt, matching
                    ' the Integer halves that the Long overload of ControlValueSet writes.
                    RetVal = MELRADEXBase.MELRADEX_IntegersToLong(CInt(.Rows(0)("IntegerValue")), CInt(.Rows(0)("CurrencyValue")))
                    DateValue = CDate(.Rows(0)("DateValue"))
                    AlterDate = CDate(.Rows(0)("AlterDate"))
                Else
                    RetVal = DefaultValue
                    DateValue = MELRADEXBase.DBDateZero
                    AlterDate = MELRADEXBase.DBDateZero
                End If
            End With
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
        Catch ex As Exception
            cSPI.MELRADEX_ErrAttach(0, "SQL=" & SQL, False, -1, False, , , ex, "")
            Throw
        Finally
            ' The DataTable is disposed in Finally whether or not the read succeeded.
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Writes NewValue into StringValue. A non-empty OriginalValue makes the write conditional: if
    ''' the stored string differs, nothing is written, OriginalValue receives the stored string, and
    ''' the method returns False.
    ''' </summary>
    Public Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As String, Optional ByRef OriginalValue As String = "", Optional ByVal NetUserId As String = "") As Boolean
        Dim RetVal As Boolean
        Dim lRows, lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueSet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If Len(NetUserId) = 0 Then NetUserId = cSPI.MELRADEX_GetLogonId()
            ' Nothing is saved as an empty string. Longer values are logged and cut to 255
            ' characters, so a 300-character value is logged as 300 and saved as its first 255.
            If NewValue Is Nothing Then NewValue = ""
            If Len(NewValue) > 255 Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("String is too long ({0} bytes) and is being truncated to {1} bytes. ", Len(NewValue), 255), True, True)
                NewValue = Left(NewValue, 255)
            End If
            ' lRows starts at 0, so the body runs at least once. It repeats while the conditional
            ' update matches no row, which happens when another writer changed StringValue between
            ' the read and the update; the next pass then reads the new value.
            Do While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetString, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                ' No row exists for ItemName, so one is inserted holding NewValue. lRows is then
                ' forced to 1, which ends the loop whatever count the insert reports.
                If oValue Is Nothing Then
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {0D, MELRADEXBase.DBDateZero, 0.0, 0, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), NewValue},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    ' A NULL column is compared as an empty string, and the update's IS NULL
                    ' clause still matches that row.
                    If IsDBNull(oValue) Then oValue = ""
                    ' An empty OriginalValue means no check, so an empty expected value cannot be
                    ' tested. Exit Try skips RetVal = True, and the Finally still releases the
                    ' mutex.
                    If Len(OriginalValue) > 0 AndAlso cSPI.MELRADEX_StringFromObj(oValue) <> OriginalValue Then
                        OriginalValue = cSPI.MELRADEX_StringFromObj(oValue)
                        Exit Try
                    End If
                    ' The update affects one row only while StringValue still holds what was read,
                    ' or is NULL, and it stamps the current UTC time and logon id. Unlike the
                    ' other Set overloads, an unchanged string is still written, which refreshes
                    ' AlterDate.
                    lRows = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET StringValue = @StringValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and (StringValue = @Original_StringValue OR StringValue IS NULL)", CommandType.Text, 600,
                        New Object() {NewValue, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, cSPI.MELRADEX_StringFromObj(oValue)},
                        New String() {"@StringValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_StringValue"}, Nothing, False)
                End If
            Loop
            RetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Integer.MinValue as OriginalValue means no check. Any other value must equal the stored
    ''' IntegerValue (NULL reads as 0); otherwise OriginalValue receives the stored value and the
    ''' method returns False.
    ''' </summary>
    Public Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Integer, Optional ByRef OriginalValue As Integer = Integer.MinValue, Optional ByVal NetUserId As String = "") As Boolean
        Dim RetVal As Boolean
        Dim lRows, lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueSet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If Len(NetUserId) = 0 Then NetUserId = cSPI.MELRADEX_GetLogonId()
            Do While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                If oValue Is Nothing Then
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {0D, MELRADEXBase.DBDateZero, 0.0, NewValue, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    If IsDBNull(oValue) Then oValue = 0
                    If OriginalValue <> Integer.MinValue AndAlso CInt(oValue) <> OriginalValue Then
                        OriginalValue = CInt(oValue)
                        Exit Try
                    End If
                    ' When the values are equal, the update is skipped: a message is logged, lRows
                    ' = 1 ends the loop, the method returns True, and AlterDate is left untouched.
                    If CInt(oValue) = NewValue Then
                        cSPI.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        lRows = 1
                    Else
                        ' The value read is passed as @Original_IntegerValue. If 0 rows are
                        ' affected, the value changed concurrently and another pass follows.
                        lRows = cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600,
                            New Object() {NewValue, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, CInt(oValue)},
                            New String() {"@IntegerValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                    End If
                End If
            Loop
            RetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' The Boolean is stored in IntegerValue as 1 or 0. No Boolean value is free to mean "no
    ''' check", so TestOrigValue turns the OriginalValue comparison on.
    ''' </summary>
    Public Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Boolean, Optional ByRef OriginalValue As Boolean = False, Optional ByVal NetUserId As String = "", Optional ByVal TestOrigValue As Boolean = False) As Boolean
        Dim RetVal As Boolean
        Dim lRows, lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueSet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If Len(NetUserId) = 0 Then NetUserId = cSPI.MELRADEX_GetLogonId()
            Do While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                If oValue Is Nothing Then
                    ' CInt(True) is -1 in Visual Basic and Math.Abs turns it into 1, so True is
                    ' stored as 1 and False as 0.
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {0D, MELRADEXBase.DBDateZero, 0.0, Math.Abs(CInt(NewValue)), 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    ' NULL reads as False, and the update's IS NULL clause still matches such a
                    ' row.
                    If IsDBNull(oValue) Then oValue = False
                    If TestOrigValue AndAlso CBool(oValue) <> OriginalValue Then
                        OriginalValue = CBool(oValue)
                        Exit Try
                    End If
                    If CBool(oValue) = NewValue Then
                        cSPI.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        lRows = 1
                    Else
                        ' The original value passed is the stored number converted with CInt, for
                        ' example 5 for a row that reads as True. The match therefore works
                        ' however the row was first written.
                        lRows = cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600,
                            New Object() {Math.Abs(CInt(NewValue)), Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, CInt(oValue)},
                            New String() {"@IntegerValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                    End If
                End If
            Loop
            RetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' #2/1/1900# as OriginalValue means no check. A NULL DateValue reads as DBDateZero, both for
    ''' the comparisons and as the update's original value.
    ''' </summary>
    Public Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Date, Optional ByRef OriginalValue As Date = #2/1/1900#, Optional ByVal NetUserId As String = "") As Boolean
        Dim RetVal As Boolean
        Dim lRows, lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueSet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If Len(NetUserId) = 0 Then NetUserId = cSPI.MELRADEX_GetLogonId()
            Do While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetDate, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                If oValue Is Nothing Then
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {0D, NewValue, 0.0, 0, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    If IsDBNull(oValue) Then oValue = MELRADEXBase.DBDateZero
                    If OriginalValue <> #2/1/1900# AndAlso CDate(oValue) <> OriginalValue Then
                        OriginalValue = CDate(oValue)
                        Exit Try
                    End If
                    If CDate(oValue) = NewValue Then
                        cSPI.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        lRows = 1
                    Else
                        ' Same optimistic write on DateValue. It matches while DateValue equals
                        ' the value read or is NULL.
                        lRows = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET DateValue = @DateValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and (DateValue = @Original_DateValue OR DateValue IS NULL)", CommandType.Text, 600,
                            New Object() {NewValue, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, CDate(oValue)},
                            New String() {"@DateValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_DateValue"}, Nothing, False)
                    End If
                End If
            Loop
            RetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Double.MinValue as OriginalValue means no check, and a NULL FloatValue reads as 0.0.
    ''' </summary>
    Public Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Double, Optional ByRef OriginalValue As Double = Double.MinValue, Optional ByVal NetUserId As String = "") As Boolean
        Dim RetVal As Boolean
        Dim lRows, lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueSet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If Len(NetUserId) = 0 Then NetUserId = cSPI.MELRADEX_GetLogonId()
            Do While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                If oValue Is Nothing Then
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {0D, MELRADEXBase.DBDateZero, NewValue, 0, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    If IsDBNull(oValue) Then oValue = 0.0
                    If OriginalValue <> Double.MinValue AndAlso CDbl(oValue) <> OriginalValue Then
                        OriginalValue = CDbl(oValue)
                        Exit Try
                    End If
                    If CDbl(oValue) = NewValue Then
                        cSPI.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        lRows = 1
                    Else
                        lRows = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET FloatValue = @FloatValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and (FloatValue = @Original_FloatValue OR FloatValue IS NULL)", CommandType.Text, 600,
                            New Object() {NewValue, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, CDbl(oValue)},
                            New String() {"@FloatValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_FloatValue"}, Nothing, False)
                    End If
                End If
            Loop
            RetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Decimal.MinValue as OriginalValue means no check. The value goes to CurrencyValue, NULL
    ''' reads as 0, and the update uses m_SQLIncrDecCtl.
    ''' </summary>
    Public Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Decimal, Optional ByRef OriginalValue As Decimal = Decimal.MinValue, Optional ByVal NetUserId As String = "") As Boolean
        Dim RetVal As Boolean
        Dim lRows, lMethEnter As Integer
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueSet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If Len(NetUserId) = 0 Then NetUserId = cSPI.MELRADEX_GetLogonId()
            Do While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                If oValue Is Nothing Then
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {NewValue, MELRADEXBase.DBDateZero, 0.0, 0, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    If IsDBNull(oValue) Then oValue = 0D
                    If OriginalValue <> Decimal.MinValue AndAlso CDec(oValue) <> OriginalValue Then
                        OriginalValue = CDec(oValue)
                        Exit Try
                    End If
                    If CDec(oValue) = NewValue Then
                        cSPI.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                        lRows = 1
                    Else
                        lRows = cADONet.ExecuteCmd(m_SQLIncrDecCtl, CommandType.Text, 600,
                            New Object() {NewValue, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, CDec(oValue)},
                            New String() {"@CurrencyValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_CurrencyValue"}, Nothing, False)
                    End If
                End If
            Loop
            RetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' MELRADEX_LongToIntegers splits the Long into IntValue and CurValue, which are stored in
    ''' IntegerValue and CurrencyValue. DateValue is written along with them. Long.MinValue for
    ''' OriginalValue means no check.
    ''' </summary>
    Public Function ControlValueSet(ByVal ItemName As String, ByVal NewValue As Long, Optional ByRef OriginalValue As Long = Long.MinValue, Optional ByVal NetUserId As String = "", Optional ByVal DateValue As Date? = Nothing) As Boolean
        Dim RetVal As Boolean
        Dim lRows, lMethEnter, IntValue, CurValue As Integer
        Dim dt As New DataTable
        ' DateValue defaults to DBDateZero, and any date at or below DBDateZero is replaced below
        ' by the current UTC time.
        If Not DateValue.HasValue Then DateValue = MELRADEXBase.DBDateZero
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlValueSet", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            If Len(NetUserId) = 0 Then NetUserId = cSPI.MELRADEX_GetLogonId()
            Dim SQL As String
            If DateValue <= MELRADEXBase.DBDateZero Then DateValue = Date.UtcNow
            ' The Integer pair is computed once, before the loop, and reused by the insert and by
            ' every retried update.
            MELRADEXBase.MELRADEX_LongToIntegers(IntValue, CurValue, NewValue)
            ' This loop ends once lRows reaches 1 or more. The read loads a full row into a
            ' DataTable, because both halves are needed to rebuild the current Long.
            While lRows < 1
                SQL = "SELECT * FROM MELRADEX_Control WHERE ItemName = @ItemName"
                cADONet.FillDataTable(SQL, Nothing, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, False, dt, 0, Nothing, Nothing, False)
                With dt
                    If .Rows.Count = 0 Then
                        lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                            New Object() {CurValue, DateValue, 0.0, IntValue, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                            New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                        lRows = 1
                    Else
                        ' The current stored Long, rebuilt from the first row. It feeds both the
                        ' OriginalValue check and the no-change test.
                        Dim CurrentValue As Long = MELRADEXBase.MELRADEX_IntegersToLong(CInt(.Rows(0)("IntegerValue")), CInt(.Rows(0)("CurrencyValue")))
                        If OriginalValue <> Long.MinValue AndAlso OriginalValue <> CurrentValue Then
                            OriginalValue = CurrentValue
                            Exit Try
                        End If
                        If CurrentValue = NewValue Then
                            cSPI.cMELRADEXLog.InsertMsg("No change in value. NewValue=" & NewValue, True, True)
                            lRows = 1
                        Else
                            ' The update matches only while both halves still equal what was read,
                            ' with CurrencyValue compared as Decimal. Unlike the single-column
                            ' updates, there is no IS NULL alternative here.
                            lRows = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, CurrencyValue = @CurrencyValue, DateValue = @DateValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue and CurrencyValue = @Original_CurrencyValue", CommandType.Text, 600,
                                New Object() {IntValue, CDec(CurValue), DateValue, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, CInt(.Rows(0)("IntegerValue")), CDec(.Rows(0)("CurrencyValue"))},
                                New String() {"@IntegerValue", "@CurrencyValue", "@DateValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_IntegerValue", "@Original_CurrencyValue"}, Nothing, False)
                        End If
                    End If
                End With
            End While
            RetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the next number from IntegerValue and reserves Increment numbers, storing
    ''' EndOfRange, the last number reserved. Example with Increment 10: with no row it returns 1
    ''' and stores 10; with 10 stored it returns 11 and stores 20. NextNum and EndOfRange carry the
    ''' range back so the caller can pass them in again.
    ''' </summary>
    Public Function ControlNumIncrement(ByVal ItemName As String, Optional ByVal Increment As Integer = 1, Optional ByVal Mod11 As Boolean = False, Optional ByRef NextNum As Integer = 0, Optional ByRef EndOfRange As Integer = 0) As Integer
        Dim lMethEnter, lRows As Integer
        Dim RetVal As Integer = 0
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlNumIncrement", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            ' The reuse path runs only when both ByRef values are non-zero. Example: NextNum 11
            ' and EndOfRange 20 return 12 without touching the table. From NextNum 19 the
            ' candidate is 20, which is not below EndOfRange, so a new range is read instead.
            If NextNum <> 0 AndAlso EndOfRange <> 0 Then
                ' Use the next number of the range already allocated
                If Mod11 Then
                    ' The step to the next number is decided by cADONet.CheckDigitMod11Next
                    ' instead of adding 1.
                    RetVal = cADONet.CheckDigitMod11Next(NextNum)
                Else
                    RetVal = NextNum + 1
                End If
                If RetVal < EndOfRange Then Exit Try
            End If
            ' Reads, computes and conditionally updates until exactly one row is written. A
            ' concurrent increment makes the update match nothing, and the next pass reads the new
            ' stored value.
            Do While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                ' On first use of ItemName, numbering starts at 1, or at the Mod11 value after 1.
                ' The row is inserted holding EndOfRange.
                If oValue Is Nothing Then
                    RetVal = 1
                    If Mod11 Then RetVal = cADONet.CheckDigitMod11Next(RetVal)
                    ' A zero or negative Increment would put EndOfRange below RetVal, so it is
                    ' raised to RetVal and a range always holds at least one number. Example:
                    ' RetVal 5 with Increment 0 gives 5 + 0 - 1 = 4, which is raised to 5.
                    EndOfRange = RetVal + Increment - 1
                    If EndOfRange < RetVal Then EndOfRange = RetVal
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {0D, MELRADEXBase.DBDateZero, 0.0, EndOfRange, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    ' A NULL IntegerValue counts as 0, so the first number returned is 1, and the
                    ' update's IS NULL clause matches that row.
                    If IsDBNull(oValue) Then oValue = 0
                    ' The update below matches the value as stored, before any restart.
                    Dim StoredValue As Integer = CInt(oValue)
                    ' Numbering restarts near the top of the Integer range. CDec moves the
                    ' subtraction into Decimal, so a negative Increment cannot overflow it. After
                    ' a restart oValue is 1, so the next number is 2, or the Mod11 value after 1.
                    If CInt(oValue) >= CDec(Integer.MaxValue) - Increment Then oValue = 1
                    If Mod11 Then
                        RetVal = cADONet.CheckDigitMod11Next(CInt(oValue))
                    Else
                        RetVal = CInt(oValue) + 1
                    End If
                    EndOfRange = RetVal + Increment - 1
                    If EndOfRange < RetVal Then EndOfRange = RetVal
                    ' Stores EndOfRange as the new IntegerValue, using the previous stored value
                    ' as the concurrency check.
                    lRows = cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600,
                        New Object() {EndOfRange, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, StoredValue},
                        New String() {"@IntegerValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                End If
            Loop
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' NextNum is set in Finally, so it also receives RetVal on the reuse path, which
            ' leaves through Exit Try.
            NextNum = RetVal
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning NextNum=" & NextNum & ", EndOfRange=" & EndOfRange, True, True)
            End If
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Currency counterpart with no Mod11 or ByRef range. It returns the first number of the
    ''' reserved block and stores the last. Example with Increment 5: with no row it returns 1 and
    ''' stores 5; with 15 stored it returns 16 and stores 20.
    ''' </summary>
    Public Function ControlNumIncrementDec(ByVal ItemName As String, Optional ByVal Increment As Decimal = 1D) As Decimal
        Dim lMethEnter, lRows As Integer
        Dim RetVal As Decimal = 0D
        Try
            lMethEnter = cSPI.MELRADEXEnter("SyncDBAccess.ControlNumIncrementDec", MELRADEXBase.EnterExitTraceLevels.enhance)
            cADONet.LockAdoNet.WaitOne()
            While lRows <> 1
                Dim oValue As Object = Nothing
                cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, oValue, True)
                If oValue Is Nothing Then
                    RetVal = 1D
                    lRows = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                        New Object() {RetVal + Increment - 1D, MELRADEXBase.DBDateZero, 0.0, 0, 0, "", ItemName, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ""},
                        New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    lRows = 1
                Else
                    ' NULL counts as 0. The original value passed to the update is then 0, and the
                    ' update's IS NULL clause still matches the row.
                    If IsDBNull(oValue) Then oValue = 0D
                    RetVal = CDec(oValue) + 1D
                    ' When RetVal comes within Increment of the fixed upper bound, numbering
                    ' restarts at 1. The update still uses the stored value as its original.
                    If RetVal >= 99999999999999D - Increment Then RetVal = 1D
                    lRows = cADONet.ExecuteCmd(m_SQLIncrDecCtl, CommandType.Text, 600,
                        New Object() {RetVal + Increment - 1D, Date.UtcNow, cSPI.MELRADEX_GetLogonId(), ItemName, CDec(oValue)},
                        New String() {"@CurrencyValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_CurrencyValue"}, Nothing, False)
                End If
            End While
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg("Returning value=" & RetVal, True, True)
            End If
            cSPI.MELRADEXExit(lMethEnter)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try
        Return RetVal
    End Function
End Class
