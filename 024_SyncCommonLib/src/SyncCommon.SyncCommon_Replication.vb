' Declares constants and private fields of the shared component: two key strings, two error codes,
' an archive suffix length and version limit, and state used elsewhere. That state is a lock
' object, the alert helper cached by cAlertMessage, and the seven program-id fields read by the
' ProgId properties, which treat SPI_Unknown as not yet set.
Imports SyncSQLDBLib
Imports LandaRia
Imports ElvaVo
Imports ZendaTec
Imports WelreRix
Imports System.Data.Entity
Imports SPIComServiceSetLib
Imports System.Linq.Expressions

Partial Public Class SyncCommon
    Public Const EncryptKey1 As String = "ENCRYPT_KEY_1_PLACEHOLDER"
    Public Const EncryptKey2 As String = "ENCRYPT_KEY_2_PLACEHOLDER"
    Public Const ErrProcessing As Integer = &H80042AF9
    Public Const ErrCopyInvalidated As Integer = &H80042AFC
    Public Const ArchSuffixLen As Int16 = 10
    Public Const ArchMaxVersNbr As Int16 = 9999
    Private AsyncCommands() As String
    Private m_AsyncShellLock As Object = New Object
    Private _cAlertMessage As AlertMessage

    Private m_ProgIdDesktop As MELRADEXBase.MELRADEXProgramIds
    Private m_ProgIdSyncFiles As MELRADEXBase.MELRADEXProgramIds
    Private m_ProgIdPreview As MELRADEXBase.MELRADEXProgramIds
    Private m_ProgIdScheduler As MELRADEXBase.MELRADEXProgramIds
    Private m_ProgIdStatus As MELRADEXBase.MELRADEXProgramIds
    Private m_ProgIdStatusD As MELRADEXBase.MELRADEXProgramIds
    Private m_ProgIdCmd As MELRADEXBase.MELRADEXProgramIds
End Class
