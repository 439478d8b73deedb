Imports System.Data.Sql
Imports System.Data.SqlClient

Partial Public Class SyncSQLDB
    ''' <summary>
    ''' Receives the new count of pending deletes.
    ''' </summary>
    Public Delegate Sub PendingDeleteCountChangedEventHandler(NewCount As Long)

    ''' <summary>
    ''' Values are separate bits, so options combine with Or; test each one with And rather than
    ''' equality.
    ''' </summary>
    <Flags>
    Public Enum ValidateDB_Options As Integer
        None = 0
        ForcePrompt = 1
        PromptOnError = 2
        CreateNewDB = 4
        ''' <summary>The database's DBVersion is neither converted nor checked.</summary>
        IgnoreDBVersion = 8
        ' The names the programs pass, by what they ask for: no prompt (errors come back to the
        ' caller), a prompt when the database fails, the open dialog, the create dialog.
        vdoNormal = None
        DBONLY = None
        FileOpen = None
        MessagingDB = None
        OpenWithoutAlert = None
        ConnectSyncingDB = None
        SilentOnPreviousFailure = None
        VALIDATE_DB_CONNECT = None
        Existing = PromptOnError
        ValidateFromParams = PromptOnError
        ExistingNoLicense = ForcePrompt
        Create = CreateNewDB
        CreateNew = CreateNewDB
        VALIDATE_DB_IGNORE_DB_VERSION = IgnoreDBVersion
    End Enum
End Class

Public Class Tombstone
    Public Property TombstoneId As Guid
    Public Property GuidKey As Guid
    Public Property GuidKey2 As Guid
    Public Property BigIntKey As Long
    Public Property BigIntKey2 As Long
    Public Property DeleteType As Short
    Public Property DeleteDate As Date
    Public Property Description As String
    Public Property Flags As Integer
End Class
