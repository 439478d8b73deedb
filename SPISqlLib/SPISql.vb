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
                    NextPage(Request)
                Case ContinueType
                    NextPage(Request)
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
                    Dim Files As New List(Of SqlFileItem)
                    Using Cmd As New SqlCommand("RESTORE FILELISTONLY FROM DISK = @File", Conn)
                        Cmd.Parameters.AddWithValue("@File", FileName)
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
                    BackupFile.FileItems = Files.ToArray
                Catch ex As SqlException
                    ' Not a backup the server can read.
                    Continue For
                End Try
                Result.Add(BackupFile)
            Next
        End Using
        Return Result
    End Function
    Private Sub NextPage(Request As BrowseRequest)
        Dim PageSize As Integer = If(Request.NumberToReturn > 0, Request.NumberToReturn, Integer.MaxValue)
        Dim Page As New List(Of Object)
        While m_Pending.Count > 0 AndAlso Page.Count < PageSize
            Page.Add(m_Pending.Dequeue())
        End While
        Request.EnumeratedObjects = Page.ToArray
        If m_Pending.Count = 0 Then
            Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.EndOfEnumeration
        Else
            Request.Flags = Request.Flags And Not BrowseRequest.BrowseFlags.EndOfEnumeration
        End If
    End Sub

End Class
