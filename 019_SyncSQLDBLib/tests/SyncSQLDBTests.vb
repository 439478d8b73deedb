Imports System.Data.Entity.Core.Mapping
Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Data.Entity.Core
Imports System.Runtime.Serialization

''' <summary>
''' Rules of the database library that need no SQL Server: the connection string ValidateDB builds
''' from a database entry (the /D /I /H values of the programs' command lines), what the log shows
''' of it, the check digits of ControlNumIncrement, the times SaveSyncDbConfig writes, the database
''' list file the programs read, and the model every context loads.
''' </summary>
Public Class SyncSQLDBTests

    Private Shared Function Invoke(Name As String, Target As Object, ParamArray Args() As Object) As Object
        Dim Method = GetType(SyncSQLDB).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
        Return Method.Invoke(Target, Args)
    End Function

    ''' <summary>
    ''' The entry ValidateDB makes for a database named on a command line (/D database, /I
    ''' instance, /H failover partner).
    ''' </summary>
    Private Shared Function EntryFromCommandLine(D As String, I As String, H As String) As SureSyncDBConfig.DBConfigRow
        Dim Config As New SureSyncDBConfig
        Dim MRUItem As New DbMRUItem With {.DatabaseName = D, .SQLInstanceName = I, .SQLFailoverPartner = H}
        Dim DBInfo = Config.DBConfig.NewDBConfigRow
        DBInfo.DatabaseName = MRUItem.DatabaseName
        DBInfo.DBConfigId = Guid.NewGuid
        DBInfo.FailoverPartner = MRUItem.SQLFailoverPartner
        DBInfo.SQLInstanceName = MRUItem.SQLInstanceName
        Return DBInfo
    End Function

    <Fact>
    Public Sub ConnectionStringFromCommandLineUsesWindowsLogonWithoutPassword()
        Dim Built = New SqlConnectionStringBuilder(CStr(Invoke("ProviderConnectionString", Nothing, EntryFromCommandLine("SyncDB", "SQL01\SYNC", "SQL02\SYNC"), "sa", "")))
        Assert.Equal("SQL01\SYNC", Built.DataSource)
        Assert.Equal("SyncDB", Built.InitialCatalog)
        Assert.Equal("SQL02\SYNC", Built.FailoverPartner)
        Assert.True(Built.MultipleActiveResultSets)
        Assert.True(Built.IntegratedSecurity)
        Assert.Equal("", Built.UserID)
        Assert.Equal("EntityFramework", Built.ApplicationName)
    End Sub

    <Fact>
    Public Sub ConnectionStringWithPasswordUsesSqlLogonAndNoFailoverPartnerWhenNoneGiven()
        Dim Built = New SqlConnectionStringBuilder(CStr(Invoke("ProviderConnectionString", Nothing, EntryFromCommandLine("SyncDB", "SQL01", Nothing), "syncuser", "p;w'd")))
        Assert.False(Built.IntegratedSecurity)
        Assert.Equal("syncuser", Built.UserID)
        Assert.Equal("p;w'd", Built.Password)
        Assert.Equal("", Built.FailoverPartner)
    End Sub

    <Fact>
    Public Sub LoggedConnectionStringHidesTheSqlCredentials()
        Dim Text = CStr(Invoke("ProviderConnectionString", Nothing, EntryFromCommandLine("SyncDB", "SQL01", ""), "syncuser", "secret"))
        Dim Shown = CStr(Invoke("DisplayableConnectionString", Nothing, Text))
        Assert.DoesNotContain("secret", Shown)
        Assert.DoesNotContain("syncuser", Shown)
        Assert.Contains("(SQL credentials);", Shown)
        Assert.Contains("Initial Catalog=SyncDB", Shown)
        Dim WindowsLogon = CStr(Invoke("ProviderConnectionString", Nothing, EntryFromCommandLine("SyncDB", "SQL01", ""), "", ""))
        Assert.Equal(WindowsLogon, CStr(Invoke("DisplayableConnectionString", Nothing, WindowsLogon)))
    End Sub

    <Fact>
    Public Sub CheckDigitMod11WeightsDigitsFromTheRightAndRefusesTenOrEleven()
        Dim Db = FormatterServices.GetUninitializedObject(GetType(SyncSQLDB))
        Assert.Equal(1236L, CLng(Invoke("CheckDigitMod11", Db, 123L)))
        ' 1 * 2 = 2, 11 - 2 = 9
        Assert.Equal(19L, CLng(Invoke("CheckDigitMod11", Db, 1L)))
        ' 5 * 2 = 10, 11 - 10 = 1 ; 6 * 2 = 12, 12 Mod 11 = 1 -> check digit 10 is refused
        Assert.Equal(51L, CLng(Invoke("CheckDigitMod11", Db, 5L)))
        Assert.Equal(0L, CLng(Invoke("CheckDigitMod11", Db, 6L)))
        ' weights run 2..9 and start again at 2 for the ninth digit
        Assert.Equal(1111111111L * 10 + (11 - ((2 + 3 + 4 + 5 + 6 + 7 + 8 + 9 + 2 + 3) Mod 11)), CLng(Invoke("CheckDigitMod11", Db, 1111111111L)))
    End Sub

    <Fact>
    Public Sub CheckDigitMod11NextSkipsBasesWithoutAValidDigit()
        Dim Db = FormatterServices.GetUninitializedObject(GetType(SyncSQLDB))
        Assert.Equal(1244L, CLng(Invoke("CheckDigitMod11Next", Db, 1236L)))
        ' base 5 is followed by 6, which has no digit, so 7 (7 * 2 = 14, 11 - 3 = 8) comes next
        Assert.Equal(78L, CLng(Invoke("CheckDigitMod11Next", Db, 51L)))
        ' a fresh counter (0) gives the first number ControlNumIncrement hands out with Mod11
        Assert.Equal(19L, CLng(Invoke("CheckDigitMod11Next", Db, 0L)))
    End Sub

    Private Shared Function NewEntry(Config As SureSyncDBConfig, Name As String, LastAccess As Date) As SureSyncDBConfig.DBConfigRow
        Dim Row = Config.DBConfig.NewDBConfigRow
        Row.DBConfigId = Guid.NewGuid
        Row.DatabaseName = Name
        Row.SQLInstanceName = "SQL01"
        Row.LastAccess = LastAccess
        Row.Flags = 0
        Config.DBConfig.AddDBConfigRow(Row)
        Return Row
    End Function

    <Fact>
    Public Sub ForceAllUTCTimesDropsTheKindAndKeepsRowStates()
        Dim Config As New SureSyncDBConfig
        Dim Saved = NewEntry(Config, "Saved", New Date(2024, 3, 1, 10, 0, 0, DateTimeKind.Utc))
        Dim Gone = NewEntry(Config, "Gone", Date.UtcNow)
        Config.AcceptChanges()
        Dim Added = NewEntry(Config, "Added", New Date(2024, 3, 2, 11, 0, 0, DateTimeKind.Local))
        Gone.Delete()

        SyncSQLDB.ForceAllUTCTimes(Config)

        Assert.Equal(DateTimeKind.Unspecified, Saved.LastAccess.Kind)
        Assert.Equal(New Date(2024, 3, 1, 10, 0, 0), Saved.LastAccess)
        Assert.Equal(DataRowState.Unchanged, Saved.RowState)
        Assert.Equal(DateTimeKind.Unspecified, Added.LastAccess.Kind)
        Assert.Equal(DataRowState.Added, Added.RowState)
        Assert.Equal(DataRowState.Deleted, Gone.RowState)
    End Sub

    <Fact>
    Public Sub SavedDatabaseListReadsBackAndAMissingFlagsIsSeen()
        Dim Config As New SureSyncDBConfig
        Dim Row = NewEntry(Config, "SyncDB", New Date(2024, 3, 1))
        Row.FailoverPartner = "SQL02"
        Row.Register1 = "R1"
        Row.CertFindType = Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName
        Row.SetField(Of Object)("Flags", Nothing)
        Config.AcceptChanges()
        Dim FileName = IO.Path.GetTempFileName
        Try
            Config.WriteXml(FileName, XmlWriteMode.IgnoreSchema)
            ' As the programs load it (SyncSQLDB.LoadSyncDbConfig, the scheduler manager, the desktop).
            Dim Loaded As New SureSyncDBConfig
            Loaded.EnforceConstraints = False
            Loaded.ReadXml(FileName, XmlReadMode.Auto)
            Assert.Equal(1, Loaded.DBConfig.Count)
            With Loaded.DBConfig(0)
                Assert.True(.IsFlagsNull)
                Assert.Equal(Row.DBConfigId, .DBConfigId)
                Assert.Equal("SyncDB", .DatabaseName)
                Assert.Equal("SQL02", .FailoverPartner)
                Assert.Equal("R1", .Register1)
                Assert.Null(.Register2)
                Assert.True(.IsCertMatchValueNull)
                Assert.Equal(CInt(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName), .CertFindType)
                Assert.Throws(Of StrongTypingException)(Function() .Flags)
            End With
        Finally
            IO.File.Delete(FileName)
        End Try
    End Sub

    ''' <summary>
    ''' The model CreateDBContext names (res://*/SyncDBModel.csdl|ssdl|msl) as EF loads it: the
    ''' mapping generates its views, each entity set is a set of SureSyncEntities, each of its
    ''' properties stands on the entity class with the same type, and the control rows are kept in
    ''' SPI_Controls, the table the given SQL updates. (EF's own class scan reads every type of the
    ''' library, WPF windows included, and so is not run here: Mono has no WPF.)
    ''' </summary>
    <Fact>
    Public Sub EmbeddedModelMapsEverySetOfTheContextToItsClassAndTable()
        Dim Library = GetType(SureSyncEntities).Assembly
        Dim Workspace As New MetadataWorkspace({"res://*/SyncDBModel.csdl", "res://*/SyncDBModel.ssdl", "res://*/SyncDBModel.msl"}, {Library})
        Dim Mapping = CType(Workspace.GetItemCollection(DataSpace.CSSpace), StorageMappingItemCollection)
        Dim Errors As New List(Of EdmSchemaError)
        Mapping.GenerateViews(Errors)
        Assert.Empty(Errors)

        Dim Container = Workspace.GetEntityContainer("SureSyncEntities", DataSpace.CSpace)
        Dim Sets = GetType(SureSyncEntities).GetProperties.Where(Function(p) p.PropertyType.IsGenericType).ToDictionary(Function(p) p.Name, Function(p) p.PropertyType.GetGenericArguments(0))
        Assert.Equal(Sets.Keys.OrderBy(Function(n) n), Container.EntitySets.Select(Function(s) s.Name).OrderBy(Function(n) n))
        For Each EntitySet In Container.EntitySets
            Dim EntityClass = Sets(EntitySet.Name)
            Assert.Equal(EntityClass.Name, EntitySet.ElementType.Name)
            For Each Member In EntitySet.ElementType.Properties
                Dim Prop = EntityClass.GetProperty(Member.Name)
                Assert.True(Prop IsNot Nothing, $"{EntityClass.Name}.{Member.Name}")
                Dim Expected = CType(Member.TypeUsage.EdmType, PrimitiveType).ClrEquivalentType
                Assert.Equal(If(Member.Nullable AndAlso Expected.IsValueType, GetType(Nullable(Of )).MakeGenericType(Expected), Expected), Prop.PropertyType)
            Next
            For Each Navigation In EntitySet.ElementType.NavigationProperties
                Assert.True(EntityClass.GetProperty(Navigation.Name) IsNot Nothing, $"{EntityClass.Name}.{Navigation.Name}")
            Next
        Next

        Dim Store = Workspace.GetItems(Of EntityContainer)(DataSpace.SSpace).Single
        Dim ControlTable = Store.GetEntitySetByName("MELRADEX_Controls", False)
        Assert.Equal("SPI_Controls", CStr(ControlTable.MetadataProperties("Table").Value))
    End Sub

    ''' <summary>
    ''' The code sets every key itself (a new server takes the highest ServerId + 1, 016's
    ''' CreateNewServersRow; 004 copies servers with the ids their root paths name), so neither the
    ''' conceptual nor the store model lets the database number a key, and EF inserts the given value.
    ''' </summary>
    <Fact>
    Public Sub NoKeyOfTheModelIsStoreGeneratedSoServerIdsAreInsertedAsTheCodeSetsThem()
        Dim Workspace As New MetadataWorkspace({"res://*/SyncDBModel.csdl", "res://*/SyncDBModel.ssdl", "res://*/SyncDBModel.msl"}, {GetType(SureSyncEntities).Assembly})
        For Each Model In {DataSpace.CSpace, DataSpace.SSpace}
            Dim Types = Workspace.GetItems(Of EntityType)(Model)
            Dim Servers = Types.Single(Function(t) t.Name = If(Model = DataSpace.CSpace, "Server", "Servers"))
            Assert.Equal("ServerId", Servers.KeyMembers.Single.Name)
            For Each Table In Types
                For Each Key As EdmProperty In Table.KeyMembers
                    ' The conceptual model keeps it as an annotation, the store model as a facet.
                    Dim Generated = Key.MetadataProperties.Where(Function(m) m.Name.EndsWith("StoreGeneratedPattern")).Select(Function(m) m.Value.ToString)
                    Assert.True(Key.StoreGeneratedPattern = StoreGeneratedPattern.None AndAlso Generated.All(Function(v) v = "None"), $"{Model} {Table.Name}.{Key.Name}")
                Next
            Next
        Next
    End Sub

End Class
