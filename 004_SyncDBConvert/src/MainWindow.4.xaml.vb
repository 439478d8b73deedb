' Reads configuration rows from an older source database and turns each row into a SMTP profile,
' alert definition, FTP profile, desktop folder or monitor interval object. The source is reached
' through either a SQL Server or an OLE DB connection held by cAdoNet. Every converter follows the
' same path: enter tracing, reset the copy counter, open the source, resolve column ordinals
' according to m_SourceDBVersion, then read rows and append the built objects to the matching
' m_Migrated list, logging each one when the log is active. Which columns exist depends on version
' thresholds of 50, 60, 70 and 80. For sources below version 80, ConvertAlertDefns looks up
' profiles in m_MigratedSmtpProfiles, so ConvertSmtpProfiles has to run before it.
Imports Microsoft.VisualBasic.CompilerServices
Imports SPIDBLib
Imports LandaRia.MELRADEXBase
Imports ElvaVo
Imports SyncDBLib
Imports SyncSQLDBLib
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.SqlClient
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
#Disable Warning BC42353 ' Function 'ConvertResultDB' declared as 'Function' but has no Return statement. Return Nothing.
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "MigratedRecords"

#End Region


#Region "ConvertSmtpProfiles"

    ''' <summary>
    ''' Builds one SmtpProfile per source row into m_MigratedSmtpProfiles. Every profile is stamped
    ''' with the current UTC time and the user "Upgrade", whatever the source held. Exceptions are
    ''' passed to SPI_AssertErrAttach and rethrown after the reader is closed.
    ''' </summary>
    Private Sub ConvertSmtpProfiles()
        Dim iFunc As Integer
        Dim cReader As DbDataReader = Nothing
        Try
            ' The handle returned by MELRADEXEnter is handed to MELRADEXExit in the Finally block,
            ' which closes this trace scope.
            iFunc = cSPI.MELRADEXEnter("MainWindow.ConvertSmtpProfiles", EnterExitTraceLevels.Normal)
            BusyTaskMessage = "Converting SmtpProfiles..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)

            Dim Sql As String
            Sql = "SELECT * from SmtpProfiles" 'Get all Smtp Profiles
            ' Both branches produce a DbDataReader, so the row loop below is the same for SQL
            ' Server and Jet sources; only the command and connection types differ.
            If cAdoNet.IsSqlServer Then
                Dim SQLCmd As New SqlCommand(Sql, cAdoNet.SQLDBConnection)
                cReader = SQLCmd.ExecuteReader
            Else
                Dim JetCmd As New OleDbCommand(Sql, cAdoNet.OleDBConnection)
                cReader = JetCmd.ExecuteReader
            End If
            ' Ordinals are resolved once before the loop, so each row is read by index instead of
            ' by column name.
            With cReader
                Dim ordSmtpAddress As Integer = .GetOrdinal("SmtpAddress")
                Dim ordSmtpRegister1 As Integer = .GetOrdinal("SmtpRegister1")
                Dim ordSmtpRegister2 As Integer = .GetOrdinal("SmtpRegister2")
                Dim ordSmtpPort As Integer = .GetOrdinal("SmtpPort")
                Dim ordSenderName As Integer = .GetOrdinal("SenderName")
                Dim ordSenderAddress As Integer = .GetOrdinal("SenderAddress")
                Dim ordReplyAddress As Integer = .GetOrdinal("ReplyAddress")
                Dim ordFlags As Integer = .GetOrdinal("Flags")
                Dim ordAlterDate As Integer
                Dim ordAlterUser As Integer
                Dim ordUniqueId As Integer
                Dim ordProfileName As Integer
                ' Column names depend on the source version. Version 80 and above use AlterDate,
                ' AlterUser, SMTPProfileID and ProfileName. Versions 50 to 79 use LastAlterDate
                ' and LastAlterUser and have no separate name column, so both the id and the name
                ' ordinals point at ProfileID. Below 50 only ProfileID is looked up. Example: for
                ' a version 60 row whose ProfileID is "Main", the migrated profile is named
                ' "Main".
                If Me.m_SourceDBVersion >= 50 Then
                    If Me.m_SourceDBVersion >= 80 Then
                        ordAlterDate = .GetOrdinal("AlterDate")
                        ordAlterUser = .GetOrdinal("AlterUser")
                        ordUniqueId = .GetOrdinal("SMTPProfileID")
                        ordProfileName = .GetOrdinal("ProfileName")
                    Else
                        ordAlterDate = .GetOrdinal("LastAlterDate")
                        ordAlterUser = .GetOrdinal("LastAlterUser")
                        ordUniqueId = .GetOrdinal("ProfileID")
                        ordProfileName = .GetOrdinal("ProfileID")
                    End If
                Else
                    ordProfileName = .GetOrdinal("ProfileID")
                End If

                While .Read
                    Copy_TestCancel(100)
                    Dim cSMTPProfile As New SmtpProfile
                    Dim SMTPProfileID As String
                    SMTPProfileID = .GetString(ordUniqueId)
                    ' A fresh GUID is the identity for sources below 80, which have no GUID
                    ' column. From version 80 the stored SMTPProfileID text replaces it, so ids
                    ' referenced by version 80 alert definitions still point at the migrated
                    ' profile.
                    cSMTPProfile.SMTPProfileId = Guid.NewGuid() 'Needed for upgrade
                    If Me.m_SourceDBVersion >= 80 Then
                        Dim NewGuid As String = .GetString(ordUniqueId)
                        Guid.TryParse(NewGuid, cSMTPProfile.SMTPProfileId)
                    End If
                    ' None of these reads checks for DBNull, so a NULL in any of these columns
                    ' throws and ends the conversion through the Catch below.
                    cSMTPProfile.ProfileName = .GetString(ordProfileName)
                    cSMTPProfile.SmtpAddress = .GetString(ordSmtpAddress)
                    cSMTPProfile.SmtpRegister1 = UpgradeTranslations(.GetString(ordSmtpRegister1), 1)
                    cSMTPProfile.SmtpRegister2 = UpgradeTranslations(.GetString(ordSmtpRegister2), 2)
                    cSMTPProfile.SmtpPort = .GetInt32(ordSmtpPort)
                    cSMTPProfile.SenderName = .GetString(ordSenderName)
                    cSMTPProfile.SenderAddress = .GetString(ordSenderAddress)
                    cSMTPProfile.ReplyAddress = .GetString(ordReplyAddress)
                    cSMTPProfile.Flags = .GetInt32(ordFlags)
                    cSMTPProfile.AlterDate = DateTime.UtcNow
                    cSMTPProfile.AlterUser = "Upgrade"
                    ' The profile's ToString text is built and written only when logging is
                    ' active.
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(cSMTPProfile.ToString, True, True)
                    m_MigratedSmtpProfiles.Add(cSMTPProfile)
                End While
            End With
            ' Closing here and setting the variable to Nothing means the Finally block finds
            ' nothing left to close on the normal path; the Finally copy covers the exception
            ' path.
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            ' {0:n0} prints the count with group separators and no decimals; for example, 1234
            ' becomes 1,234 under an en-US culture.
            Me.SetStatusMessage(String.Format("Converted {0:n0} SMTP Profiles.", Me.m_RecCount))
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            ' Throw with no operand rethrows the same exception object, keeping its original stack
            ' trace, after SPI_AssertErrAttach has seen it.
            Throw 'Throw same exception
        Finally
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            cSPI.MELRADEXExit(iFunc)
        End Try
    End Sub

#End Region

#Region "ConvertAlertDefns"
    ''' <summary>
    ''' Builds AlertDefn objects into m_MigratedAlertDefns from the AlertDefns table, or from
    ''' AlertData when the source is below version 80. Rows whose profile cannot be resolved are
    ''' logged and left out rather than failing the conversion.
    ''' </summary>
    Private Sub ConvertAlertDefns()
        Dim iFunc As Integer
        Dim cReader As DbDataReader = Nothing
        Try
            iFunc = cSPI.MELRADEXEnter("MainWindow.ConvertAlertDefns", EnterExitTraceLevels.Normal)
            BusyTaskMessage = "Converting AlertDefns..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)

            Dim Sql As String
            Dim TableName As String
            TableName = "AlertDefns"
            ' Example: a version 70 source reads AlertData, while a version 85 source reads
            ' AlertDefns.
            If Me.m_SourceDBVersion < 80 Then
                TableName = "AlertData"
            End If
            Sql = "SELECT * from " & TableName 'Get all 
            If cAdoNet.IsSqlServer Then
                Dim SQLCmd As New SqlCommand(Sql, cAdoNet.SQLDBConnection)
                cReader = SQLCmd.ExecuteReader
            Else
                Dim JetCmd As New OleDbCommand(Sql, cAdoNet.OleDBConnection)
                cReader = JetCmd.ExecuteReader
            End If
            With cReader
                Dim ordAlertName As Integer = .GetOrdinal("AlertName")
                Dim ordAlertAddress As Integer = .GetOrdinal("AlertAddress")
                Dim ordFlags As Integer = .GetOrdinal("Flags")
                Dim ordAlertProfile As Integer
                Dim ordAlterDate As Integer
                Dim ordAlterUser As Integer
                Dim ordSMTPProfileId As Integer
                Dim ordAlertDefnId As Integer
                ' AlertDefnId exists only from version 80; older rows get a fresh GUID in the loop
                ' instead.
                If Me.m_SourceDBVersion >= 80 Then
                    ordAlertDefnId = .GetOrdinal("AlertDefnId")
                End If
                ' From version 80 the profile is referenced by SMTPProfileId. Below 80 it is
                ' referenced by name through AlertProfile, and the loop resolves that name against
                ' the profiles already migrated.
                If Me.m_SourceDBVersion >= 50 Then
                    If Me.m_SourceDBVersion >= 80 Then
                        ordAlterDate = .GetOrdinal("AlterDate")
                        ordAlterUser = .GetOrdinal("AlterUser")
                        ordSMTPProfileId = .GetOrdinal("SMTPProfileId")
                    Else
                        ordAlertProfile = .GetOrdinal("AlertProfile")
                        ordAlterDate = .GetOrdinal("LastAlterDate")
                        ordAlterUser = .GetOrdinal("LastAlterUser")
                    End If
                Else
                    ordAlertProfile = .GetOrdinal("AlertProfile")
                End If

                While .Read
                    Copy_TestCancel(100)
                    Dim cAlertDefn As New AlertDefn
                    If Me.m_SourceDBVersion >= 80 Then
                        ' New Guid throws FormatException when the stored text is not a GUID; that
                        ' exception goes through the Catch below and aborts the whole conversion.
                        cAlertDefn.AlertDefnId = New Guid(.GetString(ordAlertDefnId))
                    Else
                        cAlertDefn.AlertDefnId = Guid.NewGuid()
                    End If
                    cAlertDefn.AlertName = .GetString(ordAlertName)
                    cAlertDefn.AlertAddresses = .GetString(ordAlertAddress)
                    cAlertDefn.Flags = .GetInt32(ordFlags)
                    If Me.m_SourceDBVersion >= 80 Then
                        'Profile Names have been replaced by the GUID for the SMTPProfileId
                        Dim SMTPProfileId As String
                        SMTPProfileId = .GetString(ordSMTPProfileId)
                        ' An empty SMTPProfileId means the property is not assigned here at all; a
                        ' non-empty value that is not a GUID throws.
                        If Len(SMTPProfileId) > 0 Then cAlertDefn.SMTPProfileId = New Guid(SMTPProfileId)
                    Else
                        Dim ProfileName As String
                        ProfileName = .GetString(ordAlertProfile)
                        'Find the profile that ConvertSmtpProfiles made for ProfileName; the source table has no SMTPProfileId column
                        Dim MigratedProfile As SmtpProfile = m_MigratedSmtpProfiles.FirstOrDefault(Function(p) String.Equals(p.ProfileName, ProfileName, StringComparison.OrdinalIgnoreCase))
                        If MigratedProfile Is Nothing Then
                            'Bad Alert. The SmtpProfile missing. User must re-create profile
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Failed to file SMTP profile={0}", ProfileName), True, True)
                            ' Continue While skips the rest of this row, so the alert is neither
                            ' logged as converted nor added to m_MigratedAlertDefns.
                            Continue While
                        Else
                            cAlertDefn.SMTPProfileId = MigratedProfile.SMTPProfileId
                        End If
                    End If
                    ' Sources from version 50 keep their own alter date and user; older ones get
                    ' the current UTC time and "Upgrade".
                    If Me.m_SourceDBVersion >= 50 Then
                        cAlertDefn.AlterDate = .GetDateTime(ordAlterDate)
                        cAlertDefn.AlterUser = .GetString(ordAlterUser)
                    Else
                        cAlertDefn.AlterDate = DateTime.UtcNow
                        cAlertDefn.AlterUser = "Upgrade"
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(cAlertDefn.ToString, True, True)
                    m_MigratedAlertDefns.Add(cAlertDefn)
                End While
            End With
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            Me.SetStatusMessage(String.Format("Converted {0:n0} Alert definitions.", Me.m_RecCount))
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw 'Throw same exception
        Finally
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            cSPI.MELRADEXExit(iFunc)
        End Try
    End Sub
