' Holds bindable view-model data for a sync preview. FilePreviewItem describes one file or folder
' with its identifiers and owns a Guid-keyed dictionary of FileDetailsForPath entries, each
' carrying that file's details under one root path. Both classes implement INotifyPropertyChanged
' the same way: a setter compares the new value with its backing field, stores it, and raises
' PropertyChanged for its own name and for any read-only display property derived from it. AttrStr
' is rebuilt as soon as Attr changes. FileActionStr is a cached string that setters clear or fill
' and the getter rebuilds when it is empty.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Partial Public Class Application
End Class
Namespace SyncPreview
''' <summary>
''' Each property pairs an m_ backing field with a setter that skips unchanged values, so bound
''' views refresh only on real edits; no property checks the range or content of what it is given.
''' </summary>
Public Class FilePreviewItem : Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters pass their property name as a string literal, so renaming a property means changing
    ''' that literal in its setter too, or bindings stop refreshing.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    ''' <summary>
    ''' Defaults to an empty string, so bindings and comparisons start from "" rather than Nothing.
    ''' </summary>
    Private m_FileName As String = ""
    Public Property FileName As String
        Get
            Return m_FileName
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing to an
            ' empty FileName (or the reverse) stores nothing and raises no event; the same holds
            ' for every String property in both classes.
            If (m_FileName <> value) Then
                m_FileName = value
                OnPropertyChanged("FileName")
            End If
        End Set
    End Property
    Private m_RelationId As Integer = 0
    Public Property RelationId As Integer
        Get
            Return m_RelationId
        End Get
        Set(value As Integer)
            If (m_RelationId <> value) Then
                m_RelationId = value
                OnPropertyChanged("RelationId")
            End If
        End Set
    End Property
    Private m_FileId As Long = 0
    Public Property FileId As Long
        Get
            Return m_FileId
        End Get
        Set(value As Long)
            If (m_FileId <> value) Then
                m_FileId = value
                OnPropertyChanged("FileId")
            End If
        End Set
    End Property
    Private m_FolderId As Long = 0
    Public Property FolderId As Long
        Get
            Return m_FolderId
        End Get
        Set(value As Long)
            If (m_FolderId <> value) Then
                m_FolderId = value
                OnPropertyChanged("FolderId")
            End If
        End Set
    End Property
    Private m_ScheduleId As Integer = 0
    Public Property ScheduleId As Integer
        Get
            Return m_ScheduleId
        End Get
        Set(value As Integer)
            If (m_ScheduleId <> value) Then
                m_ScheduleId = value
                OnPropertyChanged("ScheduleId")
            End If
        End Set
    End Property
    Private m_EventId As Integer = 0
    Public Property EventId As Integer
        Get
            Return m_EventId
        End Get
        Set(value As Integer)
            If (m_EventId <> value) Then
                m_EventId = value
                OnPropertyChanged("EventId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Has no initializer, so it starts as Guid.Empty; assigning Guid.Empty first therefore raises
    ''' no PropertyChanged.
    ''' </summary>
    Private m_SourceRootId As Guid
    Public Property SourceRootId As Guid
        Get
            Return m_SourceRootId
        End Get
        Set(value As Guid)
            If (m_SourceRootId <> value) Then
                m_SourceRootId = value
                OnPropertyChanged("SourceRootId")
            End If
        End Set
    End Property
    Private m_RuleNum As Integer = 0
    Public Property RuleNum As Integer
        Get
            Return m_RuleNum
        End Get
        Set(value As Integer)
            If (m_RuleNum <> value) Then
                m_RuleNum = value
                OnPropertyChanged("RuleNum")
            End If
        End Set
    End Property
    Private m_ArchiveFileVerNum As Integer = 0
    Public Property ArchiveFileVerNum As Integer
        Get
            Return m_ArchiveFileVerNum
        End Get
        Set(value As Integer)
            If (m_ArchiveFileVerNum <> value) Then
                m_ArchiveFileVerNum = value
                OnPropertyChanged("ArchiveFileVerNum")
            End If
        End Set
    End Property
    Private m_Method As String = ""
    Public Property Method As String
        Get
            Return m_Method
        End Get
        Set(value As String)
            If (m_Method <> value) Then
                m_Method = value
                OnPropertyChanged("Method")
            End If
        End Set
    End Property
    Private m_SubFolder As String = ""
    Public Property SubFolder As String
        Get
            Return m_SubFolder
        End Get
        Set(value As String)
            If (m_SubFolder <> value) Then
                m_SubFolder = value
                OnPropertyChanged("SubFolder")
            End If
        End Set
    End Property
    Private m_DestRootIndexes As New List(Of Integer)
    Private m_USN As Long
    Public Property USN As Long
        Get
            Return m_USN
        End Get
        Set(value As Long)
            If (m_USN <> value) Then
                m_USN = value
                OnPropertyChanged("USN")
            End If
        End Set
    End Property
    Private m_NewFileName As String = ""
    Public Property NewFileName As String
        Get
            Return m_NewFileName
        End Get
        Set(value As String)
            If (m_NewFileName <> value) Then
                m_NewFileName = value
                OnPropertyChanged("NewFileName")
            End If

        End Set
    End Property
    Private m_NewFolderId As Long = 0
    Public Property NewFolderId As Long
        Get
            Return m_NewFolderId
        End Get
        Set(value As Long)
            If (m_NewFolderId <> value) Then
                m_NewFolderId = value
                OnPropertyChanged("NewFolderId")
            End If
        End Set
    End Property
    Private m_TriggerRootIdx As Integer = 0
    Public Property TriggerRootIdx As Integer
        Get
            Return m_TriggerRootIdx
        End Get
        Set(value As Integer)
            If (m_TriggerRootIdx <> value) Then
                m_TriggerRootIdx = value
                OnPropertyChanged("TriggerRootIdx")
            End If
        End Set
    End Property
    Private m_ArchiveVerPrior As Integer = 0
    Public Property ArchiveVerPrior As Integer
        Get
            Return m_ArchiveVerPrior
        End Get
        Set(value As Integer)
            If (m_ArchiveVerPrior <> value) Then
                m_ArchiveVerPrior = value
                OnPropertyChanged("ArchiveVerPrior")
            End If

        End Set
    End Property
    Private m_FileHistoryFlags As Integer = 0
    Public Property FileHistoryFlags As Integer
        Get
            Return m_FileHistoryFlags
        End Get
        Set(value As Integer)
            If (m_FileHistoryFlags <> value) Then
                m_FileHistoryFlags = value
                OnPropertyChanged("FileHistoryFlags")
            End If
        End Set
    End Property
    Private m_ArchiveType As Integer = 0
    Public Property ArchiveType As Integer
        Get
            Return m_ArchiveType
        End Get
        Set(value As Integer)
            If (m_ArchiveType <> value) Then
                m_ArchiveType = value
                OnPropertyChanged("ArchiveType")
            End If
        End Set
    End Property
    Private m_NumVersions As Integer = 0
    Public Property NumVersions As Integer
        Get
            Return m_NumVersions
        End Get
        Set(value As Integer)
            If (m_NumVersions <> value) Then
                m_NumVersions = value
                OnPropertyChanged("NumVersions")
            End If
        End Set
    End Property
    Private m_ArchiveSelVerNum As Integer = 0
    Public Property ArchiveSelVerNum As Integer
        Get
            Return m_ArchiveSelVerNum
        End Get
        Set(value As Integer)
            If (m_ArchiveSelVerNum <> value) Then
                m_ArchiveSelVerNum = value
                OnPropertyChanged("ArchiveSelVerNum")
            End If

        End Set
    End Property
    Private m_CollIndex As Integer = 0

    Private m_Style As String = ""
    Public Property Style As String
        Get
            Return m_Style
        End Get
        Set(value As String)
            If (m_Style <> value) Then
                m_Style = value
                OnPropertyChanged("Style")
            End If
        End Set
    End Property
    Private m_HasOverrides As Boolean = False
    Public Property HasOverrides As Boolean
        Get
            Return m_HasOverrides
        End Get
        Set(value As Boolean)
            If (value <> m_HasOverrides) Then
                m_HasOverrides = value
                OnPropertyChanged("HasOverrides")
            End If
        End Set
    End Property
    Private m_FileAttrs As Integer = 0
    Public Property FileAttrs As Integer
        Get
            Return m_FileAttrs
        End Get
        Set(value As Integer)
            ' Changing FileAttrs also notifies FileIcon, because that property is computed from
            ' FileAttrs and has no setter of its own to raise the event.
            If (value <> m_FileAttrs) Then
                m_FileAttrs = value
                OnPropertyChanged("FileAttrs")
                OnPropertyChanged("FileIcon")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the FolderIcon resource when the IsFolder bit is set in FileAttrs and the FileIcon
    ''' resource otherwise, looking both up in Application.Current.Resources on every read. Only
    ''' that one bit is tested, so any other bits set alongside IsFolder still yield the folder
    ''' icon.
    ''' </summary>
    Public ReadOnly Property FileIcon As Object
        Get
            If ((FileAttrs And ElvaVo.FileDirFlagsLG3_enum.IsFolder) <> 0) Then
                Return Application.Current.Resources("FolderIcon")
            End If
            Return Application.Current.Resources("FileIcon")
        End Get
    End Property
    ''' <summary>
    ''' The dictionary is created once per item, and the property has no setter, so callers add,
    ''' replace and remove entries in place. Those changes raise no PropertyChanged on the item.
    ''' </summary>
    Private ReadOnly _FileDetailsForPaths As New Dictionary(Of Guid, FileDetailsForPath)
    Public ReadOnly Property FileDetailsForPaths As Dictionary(Of Guid, FileDetailsForPath)
        Get
            Return _FileDetailsForPaths
        End Get
    End Property
End Class
''' <summary>
''' Per-path details for a previewed file. Views show its derived strings for dates, size,
''' attributes and action, and the setters keep those strings in step with the fields they come
''' from.
''' </summary>
Public Class FileDetailsForPath : Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Private m_DestRootId As Guid
    Public Property DestRootId As Guid
        Get
            Return m_DestRootId
        End Get
        Set(value As Guid)
            If (value <> m_DestRootId) Then
                m_DestRootId = value
                OnPropertyChanged("DestRootId")
            End If
        End Set
    End Property

    Private m_RootPath As String = ""
    Public Property RootPath As String
        Get
            Return m_RootPath
        End Get
        Set(value As String)
            If (m_RootPath <> value) Then
                m_RootPath = value
                OnPropertyChanged("RootPath")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts at DBDateZero, so ModDateStr stays empty until a later date is set.
    ''' </summary>
    Private m_ModDate As Date = LandaRia.MELRADEXBase.DBDateZero
    Public Property ModDate As Date
        Get
            Return m_ModDate
        End Get
        Set(value As Date)
            If (m_ModDate <> value) Then
                m_ModDate = value
                OnPropertyChanged("ModDate")
                OnPropertyChanged("ModDateStr")
            End If
        End Set
    End Property
    Public ReadOnly Property ModDateStr As String
        Get
            ' Any date at or before DBDateZero counts as unset and shows as an empty string. Later
            ' dates use Date.ToString(), so the text follows the current culture's format.
            If (m_ModDate <= LandaRia.MELRADEXBase.DBDateZero) Then
                Return String.Empty
            End If
            Return m_ModDate.ToString()
        End Get
    End Property
    Private m_CreateDate As Date = LandaRia.MELRADEXBase.DBDateZero
    Public Property CreateDate As Date
        Get
            Return m_CreateDate
        End Get
        Set(value As Date)
            ' Unlike ModDate, this setter has no equality check, so it raises CreateDate and
            ' CreateDateStr even when the same date is assigned again.
            m_CreateDate = value
            OnPropertyChanged("CreateDate")
            OnPropertyChanged("CreateDateStr")
        End Set
    End Property
    Public ReadOnly Property CreateDateStr As String
        Get
            ' Same rule as ModDateStr: dates at or before DBDateZero display as an empty string.
            If (m_CreateDate <= LandaRia.MELRADEXBase.DBDateZero) Then
                Return String.Empty
            End If
            Return m_CreateDate.ToString()
        End Get
    End Property
    Private m_Flags As Integer = 0
    Public Property Flags As Integer
        Get
            Return m_Flags
        End Get
        Set(ByVal value As Integer)
            ' A change of Flags clears the cached action text because the Included action reads
            ' the Overridden bit, and the next FileActionStr read rebuilds it. IsOverridden is
            ' notified here because it is computed from Flags and has no setter.
            If (value <> m_Flags) Then
                m_Flags = value
                OnPropertyChanged("Flags")
                OnPropertyChanged("IsOverridden")
                m_FileActionStr = String.Empty
                OnPropertyChanged("FileActionStr")
            End If
        End Set
    End Property
    Private m_FileSize As Long = 0
    Public Property FileSize As Long
        Get
            Return m_FileSize
        End Get
        Set(ByVal value As Long)
            ' Always stores and notifies, even for an unchanged size, so bound views re-read
            ' FileSizeStr on every assignment.
            m_FileSize = value
            OnPropertyChanged("FileSize")
            OnPropertyChanged("FileSizeStr")
        End Set
    End Property
    Public ReadOnly Property FileSizeStr As String
        Get
            ' Formats the byte count on each read through MELRADEX_FormatByteCount; nothing is
            ' cached, so the text always matches m_FileSize.
            Dim Str = SPICommonSource.cSPI.MELRADEX_FormatByteCount(m_FileSize, False, False, False)
            Return Str
        End Get
    End Property
    Private m_Attr As Integer = 0
    Public Property Attr As Integer
        Get
            Return m_Attr
        End Get
        Set(ByVal value As Integer)
            If (m_Attr <> value) Then
                m_Attr = value
                ' AttrStr is rebuilt before any event fires, so a listener reacting to Attr or
                ' AttrStr already reads the new text.
                SetFileAttrString()
                OnPropertyChanged("Attr")
                OnPropertyChanged("AttrStr")
                OnPropertyChanged("FileIcon")
            End If
        End Set
    End Property
    Private m_AttrStr As String = ""
    Public ReadOnly Property AttrStr As String
        Get
            Return m_AttrStr
        End Get
    End Property
    Private m_FileAction As Integer = 0
    Public Property FileAction As Integer
        Get
            Return m_FileAction
        End Get
        Set(ByVal value As Integer)
            If (value <> m_FileAction) Then
                m_FileAction = value
                ' Clears the cache rather than recomputing it, so the text is built by the next
                ' FileActionStr read and not on every assignment.
                m_FileActionStr = String.Empty
                OnPropertyChanged("FileAction")
                OnPropertyChanged("FileActionStr")
            End If
        End Set
    End Property
    Private m_FileActionStr As String = ""
    Public ReadOnly Property FileActionStr As String
        Get
            ' An empty cache means the text is stale or was never built. SetFileActionString fills
            ' it, so repeated reads reuse one result until a Flags, FileAction or IsSourcePath
            ' change clears or replaces it.
            If (String.IsNullOrEmpty(m_FileActionStr)) Then
                SetFileActionString()
            End If
            Return m_FileActionStr
        End Get
    End Property
    Private m_IsSource As Boolean = False
    Public Property IsSourcePath As Boolean
        Get
            Return m_IsSource
        End Get
        Set(value As Boolean)
            If (value <> m_IsSource) Then
                ' The cache is written directly here. A source path gets message 5419 at once, and
                ' clearing the flag empties the cache so the next read derives the text from
                ' FileAction and Flags. Both events fire only after m_IsSource holds the new
                ' value.
                If (value) Then
                    m_FileActionStr = SPICommonSource.SPI_Msg(5419)
                Else
                    m_FileActionStr = String.Empty
                End If
                m_IsSource = value
                OnPropertyChanged("IsSourcePath")
                OnPropertyChanged("FileActionStr")
            End If
        End Set
    End Property
    Private m_WasBuiltFromVersion As Boolean = False
    Public Property WasBuiltFromVersion As Boolean
        Get
            Return m_WasBuiltFromVersion
        End Get
        Set(value As Boolean)
            If (value <> m_WasBuiltFromVersion) Then
                m_WasBuiltFromVersion = value
                OnPropertyChanged("WasBuiltFromVersion")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the Overridden bit from Flags on each access; the Flags setter raises the change event
    ''' for this property.
    ''' </summary>
    Public ReadOnly Property IsOverridden As Boolean
        Get
            Return ((Me.Flags And ElvaVo.FileFlagsLG3_enum.Overridden) <> 0)
        End Get
    End Property
    Private m_Style As String = ""
    Public Property Style As String
        Get
            Return m_Style
        End Get
        Set(value As String)
            If (m_Style <> value) Then
                m_Style = value
                OnPropertyChanged("Style")
            End If
        End Set
    End Property
    Private Sub SetFileActionString()
        ' A source path shows message 5419 whatever FileAction and Flags hold, matching what the
        ' IsSourcePath setter stores.
        If (Me.IsSourcePath) Then
            m_FileActionStr = SPICommonSource.SPI_Msg(5419)
            Return
        End If
        With Me
            .FileAction = m_FileAction

            ' Maps each listed event action to its own message number. Included switches to
            ' message 1767 when the Overridden flag is set, and any action not listed falls to
            ' message 1851, so every action yields some text.
            Select Case .FileAction
                Case ElvaVo.SQL_EventAction_enum.Included
                    m_FileActionStr = SPICommonSource.SPI_Msg(4203)
                    If ((.Flags And ElvaVo.FileFlagsLG3_enum.Overridden) <> 0) Then
                        m_FileActionStr = SPICommonSource.SPI_Msg(1767)
                    End If
                Case ElvaVo.SQL_EventAction_enum.Matched
                    m_FileActionStr = SPICommonSource.SPI_Msg(6210)
                Case ElvaVo.SQL_EventAction_enum.UnChanged
                    m_FileActionStr = SPICommonSource.SPI_Msg(5421)
                Case ElvaVo.SQL_EventAction_enum.Changed
                    m_FileActionStr = SPICommonSource.SPI_Msg(5422)
                Case ElvaVo.SQL_EventAction_enum.Copied
                    m_FileActionStr = SPICommonSource.SPI_Msg(5423)
                Case ElvaVo.SQL_EventAction_enum.Conflict
                    m_FileActionStr = SPICommonSource.SPI_Msg(1961)
                Case ElvaVo.SQL_EventAction_enum.Replace
                    m_FileActionStr = SPICommonSource.SPI_Msg(726)
                Case ElvaVo.SQL_EventAction_enum.Deleted
                    m_FileActionStr = SPICommonSource.SPI_Msg(5424)
                Case ElvaVo.SQL_EventAction_enum.MovedOld
                    m_FileActionStr = SPICommonSource.SPI_Msg(728)
                Case ElvaVo.SQL_EventAction_enum.RenamedOld
                    m_FileActionStr = SPICommonSource.SPI_Msg(1763)
                Case ElvaVo.SQL_EventAction_enum.MovedNew
                    m_FileActionStr = SPICommonSource.SPI_Msg(5425)
                Case Else
                    m_FileActionStr = SPICommonSource.SPI_Msg(1851)
            End Select
        End With
    End Sub
    Private Sub SetFileAttrString()
        ' Starts from an empty string so a rebuild never keeps text from a previous Attr value.
        m_AttrStr = String.Empty
        Dim Idx_1 As Integer
        Try
            With Me
                ' Each set bit appends its text in this fixed order, whatever order the bits have
                ' in Attr. The two literal entries show the convention that each piece ends with a
                ' comma and a space.
                If ((.Attr And ElvaVo.FileAttrb_enum.Archive) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5426)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Compressed) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5427)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Device) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5428)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Directory) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5429)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Encrypted) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5430)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Hidden) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5431)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Normal) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5432)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.NotContent) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5433)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Offline) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5434)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.ReadOnly) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5435)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.ReparsePoint) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5436)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.SparseFile) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5437)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.System) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5438)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Temporary) <> 0) Then
                    m_AttrStr += SPICommonSource.SPI_Msg(5439)
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.Integrity) <> 0) Then
                    m_AttrStr += "Integrity Stream, "
                End If
                If ((.Attr And ElvaVo.FileAttrb_enum.NoScrub) <> 0) Then
                    m_AttrStr += "No Scrub Data, "
                End If
                ' Drops the last two characters, which removes the trailing separator when pieces
                ' end in a comma and space. For example, Integrity plus NoScrub builds "Integrity
                ' Stream, No Scrub Data, ", which becomes "Integrity Stream, No Scrub Data". With
                ' no matching bits the string stays empty.
                If (m_AttrStr.Length > 2) Then
                    m_AttrStr = m_AttrStr.Substring(0, m_AttrStr.Length - 2)
                End If
            End With
        Catch ex As Exception
            ' A failure partway through is reported through DebugNotify and not rethrown, so the
            ' Attr setter still raises its events, and AttrStr keeps whatever text was built
            ' before the failure.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            ' Runs whether or not building the string failed.
            SPICommonSource.cSPI.MELRADEXExit(Idx_1)
        End Try
    End Sub
End Class
End Namespace
