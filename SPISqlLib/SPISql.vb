Imports System.Data.SqlClient
Imports LandaRia
Imports ZendaTec

''' <summary>
''' SQL Server work done in the calling process when the agent that serves a request runs on the
''' local machine: the same browse requests an agent's file I/O service answers (FileIOBrowse),
''' answered here through SqlClient. A browse runs as Start, Continue ... Close; each reply holds
''' up to NumberToReturn objects, and EndOfEnumeration marks the last page.
''' </summary>
Public Class SPISql

    Private ReadOnly m_SPI As MELRADEXBase
    Private ReadOnly m_Owner As Object
    Private m_Pending As New Queue(Of Object)

    Public Sub New(SPI As MELRADEXBase, Optional Owner As Object = Nothing)
        m_SPI = SPI
        m_Owner = Owner
    End Sub

    ''' <summary>
    ''' The databases of Request.SQLServer (Path names one database to look up alone), as
    ''' MELRADEXSqlDatabase objects with their last full, differential and log backup dates.
    ''' Errors come back in Request.ExceptionData.
    ''' </summary>
    Public Sub EnumerateServerDbs(Request As BrowseRequest)
        Enumerate(Request, "SPISql.EnumerateServerDbs", BrowseRequest.RequestTypes.StartSQLDbEnumeration,
                  BrowseRequest.RequestTypes.ContinueSQLDbEnumeration, BrowseRequest.RequestTypes.CloseSQLDbEnumeration, AddressOf ReadDatabases)
    End Sub

    ''' <summary>
    ''' One browse of either kind: Start reads all the objects (ReadAll) and returns the first page,
    ''' Continue the next, Close ends it; an error ends it with the error in Request.ExceptionData.
    ''' </summary>
    Private Sub Enumerate(Request As BrowseRequest, ProcName As String, StartType As BrowseRequest.RequestTypes,
                          ContinueType As BrowseRequest.RequestTypes, CloseType As BrowseRequest.RequestTypes,
                          ReadAll As Func(Of BrowseRequest, List(Of Object)))
        Dim LogIndent As Integer = 0
        Try
            If m_SPI IsNot Nothing Then LogIndent = m_SPI.MELRADEXEnter(ProcName)
            Request.ExceptionData = Nothing
            Select Case Request.RequestType
                Case StartType
                    m_Pending = New Queue(Of Object)(ReadAll(Request))
                    NextPage(Request, m_Pending)
                Case ContinueType
                    NextPage(Request, m_Pending)
                Case CloseType
                    EndEnumeration(Request)
            End Select
        Catch ex As Exception
            EndEnumeration(Request)
            Request.ExceptionData = New MELRADEXExceptionData(ex)
        Finally
            If m_SPI IsNot Nothing Then m_SPI.MELRADEXExit(LogIndent)
        End Try
    End Sub

    Private Sub EndEnumeration(Request As BrowseRequest)
        m_Pending.Clear()
        Request.EnumeratedObjects = Nothing
        Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.EndOfEnumeration
    End Sub

    ''' <summary>
    ''' The connection string for the request's server: integrated security, or the SQL login whose
    ''' name and password travel encoded in SQLReg1 and SQLReg2 when UseSQLAuthorization is set.
    ''' </summary>
    Public Shared Function ConnectionString(Request As BrowseRequest) As String
        Dim Builder As New SqlConnectionStringBuilder With {.DataSource = Request.SQLServer, .InitialCatalog = "master", .ConnectTimeout = 15}
        If (Request.Flags And BrowseRequest.BrowseFlags.UseSQLAuthorization) <> 0 Then
            Builder.IntegratedSecurity = False
            Builder.UserID = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(Request.SQLReg1)
            Builder.Password = SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(Request.SQLReg2, 2)
        Else
            Builder.IntegratedSecurity = True
        End If
        Return Builder.ConnectionString
    End Function

    Private Function ReadDatabases(Request As BrowseRequest) As List(Of Object)
        Dim Result As New List(Of Object)
        Dim Sql As String = "SELECT d.name, d.state," &
            " (SELECT MAX(b.backup_finish_date) FROM msdb.dbo.backupset b WHERE b.database_name = d.name AND b.type = 'D')," &
            " (SELECT MAX(b.backup_finish_date) FROM msdb.dbo.backupset b WHERE b.database_name = d.name AND b.type = 'I')," &
            " (SELECT MAX(b.backup_finish_date) FROM msdb.dbo.backupset b WHERE b.database_name = d.name AND b.type = 'L')" &
            " FROM sys.databases d WHERE (@Name IS NULL OR d.name = @Name) ORDER BY d.name"
        Using Conn As New SqlConnection(ConnectionString(Request))
            Conn.Open()
            Using Cmd As New SqlCommand(Sql, Conn)
                Cmd.Parameters.AddWithValue("@Name", If(String.IsNullOrEmpty(Request.Path), CObj(DBNull.Value), Request.Path))
                Using Reader As SqlDataReader = Cmd.ExecuteReader()
                    While Reader.Read()
                        Result.Add(New MELRADEXSqlDatabase With {
                            .DBName = Reader.GetString(0),
                            .Status = CInt(Reader.GetByte(1)),
                            .LastBkupDate = If(Reader.IsDBNull(2), Date.MinValue, Reader.GetDateTime(2)),
                            .LastDiffBackupDate = If(Reader.IsDBNull(3), Date.MinValue, Reader.GetDateTime(3)),
                            .LastLogBackupDate = If(Reader.IsDBNull(4), Date.MinValue, Reader.GetDateTime(4))})
                    End While
                End Using
            End Using
        End Using
        Return Result
    End Function


    ''' <summary>
    ''' The backup files in the staging folder Request.Path that Request.SQLServer can read, as
    ''' MELRADEXSqlBackupFile objects (backup type from RESTORE HEADERONLY, database files from
    ''' RESTORE FILELISTONLY). Files the server does not read as a backup are left out. Errors come
    ''' back in Request.ExceptionData.
    ''' </summary>
    Public Sub EnumerateStagingPath(Request As BrowseRequest)
        Enumerate(Request, "SPISql.EnumerateStagingPath", BrowseRequest.RequestTypes.StartSQLStagingPathEnumeration,
                  BrowseRequest.RequestTypes.ContinueSQLStagingPathEnumeration, BrowseRequest.RequestTypes.CloseSQLStagingPathEnumeration, AddressOf ReadBackupFiles)
    End Sub

    Private Function ReadBackupFiles(Request As BrowseRequest) As List(Of Object)
        Dim Result As New List(Of Object)
        Using Conn As New SqlConnection(ConnectionString(Request))
            Conn.Open()
            For Each FileName As String In IO.Directory.GetFiles(Request.Path).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                Dim BackupFile As New MELRADEXSqlBackupFile With {.BkupFileName = FileName}
                Try
                    Using Cmd As New SqlCommand("RESTORE HEADERONLY FROM DISK = @File", Conn)
                        Cmd.Parameters.AddWithValue("@File", FileName)
                        Using Reader As SqlDataReader = Cmd.ExecuteReader()
                            If Not Reader.Read() Then Continue For
                            BackupFile.BackupType = CType(CInt(Reader("BackupType")), ElvaVo.MELRADEXEnums.SQL_BackupTypes)
                        End Using
                    End Using
                    BackupFile.FileItems = FileList(Conn, FileName).ToArray
                Catch ex As SqlException
                    ' Not a backup the server can read.
                    Continue For
                End Try
                Result.Add(BackupFile)
            Next
        End Using
        Return Result
    End Function
    ''' <summary>The database files a backup holds (RESTORE FILELISTONLY): logical name, where they were, group, data or log.</summary>
    Private Shared Function FileList(Conn As SqlConnection, BackupFile As String) As List(Of SqlFileItem)
        Dim Files As New List(Of SqlFileItem)
        Using Cmd As New SqlCommand("RESTORE FILELISTONLY FROM DISK = @File", Conn)
            Cmd.Parameters.AddWithValue("@File", BackupFile)
            Using Reader As SqlDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Files.Add(New SqlFileItem With {
                        .LogicalName = CStr(Reader("LogicalName")),
                        .FileName = CStr(Reader("PhysicalName")),
                        .GroupName = If(IsDBNull(Reader("FileGroupName")), "", CStr(Reader("FileGroupName"))),
                        .IsLogFile = (CStr(Reader("Type")) = "L")})
                End While
            End Using
        End Using
        Return Files
    End Function

    ''' <summary>
    ''' Restores the database of Request's first path (server RootPath, database FileName, the SQL
    ''' login PathUserId/PathPassword when SQLAuthType asks SQL authentication) from the backup files
    ''' of its other paths, in their order: each checked first when the database path asks
    ''' InvokeSqlVerify, restored WITH NORECOVERY, the last WITH RECOVERY when it asks
    ''' InvokeSqlRecovery; a full backup moves the database files as the relocation flags say (to the
    ''' passed files, or all data and log files to the passed folders). Each path gets its result, the
    ''' database path the error; Cancel stops the statement running.
    ''' </summary>
    Public Sub RestoreDatabase(Request As FileTaskRequest, Cancel As Threading.CancellationToken)
        Dim LogIndent As Integer = 0
        Dim Db As ActionPath = Request.ActionPaths(0)
        Dim Server As New BrowseRequest With {.SQLServer = Db.RootPath, .SQLReg1 = Db.PathUserId, .SQLReg2 = Db.PathPassword,
            .Flags = If(Db.SQLAuthType = ElvaVo.MELRADEXEnums.SQL_DBAuthenticationCodes.UseSQLAuthentication, BrowseRequest.BrowseFlags.UseSQLAuthorization, 0)}
        Try
            If m_SPI IsNot Nothing Then LogIndent = m_SPI.MELRADEXEnter("SPISql.RestoreDatabase")
            Using Conn As New SqlConnection(ConnectionString(Server))
                Conn.Open()
                For i As Integer = 1 To Request.ActionPaths.Length - 1
                    Dim Backup As ActionPath = Request.ActionPaths(i)
                    Dim BackupFile As String = IO.Path.Combine(Backup.RootPath, Backup.FileName)
                    If (Db.Flags And ActionPath.ActionPathFlags.InvokeSqlVerify) <> 0 Then Run(Conn, "RESTORE VERIFYONLY FROM DISK = @File", Cancel, "@File", BackupFile)
                    Dim Args As New List(Of Object) From {"@Db", Db.FileName, "@File", BackupFile}
                    Dim Sql As String = If(Backup.SQLBackupFileType = MELRADEXSqlBackupFile.SQLBackupFileTypes.TransactionLogBackup, "RESTORE LOG", "RESTORE DATABASE") &
                        " @Db FROM DISK = @File WITH " & If(i = Request.ActionPaths.Length - 1 AndAlso (Db.Flags And ActionPath.ActionPathFlags.InvokeSqlRecovery) <> 0, "RECOVERY", "NORECOVERY")
                    If Backup.SQLBackupFileType = MELRADEXSqlBackupFile.SQLBackupFileTypes.FullBackup Then
                        Sql &= ", REPLACE"
                        Dim Given As SqlFileItem() = If(Db.SQLRelocationFiles, New SqlFileItem() {})
                        Dim Moves As IEnumerable(Of SqlFileItem) = Given
                        If (Db.Flags And ActionPath.ActionPathFlags.InvokeSqlRelocation) <> 0 Then
                            Moves = From f In FileList(Conn, BackupFile) Let Folder = Given.FirstOrDefault(Function(g) g.IsLogFile = f.IsLogFile) Where Folder IsNot Nothing
                                    Select New SqlFileItem With {.LogicalName = f.LogicalName, .FileName = IO.Path.Combine(Folder.FileName, IO.Path.GetFileName(f.FileName))}
                        ElseIf (Db.Flags And ActionPath.ActionPathFlags.RelocateSqlFilesToPassedPaths) = 0 Then
                            Moves = New SqlFileItem() {}
                        End If
                        For Each Move In Moves
                            Sql &= $", MOVE @L{Args.Count} TO @P{Args.Count}"
                            Args.AddRange({$"@L{Args.Count}", Move.LogicalName, $"@P{Args.Count}", Move.FileName})
                        Next
                    End If
                    Run(Conn, Sql, Cancel, Args.ToArray)
                    Backup.ActionResult = ActionPath.ActionResults.Success
                Next
            End Using
            Db.ActionResult = ActionPath.ActionResults.Success
        Catch ex As Exception
            Db.ActionResult = ActionPath.ActionResults.Failed
            Db.ResultEx = New MELRADEXException(m_SPI, ex, 0, $"The restore of {Db.FileName} on {Db.RootPath} failed. ")
        Finally
            If m_SPI IsNot Nothing Then m_SPI.MELRADEXExit(LogIndent)
        End Try
    End Sub

    ''' <summary>Runs one statement with its parameters (name, value, ...) for as long as it takes, or until Cancel.</summary>
    Private Shared Sub Run(Conn As SqlConnection, Sql As String, Cancel As Threading.CancellationToken, ParamArray NamesAndValues As Object())
        Using Cmd As New SqlCommand(Sql, Conn) With {.CommandTimeout = 0}
            For p As Integer = 0 To NamesAndValues.Length - 1 Step 2
                Cmd.Parameters.AddWithValue(CStr(NamesAndValues(p)), NamesAndValues(p + 1))
            Next
            Using Cancel.Register(AddressOf Cmd.Cancel)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Answers the next NumberToReturn objects of Pending (all when 0), with EndOfEnumeration once none are left.</summary>
    Public Shared Sub NextPage(Request As BrowseRequest, Pending As Queue(Of Object))
        Dim PageSize As Integer = If(Request.NumberToReturn > 0, Request.NumberToReturn, Integer.MaxValue)
        Dim Page As New List(Of Object)
        While Pending.Count > 0 AndAlso Page.Count < PageSize
            Page.Add(Pending.Dequeue())
        End While
        Request.EnumeratedObjects = Page.ToArray
        If Pending.Count = 0 Then
            Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.EndOfEnumeration
        Else
            Request.Flags = Request.Flags And Not BrowseRequest.BrowseFlags.EndOfEnumeration
        End If
    End Sub

End Class
