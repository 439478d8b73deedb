' Exposes state of the shared sync component. SyncStatus keeps an Integer field that is updated
' with an atomic compare-and-swap, so once the status reaches SyncTerminated or beyond, no later
' set changes it. The alert helper is created on first read. The seven program-id properties fill
' themselves through SetProgIds when one of them is still SPI_Unknown. OptUITraceFolder falls back
' to a Traces folder under the shared data folder.
Imports SyncSQLDBLib
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports LandaRia
Imports ZendaTec
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports SPIComServiceSetLib
Imports WelreRix
Imports System.Data.OleDb
Imports System.Data.Entity

Partial Public Class SyncCommon
    Public Property SyncStatus() As SyncStsTypes
        Get
            Return CType(m_SyncStatus, SyncStsTypes)
        End Get
        Set(ByVal Value As SyncStsTypes)
            ' The loop retries CompareExchange until it either swaps in the new value or sees a
            ' status at or beyond SyncTerminated, which it then leaves in place. If another thread
            ' changes the field between the read and the swap, the swap fails, the observed value
            ' becomes the new old value and the test runs again.
            Dim OldSyncStatus As Integer

            OldSyncStatus = m_SyncStatus
            Do Until OldSyncStatus >= SyncStsTypes.SyncTerminated
                Dim ObservedSyncStatus As Integer = Threading.Interlocked.CompareExchange(m_SyncStatus, CType(Value, Integer), OldSyncStatus)
                If ObservedSyncStatus = OldSyncStatus Then
                    Exit Do
                End If
                OldSyncStatus = ObservedSyncStatus
            Loop

            ' The change is logged only when the field now differs from the last value seen. A set
            ' refused because the status was already terminal leaves the two equal, unless another
            ' thread changed the field meanwhile, so it logs nothing.
            If cSPI.cMELRADEXLog.LogIsActive Then
                If Not m_SyncStatus = OldSyncStatus Then
                    cSPI.cMELRADEXLog.InsertMsg("New SyncStatus=" & CType(m_SyncStatus, SyncStsTypes).ToString, True)
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property cSyncDBAccess() As SyncSQLDB
        Get
            Return m_cSyncDBAccess
        End Get
    End Property
    ''' <summary>
    ''' Created on first read with this object as its owner, then reused on every later read.
    ''' </summary>
    Public ReadOnly Property cAlertMessage() As AlertMessage
        Get
            If Me._cAlertMessage Is Nothing Then
                Me._cAlertMessage = New AlertMessage(Me)
            End If
            Return Me._cAlertMessage
        End Get
    End Property
    ''' <summary>
    ''' Counters raised with Interlocked by LogEvent. SevereErrors counts Failed-or-worse events;
    ''' WarnErrors counts Error-level events whose alert type is set and is not File. LogEvent
    ''' resets each counter to 0 when it reaches its limit.
    ''' </summary>
    Public SevereErrors As Integer
    Public WarnErrors As Integer

    ''' <summary>
    ''' Each program-id property is filled on demand: if its own field is still SPI_Unknown,
    ''' SetProgIds sets all seven fields at once.
    ''' </summary>
    Public ReadOnly Property ProgIdDesktop() As MELRADEXBase.MELRADEXProgramIds
        Get
            If m_ProgIdDesktop = MELRADEXBase.MELRADEXProgramIds.SPI_Unknown Then
                SetProgIds()
            End If
            Return m_ProgIdDesktop
        End Get
    End Property

    Public ReadOnly Property ProgIdSyncFiles() As MELRADEXBase.MELRADEXProgramIds
        Get
            If m_ProgIdSyncFiles = MELRADEXBase.MELRADEXProgramIds.SPI_Unknown Then
                SetProgIds()
            End If
            Return m_ProgIdSyncFiles
        End Get
    End Property

    Public ReadOnly Property ProgIdPreview() As MELRADEXBase.MELRADEXProgramIds
        Get
            If m_ProgIdPreview = MELRADEXBase.MELRADEXProgramIds.SPI_Unknown Then
                SetProgIds()
            End If
            Return m_ProgIdPreview
        End Get
    End Property

    Public ReadOnly Property ProgIdScheduler() As MELRADEXBase.MELRADEXProgramIds
        Get
            If m_ProgIdScheduler = MELRADEXBase.MELRADEXProgramIds.SPI_Unknown Then
                SetProgIds()
            End If
            Return m_ProgIdScheduler
        End Get
    End Property

    Public ReadOnly Property ProgIdStatus() As MELRADEXBase.MELRADEXProgramIds
        Get
            If m_ProgIdStatus = MELRADEXBase.MELRADEXProgramIds.SPI_Unknown Then
                SetProgIds()
            End If
            Return m_ProgIdStatus
        End Get
    End Property

    Public ReadOnly Property ProgIdStatusD() As LandaRia.MELRADEXBase.MELRADEXProgramIds
        Get
            If m_ProgIdStatusD = MELRADEXBase.MELRADEXProgramIds.SPI_Unknown Then
                SetProgIds()
            End If
            Return m_ProgIdStatusD
        End Get
    End Property

    Public ReadOnly Property ProgIdCmd() As LandaRia.MELRADEXBase.MELRADEXProgramIds
        Get
            If m_ProgIdCmd = MELRADEXBase.MELRADEXProgramIds.SPI_Unknown Then
                SetProgIds()
            End If
            Return m_ProgIdCmd
        End Get
    End Property

    ''' <summary>
    ''' Fixed mapping from each property to its program id; ProgIdCmd receives the ComRemote id.
    ''' </summary>
    Private Sub SetProgIds()
        m_ProgIdDesktop = MELRADEXBase.MELRADEXProgramIds.SPI_Desktop
        m_ProgIdSyncFiles = MELRADEXBase.MELRADEXProgramIds.SPI_SyncFiles
        m_ProgIdPreview = MELRADEXBase.MELRADEXProgramIds.SPI_Preview
        m_ProgIdScheduler = MELRADEXBase.MELRADEXProgramIds.SPI_Scheduler
        m_ProgIdStatus = MELRADEXBase.MELRADEXProgramIds.SPI_Status
        m_ProgIdStatusD = MELRADEXBase.MELRADEXProgramIds.SPI_StatusD
        m_ProgIdCmd = MELRADEXBase.MELRADEXProgramIds.SPI_ComRemote
    End Sub

    ''' <summary>
    ''' An empty stored folder means the default: the shared data folder for the product version
    ''' plus "Traces\". The default is computed on each read and is not stored. SyncOptionsSet
    ''' compares and writes this getter's result, so the default ends up in Options.xml. The setter
    ''' logs and stores only a value that differs.
    ''' </summary>
    Public Property OptUITraceFolder() As String
        Get
            If Len(m_OptUITraceFolder) = 0 Then
                Return cSPI.SharedDataFolderForProductVersion & "Traces\"
            Else
                Return Me.m_OptUITraceFolder
            End If
        End Get
        Set(ByVal Value As String)
            If Not m_OptUITraceFolder = Value Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("OptUITraceFolder changing from '{0}' to '{1}'. ", m_OptUITraceFolder, Value), True)
                Me.m_OptUITraceFolder = Value
            End If
        End Set
    End Property
End Class