#End Region

#Region "ConvertFtpProfiles"

    ''' <summary>
    ''' Builds FtpProfile objects into m_MigratedFtpProfiles, keeping the source FtpProfileId. Below
    ''' version 60 the proxy settings are derived from AccessMethod, LocalPort and RemotePort. From
    ''' version 60 the connection, certificate, TLS and proxy columns are read directly. From
    ''' version 80, five more nullable columns are read.
    ''' </summary>
    Private Sub ConvertFtpProfiles()
        Dim iFunc As Integer
        Dim cReader As DbDataReader = Nothing
        Try
            iFunc = cSPI.MELRADEXEnter("MainWindow.ConvertFtpProfiles", EnterExitTraceLevels.Normal)
            BusyTaskMessage = "Converting FtpProfiles..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)

            Dim Sql As String
            Sql = "SELECT * from FtpProfiles" 'Get all FtpProfiles
            If cAdoNet.IsSqlServer Then
                Dim SQLCmd As New SqlCommand(Sql, cAdoNet.SQLDBConnection)
                cReader = SQLCmd.ExecuteReader
            Else
                Dim JetCmd As New OleDbCommand(Sql, cAdoNet.OleDBConnection)
                cReader = JetCmd.ExecuteReader
            End If

            With cReader
                Dim ordFtpProfileId As Integer = .GetOrdinal("FtpProfileId")
                Dim ordProfileName As Integer = .GetOrdinal("ProfileName")
                Dim ordProxyName As Integer = .GetOrdinal("ProxyName")
                Dim ordPassive As Integer = .GetOrdinal("Passive")
                Dim ordProxyBypass As Integer = .GetOrdinal("ProxyBypass")
                Dim ordFlags As Integer = .GetOrdinal("Flags")
                Dim ordAlterDate As Integer
                Dim ordAlterUser As Integer
                ' Below version 50 neither alter ordinal is set. The loop does not read them for
                ' such sources either, and uses the current UTC time and "Upgrade" instead.
                If Me.m_SourceDBVersion >= 50 Then
                    If Me.m_SourceDBVersion >= 80 Then
                        ordAlterDate = .GetOrdinal("AlterDate")
                        ordAlterUser = .GetOrdinal("AlterUser")
                    Else
                        ordAlterDate = .GetOrdinal("LastAlterDate")
                        ordAlterUser = .GetOrdinal("LastAlterUser")
                    End If
                End If
                Dim ordCertificateHash As Integer
                Dim ordCertificatePassword As Integer
                Dim ordCertificatePath As Integer
                Dim ordCertificateStoreLocation As Integer
                Dim ordCertificateStoreName As Integer
                Dim ordConnectionType As Integer
                Dim ordFtpSecurity As Integer
                Dim ordHostName As Integer
                Dim ordPort As Integer
                Dim ordProxyPassword As Integer
                Dim ordProxyPort As Integer
                Dim ordProxyType As Integer
                Dim ordProxyUserName As Integer
                Dim ordSSHFingerPrint As Integer
                Dim ordTlsCipherSuites As Integer
                Dim ordTlsProtocols As Integer
                Dim ordUseClearCommandChannel As Integer
                ' These ordinals are resolved only from version 60, matching the branch in the
                ' loop that reads them; for older sources the loop fills the same properties with
                ' fixed defaults.
                If Me.m_SourceDBVersion >= 60 Then
                    ordCertificateHash = .GetOrdinal("CertificateHash")
                    ordCertificatePassword = .GetOrdinal("CertificatePassword")
                    ordCertificatePath = .GetOrdinal("CertificatePath")
                    ordCertificateStoreLocation = .GetOrdinal("CertificateStoreLocation")
                    ordCertificateStoreName = .GetOrdinal("CertificateStoreName")
                    ordConnectionType = .GetOrdinal("ConnectionType")
                    ordFtpSecurity = .GetOrdinal("FtpSecurity")
                    ordHostName = .GetOrdinal("HostName")
                    ordPort = .GetOrdinal("Port")
                    ordProxyPassword = .GetOrdinal("ProxyPassword")
                    ordProxyPort = .GetOrdinal("ProxyPort")
                    ordProxyType = .GetOrdinal("ProxyType")
                    ordProxyUserName = .GetOrdinal("ProxyUserName")
                    ordSSHFingerPrint = .GetOrdinal("SSHFingerPrint")
                    ordTlsCipherSuites = .GetOrdinal("TlsCipherSuites")
                    ordTlsProtocols = .GetOrdinal("TlsProtocols")
                    ordUseClearCommandChannel = .GetOrdinal("UseClearCommandChannel")
                End If
                Dim ordFlags2 As Integer
                Dim ordCongestionControlAggression As Integer
                Dim ordCongestionControlStrategy As Integer
                Dim ordClientIdentifier As Integer
                Dim ordLocalWorkingDirectory As Integer
                ' These are the version 80 columns; the loop checks each one for DBNull before
                ' reading it.
                If Me.m_SourceDBVersion >= 80 Then
                    ordFlags2 = .GetOrdinal("Flags2")
                    ordCongestionControlAggression = .GetOrdinal("CongestionControlAggression")
                    ordCongestionControlStrategy = .GetOrdinal("CongestionControlStrategy")
                    ordClientIdentifier = .GetOrdinal("ClientIdentifier")
                    ordLocalWorkingDirectory = .GetOrdinal("LocalWorkingDirectory")
                End If
                Dim ordAccessMethod As Integer
                Dim ordLocalPort As Integer
                Dim ordRemotePort As Integer
                ' AccessMethod, LocalPort and RemotePort are present only before version 60, and
                ' they feed the port and proxy mapping in the loop.
                If Me.m_SourceDBVersion < 60 Then
                    ordAccessMethod = .GetOrdinal("AccessMethod")
                    ordLocalPort = .GetOrdinal("LocalPort")
                    ordRemotePort = .GetOrdinal("RemotePort")
                End If
                While .Read
                    Copy_TestCancel(100)
                    Dim cFtpProfile As New FtpProfile
                    cFtpProfile.FtpProfileID = .GetInt32(ordFtpProfileId)
                    cFtpProfile.ProfileName = .GetString(ordProfileName)
                    cFtpProfile.ProxyName = .GetString(ordProxyName)
                    cFtpProfile.Passive = .GetBoolean(ordPassive)
                    cFtpProfile.ProxyBypass = .GetString(ordProxyBypass)
                    cFtpProfile.Flags = .GetInt32(ordFlags)
                    If Me.m_SourceDBVersion >= 50 Then
                        cFtpProfile.AlterDate = .GetDateTime(ordAlterDate)
                        cFtpProfile.AlterUser = .GetString(ordAlterUser)
                    Else
                        cFtpProfile.AlterDate = DateTime.UtcNow
                        cFtpProfile.AlterUser = "Upgrade"
                    End If
                    If Me.m_SourceDBVersion < 60 Then
                        ' Pre-60 rows have no connection type or security column, so
                        ' ConnectionType 1, FtpSecurity 0 and ProxyType 0 are fixed defaults that
                        ' the access method can then change.
                        cFtpProfile.ConnectionType = 1
                        cFtpProfile.FtpSecurity = 0
                        cFtpProfile.ProxyType = 0
                        ' Port and ProxyPort both start as LocalPort. Example with LocalPort 1080
                        ' and RemotePort 21: an FtpProxy or HttpProxy row ends with ProxyType 4,
                        ' ProxyPort 1080 and Port 21. A Socks row, or any other access method,
                        ' keeps ProxyType 0 with Port and ProxyPort both 1080.
                        cFtpProfile.Port = .GetInt32(ordLocalPort)
                        cFtpProfile.ProxyPort = cFtpProfile.Port
                        Select Case CType(.GetInt32(ordAccessMethod), SureSyncEnums.FtpAccessMethods)
                            Case SureSyncEnums.FtpAccessMethods.SocksPassive, SureSyncEnums.FtpAccessMethods.SocksNotPassive
                                cFtpProfile.ProxyType = 0
                            Case SureSyncEnums.FtpAccessMethods.FtpProxy, SureSyncEnums.FtpAccessMethods.HttpProxy
                                cFtpProfile.ProxyType = 4 'ConvertEft.FtpAccessMethods.HttpProxy
                                cFtpProfile.ProxyPort = cFtpProfile.Port
                                cFtpProfile.Port = .GetInt32(ordRemotePort)
                        End Select
                        ' Columns that do not exist before version 60 get empty strings, zeros and
                        ' False, so every property has a defined value.
                        cFtpProfile.HostName = ""
                        cFtpProfile.CertificateHash = ""
                        cFtpProfile.CertificatePassword = ""
                        cFtpProfile.CertificatePath = ""
                        cFtpProfile.CertificateStoreLocation = 0
                        cFtpProfile.CertificateStoreName = 0
                        cFtpProfile.ProxyPassword = ""
                        cFtpProfile.ProxyUserName = ""
                        cFtpProfile.SSHFingerPrint = ""
                        cFtpProfile.TlsCipherSuites = 0
                        cFtpProfile.TlsProtocols = 0
                        cFtpProfile.UseClearCommandChannel = False
                    Else
                        ' GetString, GetInt32 and GetBoolean throw on DBNull, so these version 60
                        ' and later columns must hold values in every row, unlike the version 80
                        ' columns below, which are checked first.
                        cFtpProfile.CertificateHash = .GetString(ordCertificateHash)
                        cFtpProfile.CertificatePassword = .GetString(ordCertificatePassword)
                        cFtpProfile.CertificatePath = .GetString(ordCertificatePath)
                        cFtpProfile.CertificateStoreLocation = .GetInt32(ordCertificateStoreLocation)
                        cFtpProfile.CertificateStoreName = .GetInt32(ordCertificateStoreName)
                        cFtpProfile.ConnectionType = .GetInt32(ordConnectionType)
                        cFtpProfile.FtpSecurity = .GetInt32(ordFtpSecurity)
                        cFtpProfile.HostName = .GetString(ordHostName)
                        cFtpProfile.Port = .GetInt32(ordPort)
                        cFtpProfile.ProxyPassword = .GetString(ordProxyPassword)
                        cFtpProfile.ProxyPort = .GetInt32(ordProxyPort)
                        cFtpProfile.ProxyType = .GetInt32(ordProxyType)
                        cFtpProfile.ProxyUserName = .GetString(ordProxyUserName)
                        cFtpProfile.SSHFingerPrint = .GetString(ordSSHFingerPrint)
                        cFtpProfile.TlsCipherSuites = .GetInt32(ordTlsCipherSuites)
                        cFtpProfile.TlsProtocols = .GetInt32(ordTlsProtocols)
                        cFtpProfile.UseClearCommandChannel = .GetBoolean(ordUseClearCommandChannel)
                    End If
                    If Me.m_SourceDBVersion >= 80 Then
                        ' Each version 80 column starts at 0 or an empty string and is overwritten
                        ' only when the row holds a value, so a NULL Flags2 migrates as 0.
                        cFtpProfile.Flags2 = 0
                        If .IsDBNull(ordFlags2) = False Then
                            cFtpProfile.Flags2 = .GetInt32(ordFlags2)
                        End If
                        cFtpProfile.CongestionControlAggression = 0
                        If .IsDBNull(ordCongestionControlAggression) = False Then
                            cFtpProfile.CongestionControlAggression = .GetInt32(ordCongestionControlAggression)
                        End If
                        cFtpProfile.CongestionControlStrategy = 0
                        If .IsDBNull(ordCongestionControlStrategy) = False Then
                            cFtpProfile.CongestionControlStrategy = .GetInt32(ordCongestionControlStrategy)
                        End If
                        cFtpProfile.ClientIdentifier = ""
                        If .IsDBNull(ordClientIdentifier) = False Then
                            cFtpProfile.ClientIdentifier = .GetString(ordClientIdentifier)
                        End If
                        cFtpProfile.LocalWorkingDirectory = ""
                        If .IsDBNull(ordLocalWorkingDirectory) = False Then
                            cFtpProfile.LocalWorkingDirectory = .GetString(ordLocalWorkingDirectory)
                        End If
                    Else
                        ' Older sources have none of these columns, so they get the same defaults
                        ' used for NULL values above.
                        cFtpProfile.Flags2 = 0
                        cFtpProfile.CongestionControlAggression = 0
                        cFtpProfile.CongestionControlStrategy = 0
                        cFtpProfile.ClientIdentifier = ""
                        cFtpProfile.LocalWorkingDirectory = ""
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(cFtpProfile.ToString, True, True)
                    m_MigratedFtpProfiles.Add(cFtpProfile)
                End While
            End With
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            Me.SetStatusMessage(String.Format("Converted {0:n0} FTP Profiles.", Me.m_RecCount))
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw 'Throw same exception
        End Try
        cSPI.MELRADEXExit(iFunc)
    End Sub
