''' <summary>
''' Maps a row of an old-format table onto a new entity: each column whose name matches a
''' settable property of the entity is copied; before version 80 the alter columns are named
''' LastAlterDate and LastAlterUser.
''' </summary>
Public Module ConvertRecords

    Public Function ScheduleFromRecord(Record As IDataRecord, SourceDBVersion As Integer) As Schedule
        Dim cSchedule As New Schedule With {.AlterDate = Date.UtcNow, .AlterUser = "Upgrade"}
        CopyRecord(Record, cSchedule, SourceDBVersion)
        Return cSchedule
    End Function

    Public Sub CopyRecord(Record As IDataRecord, Entity As Object, SourceDBVersion As Integer)
        For i As Integer = 0 To Record.FieldCount - 1
            Dim sName As String = Record.GetName(i)
            If SourceDBVersion < 80 AndAlso sName.StartsWith("LastAlter", StringComparison.OrdinalIgnoreCase) Then
                sName = sName.Substring(4)
            End If
            Dim pProp = Entity.GetType().GetProperty(sName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            If pProp Is Nothing OrElse Not pProp.CanWrite OrElse Record.IsDBNull(i) Then Continue For
            Dim tTarget As Type = If(Nullable.GetUnderlyingType(pProp.PropertyType), pProp.PropertyType)
            Dim oValue As Object = Record.GetValue(i)
            If tTarget Is GetType(Guid) Then
                oValue = If(TypeOf oValue Is Guid, oValue, New Guid(oValue.ToString))
            ElseIf tTarget.IsPrimitive OrElse tTarget Is GetType(String) OrElse tTarget Is GetType(Date) OrElse tTarget Is GetType(Decimal) Then
                oValue = Convert.ChangeType(oValue, tTarget, Globalization.CultureInfo.InvariantCulture)
            Else
                Continue For
            End If
            pProp.SetValue(Entity, oValue, Nothing)
        Next
    End Sub

End Module