#End Region

#Region "ConvertDesktopFolders"
    ''' <summary>
    ''' Builds DesktopFolder objects into m_MigratedDesktopFolders, reading rows in DesktopFolderId
    ''' order. Sources below version 50 are skipped entirely. The early Return still runs the
    ''' Finally block, so the trace exit is recorded.
    ''' </summary>
    Private Sub ConvertDesktopFolders()
        Dim iFunc As Integer
        Dim cReader As DbDataReader = Nothing
        Try
            iFunc = cSPI.MELRADEXEnter("MainWindow.ConvertDesktopFolders", EnterExitTraceLevels.Normal)
            If Me.m_SourceDBVersion < 50 Then
                Return
            End If
            BusyTaskMessage = "Converting DesktopFolders..."
            Copy_ResetCounter()
            cAdoNet.OpenDatabase("", False, True)
            If cAdoNet.IsSqlServer Then
                Dim SQLCmd As New SqlCommand("SELECT * from DesktopFolders order by DesktopFolderId", cAdoNet.SQLDBConnection)
                cReader = SQLCmd.ExecuteReader
            Else
                Dim JetCmd As New OleDbCommand("SELECT * from DesktopFolders order by DesktopFolderId", cAdoNet.OleDBConnection)
                cReader = JetCmd.ExecuteReader
            End If
            With cReader
                Dim ordDesktopFolderId As Integer = .GetOrdinal("DesktopFolderId")
                Dim ordFolderName As Integer = .GetOrdinal("FolderName")
                Dim ordFolderDescription As Integer = .GetOrdinal("FolderDescription")
                Dim ordNextSecurityId As Integer = .GetOrdinal("NextSecurityId")
                Dim ordFlags2 As Integer = .GetOrdinal("Flags")
                Dim ordFlags As Integer = .GetOrdinal("Flags")
                Dim ordAlterDate As Integer
                Dim ordAlterUser As Integer
                ' Version 80 names the alter columns AlterDate and AlterUser; versions 50 to 79
                ' use LastAlterDate and LastAlterUser. Nothing below 50 reaches this point.
                If Me.m_SourceDBVersion >= 80 Then
                    ordAlterDate = .GetOrdinal("AlterDate")
                    ordAlterUser = .GetOrdinal("AlterUser")
                Else
                    ordAlterDate = .GetOrdinal("LastAlterDate")
                    ordAlterUser = .GetOrdinal("LastAlterUser")
                End If
                While .Read
                    Copy_TestCancel(100)
                    ' Folder id 0 is not added to the migrated list. Instead, the id 0 folder
                    ' already in the target sync database is updated in place with this row's
                    ' flags, name and description, through its own context, and saved at once. If
                    ' the target has no such folder, the row is dropped.
                    If .GetInt32(ordDesktopFolderId) = 0 Then
                        'Search for the existing DeskTopFolderId
                        Using _cDBContext As SureSyncEntities = g_cSyncDB.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                            Dim EFDesktopFolder As DesktopFolder = (From f In _cDBContext.DesktopFolders Where f.DesktopFolderId = 0 Select f).FirstOrDefault
                            If EFDesktopFolder IsNot Nothing Then
                                EFDesktopFolder.Flags = .GetInt32(ordFlags)
                                EFDesktopFolder.FolderName = .GetString(ordFolderName)
                                EFDesktopFolder.FolderDescription = .GetString(ordFolderDescription)
                                g_cSyncDB.SaveChanges(_cDBContext)
                            End If
                        End Using
                    Else
                        Dim cDesktopFolder As New DesktopFolder
                        cDesktopFolder.DesktopFolderId = .GetInt32(ordDesktopFolderId)
                        cDesktopFolder.FolderName = .GetString(ordFolderName)
                        cDesktopFolder.FolderDescription = .GetString(ordFolderDescription)
                        cDesktopFolder.NextSecurityId = .GetInt32(ordNextSecurityId)
                        cDesktopFolder.AlterDate = .GetDateTime(ordAlterDate)
                        ' AlterUser may be NULL in the source; it becomes an empty string because
                        ' GetString would throw on DBNull.
                        If .IsDBNull(ordAlterUser) Then
                            cDesktopFolder.AlterUser = ""
                        Else
                            cDesktopFolder.AlterUser = .GetString(ordAlterUser)
                        End If
                        cDesktopFolder.Flags = .GetInt32(ordFlags)
                        ' The bit with value 4 in Flags marks a folder that is logged as an
                        ' endpoint folder and not migrated. Example: Flags 6 gives 6 And 4 = 4, so
                        ' the folder is skipped; Flags 3 gives 0, so it is added.
                        If (cDesktopFolder.Flags And 4) <> 0 Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Skipping Endpoint folder. " & Environment.NewLine & cDesktopFolder.ToString, True, True)
                        Else
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(cDesktopFolder.ToString, True, True)
                            m_MigratedDesktopFolders.Add(cDesktopFolder)
                        End If
                    End If
                End While
            End With
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            Me.SetStatusMessage(String.Format("Converted {0:n0} Desktop Folder definitions.", Me.m_RecCount))
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw 'Throw same exception
        Finally
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            cSPI.MELRADEXExit(iFunc)
        End Try
    End Sub
#End Region

#Region "ConvertMonitorIntervals"

    ''' <summary>
    ''' Builds MonitorInterval objects into m_MigratedIntervals. The Schedules table of
    ''' cSyncDBAccess is emptied and refilled first. For sources below version 70, intervals whose
    ''' ScheduleId has no matching Schedules row are deleted from the source before any rows are
    ''' read.
    ''' </summary>
    Private Sub ConvertMonitorIntervals()

        Dim iFunc As Integer
        Dim cReader As DbDataReader = Nothing
        Dim enoSchedId As Guid = Guid.Empty

        Try
            iFunc = cSPI.MELRADEXEnter("MainWindow.ConvertMonitorIntervals", EnterExitTraceLevels.Normal)
            BusyTaskMessage = "Converting MonitorIntervals..."
            Copy_ResetCounter()

            ' The table is emptied before the adapter is set up and filled, so only the rows
            ' loaded by this fill remain in it.
            cSyncDBAccess.Tables.Schedules.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, True, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)

            Dim nCnt As Integer
            Dim strOrphan As String
            ' The delete changes the source database itself, not just the conversion output, and
            ' each engine gets its own syntax: DELETE without FROM for SQL Server, DELETE * FROM
            ' for Jet. ExecuteNonQuery returns the affected row count, and only a positive count
            ' is logged; 12 deleted rows gives "Deleted 12 orphaned MonitorIntervals records due
            ' to ScheduleId."
            If Me.m_SourceDBVersion < 70 Then
                If cAdoNet.IsSqlServer Then
                    nCnt = New SqlCommand("Delete MonitorIntervals where ScheduleId not in (Select ScheduleId from Schedules)", cAdoNet.SQLDBConnection).ExecuteNonQuery
                Else
                    nCnt = New OleDbCommand("Delete * from MonitorIntervals where ScheduleId not in (Select ScheduleId from Schedules)", cAdoNet.OleDBConnection).ExecuteNonQuery
                End If
                If nCnt > 0 Then
                    strOrphan = String.Format("Deleted {0:n0} orphaned MonitorIntervals records due to ScheduleId.", nCnt)
                    cSPI.cMELRADEXLog.InsertMsg(strOrphan, True, True)
                End If
            End If
            cAdoNet.OpenDatabase("", False, True)

            Dim Sql As String
            Sql = "SELECT * from MonitorIntervals"
            If cAdoNet.IsSqlServer Then
                Dim SQLCmd As New SqlCommand(Sql, cAdoNet.SQLDBConnection)
                ' 300 seconds replaces the 30 second command default, for this read only.
                SQLCmd.CommandTimeout = 300
                cReader = SQLCmd.ExecuteReader
            Else
                Dim JetCmd As New OleDbCommand(Sql, cAdoNet.OleDBConnection)
                JetCmd.CommandTimeout = 300
                cReader = JetCmd.ExecuteReader
            End If
            With cReader
                ' These eight columns are read under the same names for every source version.
                Dim ordIntervalID As Integer = .GetOrdinal("IntervalId")
                Dim ordPriorityId As Integer = .GetOrdinal("PriorityId")
                Dim ordScheduleId As Integer = .GetOrdinal("ScheduleId")
                Dim ordWeekDays As Integer = .GetOrdinal("Weekdays")
                Dim ordFilterFileSize As Integer = .GetOrdinal("FilterFileSize")
                Dim ordFlags As Integer = .GetOrdinal("Flags")
                Dim ordStartTime As Integer = .GetOrdinal("StartTime")
                Dim ordEndTime As Integer = .GetOrdinal("EndTime")
                Dim ordAlterDate As Integer
                Dim ordAlterUser As Integer
                If Me.m_SourceDBVersion >= 50 Then
                    If Me.m_SourceDBVersion >= 80 Then
                        ordAlterDate = .GetOrdinal("AlterDate")
                        ordAlterUser = .GetOrdinal("AlterUser")
                    Else
                        ordAlterDate = .GetOrdinal("LastAlterDate")
                        ordAlterUser = .GetOrdinal("LastAlterUser")
                    End If

                End If

                While .Read
                    Copy_TestCancel(100)
                    Dim cInterval As New MonitorInterval
                    cInterval.IntervalId = .GetInt32(ordIntervalID)
                    cInterval.PriorityId = .GetInt32(ordPriorityId)
                    cInterval.ScheduleId = .GetInt32(ordScheduleId)
                    cInterval.Weekdays = .GetString(ordWeekDays)
                    ' FilterFileSize is stored as a decimal. CLng rounds any fraction to the
                    ' nearest whole number, sending halves to the even value, and throws
                    ' OverflowException outside the Long range. Example: 1024.5 becomes 1024,
                    ' while 1025.5 becomes 1026.
                    cInterval.FilterFileSize = CLng(.GetDecimal(ordFilterFileSize))
                    cInterval.Flags = .GetInt32(ordFlags)
                    ' From version 50, start and end times are already stored as doubles. Older
                    ' sources store them as date/time values that MELRADEX_DBDuration converts to
                    ' that double form, and their alter fields fall back to the current UTC time
                    ' and "Upgrade".
                    If Me.m_SourceDBVersion >= 50 Then
                        cInterval.AlterDate = .GetDateTime(ordAlterDate)
                        cInterval.AlterUser = .GetString(ordAlterUser)
                        cInterval.StartTime = .GetDouble(ordStartTime)
                        cInterval.EndTime = .GetDouble(ordEndTime)
                    Else
                        cInterval.AlterDate = DateTime.UtcNow
                        cInterval.AlterUser = "Upgrade"
                        cInterval.StartTime = cSPI.MELRADEX_DBDuration(.GetDateTime(ordStartTime))
                        cInterval.EndTime = cSPI.MELRADEX_DBDuration(.GetDateTime(ordEndTime))
                    End If
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(cInterval.ToString, True, True)
                    m_MigratedIntervals.Add(cInterval)
                End While
            End With
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            Me.SetStatusMessage(String.Format("Converted {0:n0} Monitor Intervals.", Me.m_RecCount))
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw 'Throw same exception
        Finally
            If cReader IsNot Nothing Then
                cReader.Close()
                cReader = Nothing
            End If
            cSPI.MELRADEXExit(iFunc)
        End Try

    End Sub
#End Region

End Class
#Enable Warning BC42353 ' Function 'ConvertResultDB' declared as 'Function' but has no Return statement. Return Nothing.
#Enable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
