' Imports tab-separated rows that describe sync jobs and their root paths, and either clones a
' template job into a new one or rewrites the root paths of an existing job. Import reads the
' header to map column names to indexes, then groups consecutive rows with the same job name into
' a list of WantedRootPath records. Each finished group is passed to CreateRelation, which picks
' UpdateExistingRelation or CloneRelation depending on whether a template was named. The two
' database paths both write root paths and rule paths, and the update path also calls
' UpdateRootPath and UpdateRulePaths. Errors are gathered as text and shown to the user, and a
' per-job error prompt can stop the whole import.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports QuaroTo
Imports ElvaVo
Imports GalbeTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports SyncSQLDBLib
Imports Telerik.Windows.Controls


Namespace SyncDesktop
Public Partial Class ImportRelationsForm
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Prefix for the trace names passed to MELRADEXEnter, giving names such as
    ''' "ImportRelationsForm.Import".
    ''' </summary>
    Const ModuleName = "ImportRelationsForm"

    ''' <summary>
    ''' Holds one accepted data row of the import file. Import fills it, a group of them is handed
    ''' on to CreateRelation, and the same instances are read again when root path and rule path
    ''' rows are written.
    ''' </summary>
    Private Class WantedRootPath
        ''' <summary>
        ''' Agent service resolved from the agent column. Import adds a record to its group only
        ''' after the agent is known, so records in a group always have this set.
        ''' </summary>
        Public Property Comservice As SPIComServiceSetLib.ComServiceItem
        Public Property LoginName As String
        Public Property Password As String
        ''' <summary>
        ''' Empty until CloneRelation writes the Guid of the root path row it creates, so that the
        ''' rule paths added later can point at that row.
        ''' </summary>
        Public Property RootPathId As Guid
        Public Property RootPath As String
        ''' <summary>
        ''' CreateRoot and ArchivePath stay False when their column is absent or blank, and both are
        ''' turned into flag bits on the root path row.
        ''' </summary>
        Public Property CreateRoot As Boolean
        Public Property ArchivePath As Boolean
        Public Property PathLoginName As String
        Public Property PathPassword As String
        Public Property FTPProfile As String
    End Class

    ''' <summary>
    ''' One name/description pair describing an accepted import column. ImportColumns builds the
    ''' list of them for display on the form.
    ''' </summary>
    Public Class ImportColumn
        Public Property ColumnNames As String
        Public Property ColumnDescription As String
        Public Sub New(ByVal Names As String, ByVal Description As String)
            ColumnNames = Names
            ColumnDescription = Description
        End Sub
    End Class

    '*************************************************************************************************
    '* BusyMessage
    '*
    Private m_BusyMessage As String = "Loading ..."
    ''' <summary>
    ''' Text for the busy indicator. The setter can be called from any thread and always applies the
    ''' value on the window's dispatcher thread.
    ''' </summary>
    Public Property BusyMessage() As String
        Get
            Return m_BusyMessage
        End Get

        Set(ByVal value As String)
            ' Already on the UI thread, so the value is applied directly. Otherwise
            ' Dispatcher.Invoke runs SetBusyMessage on the UI thread and waits for it to finish.
            If Thread.CurrentThread Is Dispatcher.Thread Then
                SetBusyMessage(value)
            Else
                Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub() SetBusyMessage(value)))
            End If
        End Set
    End Property

    '*************************************************************************************************
    '* ProgressMessage
    '*
    Private m_ProgressMessage As String = ""
    ''' <summary>
    ''' Per-row status text that Import updates while it reads the file. It is marshalled to the UI
    ''' thread in the same way as BusyMessage.
    ''' </summary>
    Public Property ProgressMessage() As String
        Get
            Return m_ProgressMessage
        End Get

        Set(ByVal value As String)
            If Thread.CurrentThread Is Dispatcher.Thread Then
                SetProgressMessage(value)
            Else
                Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub() SetProgressMessage(value)))
            End If
        End Set
    End Property

    '*************************************************************************************************
    '* SetProgressMessage
    '*
    Private Sub SetProgressMessage(msg As String)
        ' Len treats Nothing as length 0, so a null message is stored as an empty string and
        ' bindings never receive Nothing.
        If Len(msg) = 0 Then
            m_ProgressMessage = ""
        Else
            m_ProgressMessage = msg
        End If
        ' Raised after the field changes so bound controls read the new value. It always runs on
        ' the dispatcher thread because of the setter.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgressMessage"))
    End Sub

    '*************************************************************************************************
    '* SetBusyMessage
    '*
    Private Sub SetBusyMessage(msg As String)
        ' Unlike SetProgressMessage, a null value is stored as it is.
        m_BusyMessage = msg
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
    End Sub

    ''' <summary>
    ''' Single change event for BusyMessage, ProgressMessage and ImportColumns. The Loaded handler
    ''' sets DataContext to the form so that bindings can listen to it.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    '***********************************************************************
    '* ImportColumns
    '*
    Private _ImportColumns As New List(Of ImportColumn)
    ''' <summary>
    ''' Fills the list lazily on first read with 14 column descriptions taken from message
    ''' resources, then returns the same list on every later read.
    ''' </summary>
    Public ReadOnly Property ImportColumns() As List(Of ImportColumn)
        Get
            ' The list is built only while it is empty, so repeated reads do not add duplicate
            ' entries.
            If _ImportColumns.Count = 0 Then
                With _ImportColumns
                    .Add(New ImportColumn(SPI_Msg(5102), SPI_Msg(5103) & SPI_Msg(5104) & SPI_Msg(5105)))
                    .Add(New ImportColumn(SPI_Msg(5106), SPI_Msg(5107) & SPI_Msg(6384) & SPI_Msg(6385)))
                    .Add(New ImportColumn(SPI_Msg(5110), SPI_Msg(5111) & SPI_Msg(5112)))
                    .Add(New ImportColumn(SPI_Msg(6386), SPI_Msg(6387) & SPI_Msg(6388)))
                    .Add(New ImportColumn(SPI_Msg(5116), SPI_Msg(5117)))
                    .Add(New ImportColumn(SPI_Msg(5118), SPI_Msg(5119)))
                    .Add(New ImportColumn(SPI_Msg(4260), SPI_Msg(5120) & SPI_Msg(4642)))
                    .Add(New ImportColumn(SPI_Msg(4271), SPI_Msg(5121) & SPI_Msg(4655) & SPI_Msg(5122)))
                    .Add(New ImportColumn(SPI_Msg(5123), SPI_Msg(5124) & SPI_Msg(4655) & SPI_Msg(5125)))
                    .Add(New ImportColumn(SPI_Msg(5126), SPI_Msg(5127)))
                    .Add(New ImportColumn(SPI_Msg(5128), SPI_Msg(5129)))
                    .Add(New ImportColumn(SPI_Msg(5130), SPI_Msg(5131)))
                    .Add(New ImportColumn(SPI_Msg(5132), SPI_Msg(5133) & SPI_Msg(4655) & SPI_Msg(5134)))
                    .Add(New ImportColumn(SPI_Msg(6389), SPI_Msg(5135)))
                End With
                ' The change is announced from inside the getter, so a binding that reads the
                ' property once is told the list now has items.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ImportColumns"))
            End If
            Return _ImportColumns
        End Get
    End Property

    ''' <summary>
    ''' Reads the file at ImportPath and creates or updates one job for each group of consecutive
    ''' rows that share a job name. It returns True only when the whole file has been processed
    ''' without an exception and without the user cancelling. Rows with errors are reported but do
    ''' not stop later rows, so True can come back even when some rows were rejected.
    ''' </summary>
    Private Function Import(ByVal ImportPath As String) As Boolean
        Const FuncName = "Import"

        Dim TraceId As Integer
        Dim TabSepLine As String
        Dim TabSepColumns() As String
        Dim NumColumns As Integer = 0
        Dim IdxColumn As Integer

        Dim sr As StreamReader = Nothing
        Dim Success As Boolean = False
        ' Despite its name, this is the growing text of all messages, not a count. Its character
        ' length drives both the header abort and the 1000-character cut-off below.
        Dim NumErrors As StringBuilder = New StringBuilder(256)
        ' Physical line number in the file, counting blank lines, used in every per-row message
        ' and in the exception message.
        Dim CurLineNumber As Integer = 1

        '*****************************************
        '* Column indexes
        '*
        Dim IdxTemplate As Integer = -1
        Dim IdxJobName As Integer = -1
        Dim IdxFolderName As Integer = -1
        Dim IdxIsSource As Integer = -1
        Dim IdxAgentName As Integer = -1
        Dim IdxLoginName As Integer = -1
        Dim IdxPassword As Integer = -1
        Dim IdxRootPath As Integer = -1
        Dim IdxCreateRoot As Integer = -1
        Dim IdxArchivePath As Integer = -1
        Dim IdxFtpLoginName As Integer = -1
        Dim IdxFtpPassword As Integer = -1
        Dim IdxFtpProfile As Integer = -1
        Dim IdxScheduleName As Integer = -1
        ' Rows of the current job group. The list is cleared when the job name changes, and the
        ' same list instance is reused for every group.
        Dim WantedRootPaths As List(Of WantedRootPath) = New List(Of WantedRootPath)()
        Dim RelationName As String = ""
        Dim RelationTemplate As String = ""
        Dim ScheduleName As String = ""
        Dim FolderName As String = ""

        ' The record in the current group marked as source, held by reference. The database code
        ' compares records with Is against it to decide which root path is the source.
        Dim SourceRoot As WantedRootPath = Nothing

        ' Passed ByRef into every CreateRelation call, so they add up across all groups and feed
        ' the final summary message.
        Dim NumAdded As Integer
        Dim NumUpdated As Integer
        ' Set ByRef by CreateRelation when the user answers its error prompt by stopping. It is
        ' checked after each group so that no later jobs are written.
        Dim CanceledByUser As Boolean

        '*******************************************************************************
        '* Processing a job
        '*    Once We have a complete "Job" read in .. we call CreateRelation to
        '*    process this "Job"
        '*
        Try
            ' The trace id is returned by MELRADEXEnter and must be passed to MELRADEXExit in
            ' Finally so that enter and exit calls stay paired.
            TraceId = cSPI.MELRADEXEnter(ModuleName & "." & FuncName)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("ImportPath={0}", ImportPath), True, True)
            End If
            ' The busy indicator is turned on before the file is opened, and the Finally block
            ' always turns it off again.
            BusyMessage = SPI_Msg(5136)
            BusyIndicator.IsBusy = True

            '*****************************************
            '* Open the file
            '*
            sr = New StreamReader(ImportPath)
            ' An empty file gets the "empty" message. GoTo leaves the Try, so Finally still runs,
            ' and Success stays False.
            If sr.EndOfStream Then
                NumErrors.Append(SPI_Msg(4230)) ' Import file is empty.
                GoTo ExitProc
            End If

            '************************************************
            '* Read the header line from the file
            '*
            TabSepLine = sr.ReadLine
            ' Lines made only of tabs and spaces are skipped until the first line that holds text,
            ' which becomes the header. Tabs are removed first, so a line such as vbTab & vbTab
            ' counts as blank. If the file ends first, the empty-file message is used.
            CurLineNumber = 1
            Do While Len(TabSepLine.Replace(vbTab, "").Trim) = 0
                If sr.EndOfStream Then
                    NumErrors.Append(SPI_Msg(4230)) ' Import file is empty.
                    GoTo ExitProc
                End If
                TabSepLine = sr.ReadLine
                CurLineNumber += 1
            Loop

            ' The header's column count is kept as NumColumns, so data rows with fewer cells can
            ' later be padded up to the same width.
            TabSepColumns = TabSepLine.Split(vbTab)
            NumColumns = TabSepColumns.Length

            '****************************************
            '* Normalize the column names
            '*
            For IdxColumn = 0 To TabSepColumns.Length - 1

                ' Header names are matched without regard to case or surrounding whitespace, so "
                ' Job Name " and "JOB NAME" both become "job name".
                Dim ColumnName As String = TabSepColumns(IdxColumn).Trim.ToLower

                '****************************
                '* Strip quotes
                '*
                If ColumnName.StartsWith("""") AndAlso ColumnName.EndsWith("""") Then
                    ' Trim with a quote character removes every leading and trailing quote, not
                    ' only one pair, so "" "Root Path" "" quoted twice still becomes root path.
                    ColumnName = ColumnName.Trim(""""c)
                End If
                If ColumnName.StartsWith("'") AndAlso ColumnName.EndsWith("'") Then
                    ColumnName = ColumnName.Trim("'"c)
                End If

                ' Only the first matching Case runs. An empty header cell is ignored, so a
                ' trailing tab on the header line does not produce an error.
                Select Case ColumnName
                    Case ""
                    Case "job template", "template", "template job"
                        ' Each match overwrites the stored index, so if a name or one of its
                        ' aliases appears twice, the rightmost column is the one whose values are
                        ' used.
                        IdxTemplate = IdxColumn
                    Case "job", "job name"
                        IdxJobName = IdxColumn
                    Case "folder", "folder name"
                        IdxFolderName = IdxColumn
                    Case "agent", "agent name"
                        IdxAgentName = IdxColumn
                    Case "agent login name", "agent logon name"
                        IdxLoginName = IdxColumn
                    Case "agent password"
                        IdxPassword = IdxColumn
                    Case "root path"
                        IdxRootPath = IdxColumn
                    Case "create root"
                        IdxCreateRoot = IdxColumn
                    Case "archive", "archive path"
                        IdxArchivePath = IdxColumn
                    Case "path login name", "path logon name"
                        IdxFtpLoginName = IdxColumn
                    Case "path password"
                        IdxFtpPassword = IdxColumn
                    Case "ftp profile"
                        IdxFtpProfile = IdxColumn
                    Case "issource", "is source", "source"
                        IdxIsSource = IdxColumn
                    Case "schedule name"
                        IdxScheduleName = IdxColumn
                        ' for T-Work compatibility
                    Case "monitor name"
                        ' "monitor name" is an alias that fills the same index as "schedule name",
                        ' so whichever of the two is further right wins.
                        IdxScheduleName = IdxColumn
                    Case Else
                        ' An unknown column is reported using the original header text, before it
                        ' was lowered and trimmed, and processing of the header goes on.
                        NumErrors.Append(String.Format(SPI_Msg(4231), TabSepColumns(IdxColumn))) ' Column is not recognized.
                End Select
            Next

            '****************************************
            '* Check for missing required columns
            '*
            If IdxTemplate = -1 Then
                ' Template, job name, root path and agent are the four required columns. Every
                ' missing one is reported before the import gives up, so the user sees all of them
                ' at once.
                NumErrors.Append(String.Format(SPI_Msg(4258), SPI_Msg(5137))) ' Required column not found.
            End If
            If IdxJobName = -1 Then
                NumErrors.Append(String.Format(SPI_Msg(4258), SPI_Msg(4266)))
            End If
            If IdxRootPath = -1 Then
                NumErrors.Append(String.Format(SPI_Msg(4258), SPI_Msg(4260)))
            End If
            If IdxAgentName = -1 Then
                NumErrors.Append(String.Format(SPI_Msg(4258), SPI_Msg(2710)))
            End If
            ' Any header problem, whether an unknown or a missing column, ends the import before
            ' any data row is read or any database call is made.
            If NumErrors.Length > 0 Then
                NumErrors.Append(vbCrLf)
                NumErrors.Append(SPI_Msg(4235))
                GoTo ExitProc
            End If

            '******************************************************************************************
            '* Process the data lines from the file
            '*     First batch up all the root paths for a unique Relation Name
            '*
            Do While sr.EndOfStream = False
                ' The limit is 1000 characters of message text, not 1000 errors. For example,
                ' about 20 row errors of 50 characters each reach it, and the import then stops
                ' without flushing the current group.
                If NumErrors.Length > 1000 Then
                    NumErrors.Append(SPI_Msg(4251) & SPI_Msg(3784))
                    GoTo ExitProc
                End If
                TabSepLine = sr.ReadLine
                CurLineNumber += 1

                ' String.Trim also removes tabs, so a data line made only of tabs is skipped here
                ' in the same way as an empty line.
                If Len(TabSepLine.Trim) = 0 Then
                    Continue Do
                End If

                TabSepColumns = TabSepLine.Split(vbTab)
                ' ReDim Preserve adds Nothing entries up to the header width. For example, a
                ' header of 6 columns and a row of 4 cells gives indexes 4 and 5 as Nothing, which
                ' the next loop turns into "". Rows longer than the header keep their extra cells.
                If TabSepColumns.Length < NumColumns Then '*** Pad to length of header row
                    ReDim Preserve TabSepColumns(NumColumns - 1)
                End If

                '*******************************************************************************
                '* Normalize the column values
                '*
                For IdxColumn = 0 To UBound(TabSepColumns)
                    ' The normalisation runs over every cell, not only the mapped ones. After it,
                    ' no mapped cell is Nothing, so the later Len and Equals calls are always
                    ' valid.
                    If TabSepColumns(IdxColumn) Is Nothing Then
                        TabSepColumns(IdxColumn) = ""
                    Else
                        '****************************************
                        '* StripWhitespace
                        '*
                        TabSepColumns(IdxColumn) = TabSepColumns(IdxColumn).Trim

                        '****************************
                        '* Strip quotes
                        '*
                        If TabSepColumns(IdxColumn).StartsWith("""") AndAlso TabSepColumns(IdxColumn).EndsWith("""") Then
                            TabSepColumns(IdxColumn) = TabSepColumns(IdxColumn).Trim(""""c)
                        End If
                        If TabSepColumns(IdxColumn).StartsWith("'") AndAlso TabSepColumns(IdxColumn).EndsWith("'") Then
                            TabSepColumns(IdxColumn) = TabSepColumns(IdxColumn).Trim("'"c)
                        End If
                    End If
                Next

                ' A row whose template, job and root path cells are all empty is skipped without a
                ' message, for example a row that only has stray values in optional columns.
                If Len(TabSepColumns(IdxTemplate)) = 0 AndAlso Len(TabSepColumns(IdxJobName)) = 0 AndAlso Len(TabSepColumns(IdxRootPath)) = 0 Then
                    Continue Do
                End If

                ' The job name is the grouping key, so a row without one is rejected before it
                ' reaches the database.
                If Len(TabSepColumns(IdxJobName)) = 0 Then
                    NumErrors.Append(String.Format(SPI_Msg(4236), CurLineNumber, SPI_Msg(4266)) & SPI_Msg(4238) & vbCrLf)
                    Continue Do
                End If

                '****************************
                '* Check the job against the database
                '*
                Dim JobNameUpper As String = TabSepColumns(IdxJobName).ToUpper
                ' A short-lived context is opened for each row only to run the existence check. It
                ' is disposed before any group is written.
                Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    ' The name is compared after ToUpper, and rows whose flags have bit &H80000
                    ' set are ignored. AsNoTracking is used because the row is only read.
                    Dim ExistingRelation As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(Function() (From r In DBContext.RelationJobs.AsNoTracking Where r.RelationName = JobNameUpper AndAlso (r.Flags And &H80000) = 0 Select r).FirstOrDefault, "RelationRecord")
                    ' An empty template means the job must already exist and will be updated. A
                    ' non-empty template means the job must not exist yet and will be created from
                    ' the template. A row that breaks either rule is rejected.
                    If Len(TabSepColumns(IdxTemplate)) = 0 Then
                        If ExistingRelation Is Nothing Then
                            NumErrors.Append(String.Format(SPI_Msg(4236), CurLineNumber, SPI_Msg(5137)) & SPI_Msg(4238) & vbCrLf)
                            Continue Do
                        End If
                    ElseIf ExistingRelation IsNot Nothing Then
                        NumErrors.Append(String.Format(SPI_Msg(4261), CurLineNumber, SPI_Msg(5137), SPI_Msg(4266)) & SPI_Msg(4238) & vbCrLf)
                        Continue Do
                    End If
                End Using

                ' Every accepted row contributes one root path, so the path cell is required.
                If Len(TabSepColumns(IdxRootPath)) = 0 Then
                    NumErrors.Append(String.Format(SPI_Msg(4236), CurLineNumber, SPI_Msg(4260)) & SPI_Msg(4238) & vbCrLf)
                    Continue Do
                End If

                ' Shows the line number and the job name of the row currently being processed.
                ProgressMessage = String.Format(SPI_Msg(5138), CurLineNumber, TabSepColumns(IdxJobName))

                '****************************
                '* Check for new Relation/root paths
                '*
                If Not TabSepColumns(IdxJobName).Equals(RelationName, StringComparison.InvariantCultureIgnoreCase) Then
                    If Len(RelationName) > 0 Then
                        ' The previous group is written before the current row starts a new one.
                        ' The first row skips this because RelationName is still empty.
                        CreateRelation(RelationName, RelationTemplate, WantedRootPaths, SourceRoot, FolderName, ScheduleName, NumAdded, NumUpdated, CanceledByUser)
                    End If

                    ' If the user stopped at CreateRelation's error prompt, the new row is dropped
                    ' and the import ends with Success False.
                    If CanceledByUser Then
                        GoTo ExitProc
                    End If

                    ' Save the new next Relation Name
                    RelationName = TabSepColumns(IdxJobName)
                    ' The first row of a group fixes the template, schedule and folder for the
                    ' whole group. Cells of absent optional columns become "".
                    RelationTemplate = TabSepColumns(IdxTemplate)
                    If IdxScheduleName >= 0 Then
                        ScheduleName = TabSepColumns(IdxScheduleName)
                    Else
                        ScheduleName = ""
                    End If
                    If IdxFolderName >= 0 Then
                        FolderName = TabSepColumns(IdxFolderName)
                    Else
                        FolderName = ""
                    End If
                    ' Clearing the list empties it for the next group, since CreateRelation works
                    ' on the same list instance that was passed to it.
                    WantedRootPaths.Clear()
                    SourceRoot = Nothing
                End If

                '***********************************************************************************************************
                '* This relation, add a root path.
                '***********************************************************************************************************
                If Not TabSepColumns(IdxTemplate).Equals(RelationTemplate) Then
                    ' A later row naming a different template is reported but still adds its root
                    ' path. The template comparison is case-sensitive, while the job name grouping
                    ' is not.
                    NumErrors.Append(String.Format(SPI_Msg(4264), CurLineNumber, TabSepColumns(IdxTemplate), SPI_Msg(5137)) & SPI_Msg(4265) & vbCrLf)
                End If

                ' Schedule and folder mismatches are handled in the same way as template
                ' mismatches: a message is added and the row is kept.
                If IdxScheduleName >= 0 AndAlso Not TabSepColumns(IdxScheduleName).Equals(ScheduleName) Then
                    NumErrors.Append(String.Format(SPI_Msg(4264), CurLineNumber, TabSepColumns(IdxScheduleName), SPI_Msg(267)) & SPI_Msg(4265) & vbCrLf)
                End If

                If IdxFolderName >= 0 AndAlso Not TabSepColumns(IdxFolderName).Equals(FolderName) Then
                    NumErrors.Append(String.Format(SPI_Msg(4264), CurLineNumber, TabSepColumns(IdxFolderName), SPI_Msg(4267)) & SPI_Msg(4265) & vbCrLf)
                End If

                ' A fresh record is created for each row, which is what lets SourceRoot and the Is
                ' comparisons tell rows apart by identity.
                Dim RootPath As WantedRootPath = New WantedRootPath()

                With RootPath
                    '******************************************************************************************************
                    '* If there are two conflicting columns with the same name in an import file, 
                    '* T-Work uses the value in the column furthest to the right. So if a file had "Agent Login Name" 
                    '* twice, then T-Work import would use the value to the right, and ignore the earliest column.
                    '******************************************************************************************************
                    .Comservice = Nothing

                    ' A row with an empty or unknown agent is reported and its record is never
                    ' added to the group, so none of the fields below are filled for it.
                    If Len(TabSepColumns(IdxAgentName)) = 0 Then
                        NumErrors.Append(String.Format(SPI_Msg(6390), CurLineNumber) & SPI_Msg(4238) & vbCrLf)
                    ElseIf ServerSet.FindServerByName(TabSepColumns(IdxAgentName)) Is Nothing Then
                        NumErrors.Append(String.Format(SPI_Msg(4666), CurLineNumber, TabSepColumns(IdxAgentName)) & SPI_Msg(4238) & vbCrLf)
                    Else
                        ' The record is added to the list before its fields are filled. Because
                        ' the list holds a reference, the assignments below still appear in the
                        ' list entry.
                        WantedRootPaths.Add(RootPath)
                        ' The agent name is turned into a service item through ServiceSet. This is
                        ' the object that UpdateRootPath and CloneRelation later use to find the
                        ' agent's server id.
                        .Comservice = ServiceSet.FindOrCreateServiceItem(TabSepColumns(IdxAgentName), "", CType(32, MFTEnums.AgentConfig_Flags))
                        If IdxLoginName >= 0 Then
                            .LoginName = TabSepColumns(IdxLoginName)
                        End If
                        If IdxPassword >= 0 Then
                            .Password = TabSepColumns(IdxPassword)
                        End If

                        ' An empty cell leaves the default False. Values other than y/yes/t/true
                        ' or n/no/f/false are reported, and the flag keeps its previous value.
                        If IdxArchivePath >= 0 AndAlso Len(TabSepColumns(IdxArchivePath)) > 0 Then
                            Select Case TabSepColumns(IdxArchivePath).ToLower
                                Case "y", "yes", "t", "true"
                                    .ArchivePath = True
                                Case "n", "no", "f", "false"
                                    .ArchivePath = False
                                Case Else
                                    NumErrors.Append(String.Format(SPI_Msg(4242), CurLineNumber, SPI_Msg(4270), TabSepColumns(IdxArchivePath)) & SPI_Msg(4244) & vbCrLf)
                            End Select
                        End If

                        ' Same yes/no parsing as the archive column, applied to the create-root
                        ' choice.
                        If IdxCreateRoot >= 0 AndAlso Len(TabSepColumns(IdxCreateRoot)) > 0 Then
                            Select Case TabSepColumns(IdxCreateRoot).ToLower
                                Case "y", "yes", "t", "true"
                                    .CreateRoot = True
                                Case "n", "no", "f", "false"
                                    .CreateRoot = False
                                Case Else
                                    NumErrors.Append(String.Format(SPI_Msg(4242), CurLineNumber, SPI_Msg(4271), TabSepColumns(IdxCreateRoot)) & SPI_Msg(4244) & vbCrLf)
                            End Select
                        End If

                        If IdxFtpProfile >= 0 Then
                            .FTPProfile = TabSepColumns(IdxFtpProfile)
                        End If

                        If IdxFtpLoginName >= 0 Then
                            .PathLoginName = TabSepColumns(IdxFtpLoginName)
                        End If
                        If IdxFtpPassword >= 0 Then
                            .PathPassword = TabSepColumns(IdxFtpPassword)
                        End If

                        .RootPath = TabSepColumns(IdxRootPath)

                        ' Only the first row of a group marked true becomes SourceRoot. A second
                        ' true row is reported and stays a non-source root path.
                        If IdxIsSource >= 0 AndAlso Len(TabSepColumns(IdxIsSource)) > 0 Then
                            Select Case TabSepColumns(IdxIsSource).ToLower
                                Case "y", "yes", "t", "true"
                                    If SourceRoot IsNot Nothing Then
                                        NumErrors.Append(String.Format(SPI_Msg(4272), CurLineNumber, .RootPath) & SPI_Msg(4265) & vbCrLf)
                                    Else
                                        SourceRoot = RootPath
                                    End If
                                ' An explicit no leaves SourceRoot unchanged, which is the same
                                ' result as an empty cell.
                                Case "n", "no", "f", "false"
                                Case Else
                                    NumErrors.Append(String.Format(SPI_Msg(4242), CurLineNumber, SPI_Msg(4271), TabSepColumns(IdxIsSource)) & SPI_Msg(4244) & vbCrLf)
                            End Select
                        End If
                    End If
                End With
            Loop

            ' The last group has no following row to trigger its write, so it is flushed here
            ' after the loop ends.
            If Len(RelationName) > 0 Then
                CreateRelation(RelationName, RelationTemplate, WantedRootPaths, SourceRoot, FolderName, ScheduleName, NumAdded, NumUpdated, CanceledByUser)
                If CanceledByUser Then
                    GoTo ExitProc
                End If
            End If
            ' Success is set even if row errors were collected, so the dialog closes and the alert
            ' below still lists them.
            Success = True

        Catch Biggy As Exception
            ' Any unexpected exception adds the current line number and the exception text. Groups
            ' already written stay in the database.
            NumErrors.Append(String.Format(SPI_Msg(4252), CurLineNumber) & MELRADEXException.MELRADEX_ExceptionMessage(Biggy) & vbCrLf & SPI_Msg(4253))

        Finally
            ' The reader is closed whether the import succeeds, fails or jumps to ExitProc, which
            ' releases the lock on the file.
            If sr IsNot Nothing Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If

            ' The added/updated summary is appended before the length test, so the test sees it as
            ' well as any errors, and the alert shows the counts together with the messages.
            NumErrors.Append(String.Format(SPI_Msg(5140), NumAdded, NumUpdated))
            If NumErrors.Length > 0 Then
                g_WPFThemes.DisplayAlert(NumErrors.ToString, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            End If

            ' Runs on every path, including the GoTo exits, because GoTo out of the Try still
            ' passes through Finally.
            BusyIndicator.IsBusy = False
            cSPI.MELRADEXExit(TraceId)
        End Try
ExitProc:
        ' Reached both after Finally and from the GoTo ExitProc jumps. False means the form stays
        ' open.
        Return Success
    End Function


    ''' <summary>
    ''' Lets the user pick an import file and copies the chosen path into the path text box.
    ''' </summary>
    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Const FuncName = "cmdBrowse_Click"
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & "." & FuncName)

            Dim fDlg As New OpenFileDialog()
            fDlg.CheckFileExists = True
            fDlg.CheckPathExists = True
            fDlg.DefaultExt = ".txt"
            fDlg.Filter = "Text Files (*.txt;*.csv)|*.txt;*.csv|All files (*.*)|*.*"
            fDlg.FilterIndex = 0

            ' When a path has already been entered, the dialog opens in that path's folder.
            If Len(txtImportPath.CurrentText) > 0 Then
                fDlg.InitialDirectory = cSPI.MELRADEX_GetDirFromPath(txtImportPath.CurrentText, False)
            End If

            fDlg.Multiselect = False
            fDlg.ReadOnlyChecked = True
            fDlg.Title = SPI_Msg(4255)
            fDlg.ValidateNames = True

            ' ShowDialog returns a nullable Boolean. GetValueOrDefault turns a null result into
            ' False, so the text box changes only after an OK click.
            If fDlg.ShowDialog(Me).GetValueOrDefault = True Then
                txtImportPath.CurrentText = fDlg.FileName
            End If
            fDlg = Nothing

        Catch biggy As Exception
            g_WPFThemes.DebugNotify(biggy, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the entered path and runs Import. The form closes with DialogResult True only when
    ''' Import returns True.
    ''' </summary>
    Private Sub Import_Click(sender As Object, e As RoutedEventArgs)
        Const FuncName = "Import_Click"
        Dim TraceId As Integer

        Try
            cSPI.MELRADEXEnter(ModuleName & "." & FuncName)
            Dim ImportPath As String = ""

            ' The path is trimmed, so a value made only of spaces counts as empty in the next
            ' check.
            If Not String.IsNullOrEmpty(txtImportPath.CurrentText) Then
                ImportPath = txtImportPath.CurrentText.Trim
            End If

            If String.IsNullOrEmpty(ImportPath) Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4228), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400) ' 'You must select an import file.'
                Exit Sub
            End If

            ' The existence check comes before Import, so a wrong path gets its own message
            ' instead of an exception from StreamReader.
            If Not File.Exists(ImportPath) Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4229), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400) ' 'Import file not found.'
                Exit Sub
            End If

            ' When Import returns False, for example on a header error or after a cancel, the form
            ' stays open and the user can fix the file and try again.
            If Import(ImportPath) Then
                DialogResult = True
                Close()
            End If

        Catch Biggy As Exception
            g_WPFThemes.DebugNotify(Biggy, Me, "", "")
        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one job group: it checks the job and the template again, resolves the folder, then
    ''' calls UpdateExistingRelation or CloneRelation. Collected errors are shown in a confirm
    ''' dialog, and the user's answer is returned through UserCanceled. The JobName parameter
    ''' receives the schedule name from Import and is passed on to CloneRelation as ScheduleName.
    ''' </summary>
    Private Sub CreateRelation(ByVal RelationName As String, ByVal TemplateName As String, ByVal WantedRootPaths As List(Of WantedRootPath), ByVal SourceRoot As WantedRootPath,
                               ByVal FolderName As String, ByVal JobName As String, ByRef NumAdded As Integer, ByRef NumUpdated As Integer, ByRef UserCanceled As Boolean)
        Const FuncName = "CreateRelation"
        Dim TraceId As Integer
        Dim TemplateRelId As Integer
        Dim FolderId As Integer

        Dim NumErrors As StringBuilder = New StringBuilder(256)

        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & "." & FuncName)

            If cSPI.cMELRADEXLog.LogIsActive Then
                ' Logs the arguments when logging is on. A missing source root is logged as an
                ' empty string.
                cSPI.cMELRADEXLog.InsertMsg(String.Format("RelationName={0}, TemplateName={1}, SourceRoot={2}, FolderName={3}, JobName={4}", RelationName, TemplateName, If(SourceRoot Is Nothing, "", SourceRoot.RootPath), FolderName, JobName), True, True)
            End If
            ' The busy text names the job currently being written.
            BusyMessage = String.Format(SPI_Msg(5141), RelationName)

            ' This context is used only for the lookups here. UpdateExistingRelation and
            ' CloneRelation each open their own context.
            Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                '*******************************************************************************
                '* Search for the new Relation
                '*******************************************************************************
                Dim RelationRow As RelationJob = Nothing
                ' This looks up the job being imported by its own name, not the template. Only
                ' rows in the relations bag (not marked 524288 for the background delete) and not flagged Deleted count.
                Dim TemplateRow As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(Function() (From r In DBContext.RelationJobs.AsNoTracking Where r.RelationName = RelationName AndAlso (r.Flags And 524288) = 0 AndAlso r.Flags <> SureSyncEnums.RelationFlags.Deleted Select r).FirstOrDefault, "RelationJobsRow")

                '*****************************************
                '* TemplateName must exist
                '*
                Dim TemplateId As Integer
                ' No template means an update. The job must exist, and TemplateId is set to 0,
                ' which the branch below reads as "update".
                If Len(TemplateName) = 0 Then
                    If TemplateRow Is Nothing Then
                        NumErrors.Append(String.Format(SPI_Msg(5142), RelationName))
                        GoTo ExitProc
                    End If
                    ' Kept for the update route only. RelationRow then refers to the existing job
                    ' row.
                    TemplateRelId = TemplateRow.RelationId
                    TemplateId = 0
                    RelationRow = TemplateRow
                Else
                    ' A template means a new job. The new name must be free, and the named
                    ' template must exist and pass the same flag filters.
                    If TemplateRow IsNot Nothing Then
                        NumErrors.Append(String.Format(SPI_Msg(5143), RelationName))
                        GoTo ExitProc
                    End If
                    ' The template is looked up by name. Its RelationId becomes TemplateId and
                    ' selects the clone route.
                    RelationRow = EntityHelper.ExecuteLinqQuery(Of RelationJob)(Function() (From r In DBContext.RelationJobs.AsNoTracking Where r.RelationName = TemplateName AndAlso (r.Flags And 524288) = 0 AndAlso r.Flags <> SureSyncEnums.RelationFlags.Deleted Select r).FirstOrDefault, "TemplateRow")
                    If RelationRow Is Nothing Then
                        NumErrors.Append(String.Format(SPI_Msg(5144), RelationName))
                        GoTo ExitProc
                    End If
                    TemplateId = RelationRow.RelationId
                End If

                '********************************************
                '* FolderId of FolderName
                '*
                If Len(FolderName) >= 0 Then
                    FolderId = -1
                    FolderId = EntityHelper.ExecuteLinqQuery(Of Integer)(Function() (From r In DBContext.DesktopFolders.AsNoTracking Where r.FolderName = FolderName Select r.DesktopFolderId).FirstOrDefault, "FolderId")
                End If
                If FolderId < 0 Then FolderId = 0

                ' TemplateId stays 0 only on the no-template route, so this branch is taken
                ' exactly when an existing job is being updated.
                If TemplateId = 0 Then
                    '****************************************
                    '* Name exists, we update
                    '*
                    If UpdateExistingRelation(RelationName, WantedRootPaths, SourceRoot) Then
                        NumUpdated += 1
                    Else
                        NumErrors.Append(String.Format("Error updating Job '{0}'. ", RelationName))
                    End If
                    ' Exit Try leaves the Using block, which disposes the context, and then runs
                    ' Finally. Only the update result is counted.
                    Exit Try
                End If

                '********************************************************************
                '* Clone the RelationJobs of TemplateName
                '*
                If CloneRelation(RelationName, TemplateId, WantedRootPaths, SourceRoot, FolderId, JobName) Then
                    NumAdded += 1
                    Exit Try
                End If
                ' Exceptions thrown by the helpers are not added here, because they catch and
                ' report their own. This message marks only a False result.
                NumErrors.Append(String.Format(SPI_Msg(5145), RelationName))
ExitProc:
            End Using

        Catch Biggy As Exception
            g_WPFThemes.DebugNotify(Biggy, Nothing, "", "")

        Finally
            ' The prompt appears only when errors were collected. A True answer sets UserCanceled,
            ' and Import then stops. With no errors, UserCanceled keeps the value it already had.
            If NumErrors.Length > 0 Then
                If g_WPFThemes.DisplayConfirm(NumErrors.ToString() & vbCrLf & SPI_Msg(5146) & vbCrLf & vbCrLf & SPI_Msg(5147), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                    UserCanceled = True
                Else
                    UserCanceled = False
                End If
            End If

            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new job named ToRelationName as a copy of the job with id TemplateRelId. It adds
    ''' one root path for each wanted record, copies every rule with one rule path for each root,
    ''' and optionally appends the job as the next step of a named schedule. It returns True only
    ''' when all of these steps have been saved.
    ''' </summary>
    Private Function CloneRelation(ByVal ToRelationName As String, ByVal TemplateRelId As Integer, ByVal WantedRootPaths As List(Of WantedRootPath),
                                   ByVal SourceRoot As WantedRootPath, ByVal ToFolderId As Integer, ByVal ScheduleName As String) As Boolean
        Const FuncName = "CloneRelation"

        Dim TraceId As Integer
        Dim FuncResp As Boolean = False

        Dim IdxRootPath As Integer

        Dim ServerId As Integer
        Dim AgentId As Integer
        Dim AgentServer As MELRADEXServerItem
        Dim ToRoot As RootPath
        Dim PathInfo As MELRADEXPathInfo = Nothing
        Dim FtpProfileId As Integer
        Dim NewRootFlags As Integer
        Dim ToRelId As Integer

        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & "." & FuncName)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("ToRelationName={0}, TemplateRelId={1}, NumRootPaths={2:n0}, IdxSourceRoot={3}, ToFolderId={4}, ScheduleName={5}", ToRelationName, TemplateRelId, WantedRootPaths.Count, If(SourceRoot Is Nothing, "", SourceRoot.RootPath), ToFolderId, ScheduleName), True, True)
            End If

            Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                ' Despite the variable name, this loads the template row, found by id. If it is
                ' missing, the function returns False without any message.
                Dim ToRelation As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(Function() (From r In DBContext.RelationJobs Where r.RelationId = TemplateRelId AndAlso r.Flags <> SureSyncEnums.RelationFlags.Deleted).FirstOrDefault, "InRelationsRow")
                If ToRelation Is Nothing Then
                    Exit Function
                End If

                ' The name is checked again against all rows that are not Deleted. Unlike
                ' CreateRelation's check, this one does not filter on flag 524288, so it can
                ' reject names that the earlier check allowed.
                If EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() (From r In DBContext.RelationJobs Where r.RelationName = ToRelationName AndAlso r.Flags <> SureSyncEnums.RelationFlags.Deleted Select r).Any, "NameInUse") Then
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5148), ToRelationName), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Function
                End If

                ' The new job id comes from the ControlNumIncrement counter named "RelationId",
                ' not from the database row.
                ToRelId = CInt(cSyncDBAccess.ControlNumIncrement("RelationId"))
                ' The clone keeps the template's settings. The fields below give it its own id,
                ' name and folder, and reset its run history and statistics to zero or DBDateZero.
                Dim NewRelationJobsRow As RelationJob = ToRelation.Clone
                NewRelationJobsRow.RelationId = ToRelId
                NewRelationJobsRow.RelationName = ToRelationName
                NewRelationJobsRow.DesktopFolderId = ToFolderId
                NewRelationJobsRow.AlterDate = Date.UtcNow
                NewRelationJobsRow.AlterUser = SPIBaseW.UserAndMachineNames
                NewRelationJobsRow.LastBytesPerSecond = 0
                NewRelationJobsRow.LastCompleted = MELRADEXBase.DBDateZero
                NewRelationJobsRow.LastExecuted = MELRADEXBase.DBDateZero
                NewRelationJobsRow.LastFullScanDate = MELRADEXBase.DBDateZero
                NewRelationJobsRow.LastFullScanDuration = 0
                NewRelationJobsRow.LastFullScanFiles = 0
                NewRelationJobsRow.LastDuration = 0
                NewRelationJobsRow.LastBlocksize = 0
                NewRelationJobsRow.LastNumFiles = 0
                NewRelationJobsRow.LastNumScanned = 0
                NewRelationJobsRow.LastScheduleId = 0
                NewRelationJobsRow.NextSecurityId = 1
                NewRelationJobsRow.ScanSecurDate = MELRADEXBase.DBDateZero
                NewRelationJobsRow.SchedulerUsed = ""
                NewRelationJobsRow.UserId = ""
                ' Bit 32 is added to the template's flags. All other template flag bits are
                ' carried over as they are.
                NewRelationJobsRow.Flags = _
                       (ToRelation.Flags Or 32)

                '****************************************
                '* Add new Relation Row
                '*
                DBContext.RelationJobs.Add(NewRelationJobsRow)

                '*******************************************************************************************************************************************************
                '* Add the wanted RootPaths
                '*******************************************************************************************************************************************************
                For IdxRootPath = 0 To WantedRootPaths.Count - 1
                    ' Each wanted record gets a brand-new root path row, filled field by field
                    ' instead of being cloned.
                    ToRoot = New RootPath()

                    '*******************************************************************************************
                    '* Get the agent Id
                    '*
                    AgentId = ServerSet.LocalServer.ServerId
                    If WantedRootPaths(IdxRootPath).Comservice IsNot Nothing Then
                        AgentServer = ServerSet.FindServerByName(WantedRootPaths(IdxRootPath).Comservice.ComServerName)
                        If AgentServer IsNot Nothing Then
                            AgentId = AgentServer.ServerId
                        End If
                    End If

                    ' ParsePath fills PathInfo from the root path text and the agent service. The
                    ' server named in the path can differ from the agent.
                    ServerSet.ParsePath(WantedRootPaths(IdxRootPath).RootPath, PathInfo, WantedRootPaths(IdxRootPath).Comservice, True, True, False, False)

                    '**************************************************
                    '* Lookup ServerId for the root Path server name
                    '*
                    Dim NewRootServer As MELRADEXServerItem = ServerSet.FindServerByName(PathInfo.ServerName(False))
                    ' An unknown path server is created and written through ServerSet right away,
                    ' so that its ServerId can be used in this row.
                    If NewRootServer Is Nothing Then
                        Dim NewRootServerRow As Server = ServerSet.CreateNewServersRow(PathInfo.ServerName(False), SureSyncEnums.ServersFlags.NoFlagsSet)
                        NewRootServer = ServerSet.CreateServerItem(NewRootServerRow, False)
                        ServerSet.UpdateDatabase(Nothing)
                    End If
                    ServerId = NewRootServer.ServerId

                    '*********************************************
                    '* Set the root path FTP profile if given
                    '*
                    FtpProfileId = 0
                    ' An empty profile name, or a name with no match, leaves profile id 0, because
                    ' FirstOrDefault returns 0 for Integer.
                    If Len(WantedRootPaths(IdxRootPath).FTPProfile) > 0 Then
                        FtpProfileId = EntityHelper.ExecuteLinqQuery(Of Integer)(Function() (From r In DBContext.FtpProfiles Where r.ProfileName = WantedRootPaths(IdxRootPath).FTPProfile Select ProfileId = r.FtpProfileID).FirstOrDefault, "NewFTPProfileId")
                    End If

                    ' Bit 2 comes from CreateRoot and bit 512 from ArchivePath. For example,
                    ' CreateRoot True with ArchivePath False gives 2, and adding bit 256 below
                    ' gives 258.
                    NewRootFlags = 0
                    If WantedRootPaths(IdxRootPath).CreateRoot Then
                        NewRootFlags = (NewRootFlags Or 2)
                    Else
                        NewRootFlags = (NewRootFlags And (Not 2))
                    End If
                    If WantedRootPaths(IdxRootPath).ArchivePath Then
                        NewRootFlags = (NewRootFlags Or 512)
                    Else
                        NewRootFlags = (NewRootFlags And (Not 512))
                    End If

                    With ToRoot
                        .AgentId = AgentId
                        .AlertDefnId = Guid.Empty
                        .AlertFilter = 0
                        .AlterDate = Date.UtcNow
                        .AlterUser = SPIBaseW.UserAndMachineNames
                        .AltRootPath = ""
                        .BackupRetention = 0
                        .BackupRootPathId = Guid.Empty
                        .SQLDatabase = ""
                        .SQLInstance = ""
                        .DateChecked = MELRADEXBase.DBDateZero
                        .EnableMonitoring = True
                        .Flags =
                            (NewRootFlags Or 256)
                        .FtpProfileID = FtpProfileId
                        ' The path login and password are stored through
                        ' SPICrypto.Symmetric.TranslateTo with keys 1 and 2. A blank value is
                        ' stored as "" without calling it.
                        If Len(WantedRootPaths(IdxRootPath).PathLoginName) > 0 Then
                            .FtpRegister1 = SPICrypto.Symmetric.TranslateTo(WantedRootPaths(IdxRootPath).PathLoginName, 1)
                        Else
                            .FtpRegister1 = ""
                        End If
                        If Len(WantedRootPaths(IdxRootPath).PathPassword) > 0 Then
                            .FtpRegister2 = SPICrypto.Symmetric.TranslateTo(WantedRootPaths(IdxRootPath).PathPassword, 2)
                        Else
                            .FtpRegister2 = ""
                        End If
                        .IsBackupRoot = False
                        ' Only the record that is the SourceRoot instance is marked as source.
                        ' When no row was marked, no root path of the new job is a source.
                        .IsSource = (WantedRootPaths(IdxRootPath) Is SourceRoot)
                        .LastBackupPurgeDate = MELRADEXBase.DBDateZero
                        .LastVolumeName = ""
                        .LastVolumeSerial = 0
                        .PriorityAdjust = 0
                        .RelationId = ToRelId
                        .RootPathId = Guid.NewGuid
                        ' The new Guid is written back into the wanted record, which is how the
                        ' rule path loop below finds each root path's id.
                        WantedRootPaths(IdxRootPath).RootPathId = .RootPathId
                        .Path = WantedRootPaths(IdxRootPath).RootPath
                        .ServerId = ServerId
                        .StorageType = 0
                        .ZoneAdj = 0

                        ' Security is computed from the relation, server, agent and the final
                        ' Flags, so it must come after Flags has been set.
                        .Security =
                            cSyncCommon.RootPaths_Security_Calc(ToRelId, 0, ServerId, AgentId, .Flags)

                    End With

                    '**********************************************************************
                    '* Add new root path
                    '*
                    DBContext.RootPaths.Add(ToRoot)
                Next

                '******************************************
                '* Update ServerSet
                '*
                ServerSet.UpdateDatabase(Nothing)

                '******************************************
                '* Save the changes
                '*
                cSyncDBAccess.SaveChanges(DBContext)

                '*******************************************************************************
                '* Copy the RelationRules for this Relation
                '*******************************************************************************
                Dim ToRules As List(Of RelationRule) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRule))(Function() (From r In DBContext.RelationRules Where r.RelationId = TemplateRelId AndAlso r.Flags <> SureSyncEnums.RelationFlags.Deleted Order By r.RuleNumber Select r).ToList, "InRules")
                ' A template without rules still gets its schedule step below.
                If ToRules.Count = 0 Then
                    ' With no rules to copy, the function still continues to the schedule step and
                    ' its final save.
                    GoTo AttachSchedule
                End If

                ' Rules are read from the template's id in RuleNumber order. Each copy keeps its
                ' RuleNumber and moves to the new job id.
                For Each RuleItem In ToRules
                    Dim NewRuleItem As RelationRule = RuleItem.Clone
                    NewRuleItem.AlterDate = Date.UtcNow
                    NewRuleItem.AlterUser = SPIBaseW.UserAndMachineNames
                    NewRuleItem.RelationId = ToRelId

                    DBContext.RelationRules.Add(NewRuleItem)

                    '*********************************************************************************
                    '* Add RelationRulePaths for each root path
                    '*
                    For IdxRootPath = 0 To WantedRootPaths.Count - 1
                        Dim RelationRulePath As RelationRulePath = New RelationRulePath()
                        With RelationRulePath
                            ' The rule's Method chooses the action and flags. For example, Method
                            ' 0 gives Action 3 with Flags 0, and Methods 2 or 3 give Action 5 with
                            ' Flags 1, for every root path.
                            Select Case RuleItem.Method
                                Case 0
                                    .Action = 3
                                    .Flags = 0
                                Case 2, 3
                                    .Action = 5
                                    .Flags = 1
                                Case 8
                                    .Action = 8
                                    .Flags = 1
                                Case 7
                                    .Action = 13
                                    .Flags = 1
                                Case 10
                                    .Action = 14
                                    .Flags = 1
                                Case Else
                                    ' For any other Method, the source root gets Action 4 with
                                    ' Flags 0 and every other root gets Action 5 with Flags 1. The
                                    ' same table appears in UpdateRulePaths.
                                    If WantedRootPaths(IdxRootPath) Is SourceRoot Then
                                        .Action = 4
                                        .Flags = 0
                                    Else
                                        .Action = 5
                                        .Flags = 1
                                    End If
                            End Select
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                            .RelationId = ToRelId
                            ' Relies on the Guid stored in the record during the root path loop.
                            ' This is why rules are copied only after all root paths are built.
                            .RootPathId = WantedRootPaths(IdxRootPath).RootPathId
                            .RuleNumber = RuleItem.RuleNumber
                        End With

                        '***********************************************
                        '* Add new RelationRulePath
                        '*
                        DBContext.RelationRulePaths.Add(RelationRulePath)
                    Next
                Next

                '******************************************
                '* Save the changes
                '*
                cSyncDBAccess.SaveChanges(DBContext)

' Reached either by falling through after the rules have been saved, or by the jump for a template
' with no rules.
AttachSchedule:
                '******************************************************************************
                '* Optionally, attach to a schedule
                '*
                If Len(ScheduleName) > 0 Then
                    Dim ToSchedId As Integer = -1
                    Dim JobStep As Short

                    ' An unknown schedule name gives id 0, and the user is warned. The job itself
                    ' is still kept and reported as added.
                    ToSchedId = EntityHelper.ExecuteLinqQuery(Of Integer)(Function() (From r In DBContext.Schedules Where r.ScheduleName = ScheduleName Select r.ScheduleId).FirstOrDefault, "ToSchedId")
                    If ToSchedId <= 0 Then
                        g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5150), ScheduleName) & SPI_Msg(5151), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Else
                        ' The new step is the highest existing JobStep plus one. For example,
                        ' steps 1, 2 and 4 give 5, and a schedule with no steps gives 0 + 1 = 1.
                        JobStep = CType(EntityHelper.ExecuteLinqQuery(Of Integer)(Function() (From r In DBContext.JobDefinitions Where r.ScheduleId = ToSchedId Order By r.JobStep Descending Select MaxStep = r.JobStep).FirstOrDefault, "MaxStep") + 1, Short)
                        Dim JobDefinition As JobDefinition = New JobDefinition()
                        With JobDefinition
                            .ScheduleId = ToSchedId
                            .JobStep = JobStep
                            .RelationId = ToRelId
                            .Flags = 0
                            .AlterDate = Date.UtcNow
                            .AlterUser = SPIBaseW.UserAndMachineNames
                        End With
                        DBContext.JobDefinitions.Add(JobDefinition)
                    End If
                End If

                '******************************************
                '* Save the changes
                '*
                cSyncDBAccess.SaveChanges(DBContext)
            End Using
            ' Set only after the last SaveChanges inside the Using. Any exception leaves False,
            ' which CreateRelation reports as a failed clone.
            FuncResp = True

        Catch DBConErr As DBConcurrencyException
            ' Concurrency conflicts are reported apart from other exceptions. Both leave FuncResp
            ' False.
            SPI_AssertErrAttach(DBConErr, "", "")

        Catch Biggy As Exception
            SPI_AssertNotify(Biggy, SPI_Msg(5152), "")

        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
        Return FuncResp
    End Function


    ''' <summary>
    ''' The grid theme can be applied only after InitializeComponent has created gridColumnNames.
    ''' The Loaded handler applies it again together with the other themes.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        g_WPFThemes.SetRadGridviewTheme(gridColumnNames)

    End Sub

    ''' <summary>
    ''' Setting DialogResult to False closes a window shown with ShowDialog and tells the caller
    ''' that nothing was imported.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Opens help topic "126" for this form.
    ''' </summary>
    Private Sub CmdHelp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("126")
    End Sub

    ''' <summary>
    ''' Setting DataContext to the form lets the XAML bind to BusyMessage, ProgressMessage and
    ''' ImportColumns. The window, grid and panel themes are then applied.
    ''' </summary>
    Private Sub ImportRelationsForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'set a datacontext so bindings work!
        DataContext = Me

        Icon = g_MainIcon
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetRadGridviewTheme(gridColumnNames)
        g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

        ' Moves or resizes the window so that it fits on the current screen. The SizeChanged
        ' handler below does the same after every resize.
        WPFScreen.FitOntoScreen(Me)
    End Sub

    Private Sub ImportRelationsForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

    '************************************************************************************
    '* UpdateExistingRelation
    '*
    Private Function UpdateExistingRelation(ByVal ToRelationName As String, ByVal WantedRootPaths As List(Of WantedRootPath), ByVal SourceRoot As WantedRootPath) As Boolean
        ' Finds the named job without regard to case, then makes its root paths match the wanted
        ' list. Matching paths are updated in place, spare rows are reused for new paths, and rows
        ' left over get bit 2048 set. Rule paths are refreshed afterwards. WantedRootPaths is
        ' changed: matched records are removed from it.
        Const FuncName = "UpdateExistingRelation"
        Dim TraceId As Integer
        Dim FuncResp As Boolean = False
        Dim RelationId As Integer

        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & "." & FuncName)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("ToRelationName={0}, NumRootPaths={1:n0}, SourceRoot={2}", ToRelationName, WantedRootPaths.Count, If(SourceRoot Is Nothing, "", SourceRoot.RootPath)), True, True)
            End If
            ' Both sides are compared with ToUpper, so "Sales" matches a stored "SALES".
            Dim UpperRelationName As String = ToRelationName.ToUpper

            Using DBContext As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                '******************************************************************************************************
                '* Lookup the Relation
                '******************************************************************************************************
                Dim RelationJobsRow As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(Function() (From r In DBContext.RelationJobs Where r.RelationName.ToUpper = UpperRelationName AndAlso (r.Flags And 524288) = 0 AndAlso r.Flags <> SureSyncEnums.RelationFlags.Deleted).FirstOrDefault, "InRelationsRow")
                ' A job removed since CreateRelation's check gets an alert and the result False.
                ' GoTo passes through Finally on its way out.
                If RelationJobsRow Is Nothing Then
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5149), ToRelationName), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    GoTo ExitProc
                End If

                RelationId = RelationJobsRow.RelationId

                '****************************************
                '* Read existing root paths
                '*
                Dim OldRootPaths As List(Of RootPath) = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function() (From r In DBContext.RootPaths Where r.RelationId = RelationId Select r).ToList, "OldRootPaths")

                ' Existing rows with no matching wanted path wait here, first in first out, so
                ' they can be reused before any new row is created.
                Dim RowsAvailable As Queue(Of RootPath) = New Queue(Of RootPath)

                '***********************************************************************************************
                '* For existing rows matching the import data
                '*     Update the values in the row
                '*     Remove the updated import row from the list of wanted root paths
                For Each OldRootPath As RootPath In OldRootPaths
                    ' Paths are matched without regard to case. When several wanted records share
                    ' a path, only the first is used for this row.
                    Dim WantedRoot As WantedRootPath = (From p In WantedRootPaths Where p.RootPath.ToUpper = OldRootPath.Path.ToUpper Select p).FirstOrDefault
                    If WantedRoot Is Nothing Then
                        RowsAvailable.Enqueue(OldRootPath)
                        Continue For
                    End If
                    ' A matched row keeps its other settings (IsNewRoot False). Only the agent,
                    ' flags, profile, credentials, source mark, path, server and security are
                    ' rewritten.
                    UpdateRootPath(OldRootPath, WantedRoot, SourceRoot, DBContext, False)
                    ' Removing the match leaves only unmatched records for the next loop, and also
                    ' stops a second old row with the same path from matching it again.
                    WantedRootPaths.Remove(WantedRoot)
                Next

                '************************************
                '* Update w/ unused root paths
                '*
                Dim RootPathsRow As RootPath
                ' Worked example: old paths A, B, C and wanted B, D. B is updated, A and C are
                ' queued, D reuses A's row and keeps its RootPathId, and C is flagged in the loop
                ' below.
                For Each WantedItem As WantedRootPath In WantedRootPaths
                    If RowsAvailable.Count > 0 Then
                        RootPathsRow = RowsAvailable.Dequeue
                    Else
                        ' A new row gets the job's id and a new Guid here. UpdateRootPath then
                        ' adds it to the context because it is detached.
                        RootPathsRow = New RootPath()
                        RootPathsRow.RelationId = RelationId
                        RootPathsRow.RootPathId = Guid.NewGuid
                    End If
                    ' IsNewRoot True resets the row's remaining fields, including Flags, so a
                    ' reused row does not keep settings from its old path.
                    UpdateRootPath(RootPathsRow, WantedItem, SourceRoot, DBContext, True)
                Next

                '********************************************************
                '* Delete the remaining available rows 
                '*
                Do While (RowsAvailable.Count > 0)
                    ' Every queued row not reused above gets bit 2048 added to its flags and is
                    ' marked Modified, so the next save writes the change.
                    Dim cpRootPathsRow = RowsAvailable.Dequeue
                    With cpRootPathsRow
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg(String.Format("Deleting old root path={0}, RootPathId={1}, AgentId={2}", .Path, .RootPathId, .AgentId), True, True)
                        End If

                        ' Set the deleted flag
                        .Flags =
                            (.Flags Or 2048)
                        DBContext.RootPaths.Attach(cpRootPathsRow)
                        DirectCast(DBContext, System.Data.Entity.DbContext).Entry(Of RootPath)(cpRootPathsRow).State = System.Data.Entity.EntityState.Modified
                    End With
                Loop

                '*****************************************************************
                '* Save the root paths, then update the rule paths for this relation
                '*
                cSyncDBAccess.SaveChanges(DBContext)
                ' The root paths are saved first so that UpdateRulePaths, which queries the
                ' database, sees the new rows, the flag changes and the current IsSource values.
                UpdateRulePaths(RelationId, DBContext)

                '**************************************************************************************
                '* Update the ServerSet
                '*
                ServerSet.UpdateDatabase(Nothing)

                '************************************************************************
                '* Save the changes and start the background deletes
                '*
                cSyncDBAccess.SaveChanges(DBContext)
                ' Started only after the final save, so background processing sees the rows just
                ' flagged.
                cSyncDBAccess.StartBackgroundDeletes()
            End Using
            ' Reached only when every step, including UpdateRulePaths, finished without an
            ' exception.
            FuncResp = True

        Catch DBConErr As DBConcurrencyException
            SPI_AssertErrAttach(DBConErr, "", "")

        Catch Biggy As Exception
            SPI_AssertNotify(Biggy, SPI_Msg(5152), "")

        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
ExitProc:
        Return FuncResp
    End Function

    '************************************************************************************
    '* UpdateRootPath
    '*
    Private Sub UpdateRootPath(ByVal RootPathsRow As RootPath, ByVal NewRootInfo As WantedRootPath, ByVal SourceRoot As WantedRootPath,
                               EntitiesContext As SureSyncEntities, Optional ByVal IsNewRoot As Boolean = False)

        ' Copies one wanted record into a root path row. With IsNewRoot it also resets the row's
        ' remaining fields to their defaults. A detached row is added to the context, while a row
        ' already tracked is saved through change tracking.
        Const FuncName = "UpdateRootPath"
        Dim TraceId As Integer
        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & "." & FuncName)

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("{0} root path={1}, RootPathId={2}", If(IsNewRoot, "Adding", "Updating"), NewRootInfo.RootPath, RootPathsRow.RootPathId), True, True)
            End If

            ' The agent's server id comes from the record's service name. Import only passes
            ' records whose agent was found, and this id becomes AgentId below.
            Dim ServerId As Integer = ServerSet.FindServerByName(NewRootInfo.Comservice.ComServerName).ServerId

            '************************************************************************************
            '* Get the path server from the path
            '*     This may be a different volume even though using the same agent
            '*
            Dim PathInfo As MELRADEXPathInfo = Nothing
            ' The path server is taken from the path text itself. It may be a different server
            ' from the agent, and this one becomes ServerId.
            ServerSet.ParsePath(NewRootInfo.RootPath, PathInfo, NewRootInfo.Comservice, True, True, False, False)

            Dim PathServer As MELRADEXServerItem = ServerSet.FindServerByName(PathInfo.ServerName(False))
            ' An unknown path server is created and written through ServerSet at once, the same
            ' way CloneRelation does it.
            If PathServer Is Nothing Then
                Dim ServerRow As Server = ServerSet.CreateNewServersRow(PathInfo.ServerName(False), SureSyncEnums.ServersFlags.NoFlagsSet)
                PathServer = ServerSet.CreateServerItem(ServerRow, False)
                ServerSet.UpdateDatabase(Nothing)
            End If
            Dim PathServerId As Integer = PathServer.ServerId

            '********************************************
            '* Set or Update the RootPath Row
            '*
            With RootPathsRow
                ' Reset only for new or reused rows. A matched row keeps its alert, backup, SQL
                ' and volume settings, and its other flag bits.
                If IsNewRoot Then
                    .AlertDefnId = Guid.Empty
                    .AlertFilter = 0
                    .AltRootPath = ""
                    .BackupRetention = 0
                    .BackupRootPathId = Guid.Empty
                    .SQLDatabase = ""
                    .SQLInstance = ""
                    .DateChecked = MELRADEXBase.DBDateZero
                    .EnableMonitoring = True
                    .Flags = 0
                    .IsBackupRoot = False
                    .LastBackupPurgeDate = MELRADEXBase.DBDateZero
                    .LastVolumeName = ""
                    .LastVolumeSerial = 0
                    .PriorityAdjust = 0
                    .StorageType = 0
                    .ZoneAdj = 0
                End If

                ' AgentId is the agent's server and ServerId the path's server. The security
                ' calculation below is passed them in that order.
                .AgentId = ServerId
                .AlterDate = Date.UtcNow
                .AlterUser = SPIBaseW.UserAndMachineNames
                ' Bit 256 is always added. Bits 2 and 512 are then set or cleared from the record,
                ' so an existing row's other bits survive.
                .Flags =
                     (.Flags Or 256)

                If NewRootInfo.CreateRoot Then
                    .Flags =
                        (.Flags Or 2)
                Else
                    .Flags =
                        (.Flags And (Not 2))
                End If

                If NewRootInfo.ArchivePath Then
                    .Flags =
                        (.Flags Or 512)
                Else
                    .Flags =
                        (.Flags And (Not 512))
                End If
                ' Cleared first, so an empty or unknown profile name removes any earlier profile
                ' from the row.
                .FtpProfileID = 0
                If Len(NewRootInfo.FTPProfile) > 0 Then
                    .FtpProfileID = EntityHelper.ExecuteLinqQuery(Of Integer)(Function() (From r In EntitiesContext.FtpProfiles Where r.ProfileName = NewRootInfo.FTPProfile Select r.FtpProfileID).FirstOrDefault, "FtpProfileID")
                End If

                If Len(NewRootInfo.PathLoginName) > 0 Then
                    .FtpRegister1 = SPICrypto.Symmetric.TranslateTo(NewRootInfo.PathLoginName, 1)
                Else
                    .FtpRegister1 = ""
                End If
                If Len(NewRootInfo.PathPassword) > 0 Then
                    .FtpRegister2 = SPICrypto.Symmetric.TranslateTo(NewRootInfo.PathPassword, 2)
                Else
                    .FtpRegister2 = ""
                End If
                ' Compared by reference with the group's source record. Passing Nothing as
                ' SourceRoot clears the source mark on every root path.
                .IsSource = (NewRootInfo Is SourceRoot)
                .Path = NewRootInfo.RootPath
                .ServerId = PathServerId
                ' Uses the row's own RelationId. Rows passed in always already carry the job's id,
                ' whether loaded from the database or newly created.
                .Security =
                cSyncCommon.RootPaths_Security_Calc(.RelationId, 0, PathServerId, ServerId, .Flags)

                ' A loaded row is already tracked, so only a new RootPath object is detached here,
                ' and adding it makes the next save insert it.
                If EntitiesContext.Entry(RootPathsRow).State = System.Data.Entity.EntityState.Detached Then
                    EntitiesContext.RootPaths.Add(RootPathsRow)
                End If
            End With

        Catch Biggy As Exception
            ' Errors are reported here and not rethrown, so UpdateExistingRelation goes on with
            ' the other paths and can still return True.
            g_WPFThemes.DebugNotify(Biggy, Me, "", "")

        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub


    '************************************************************************************
    '* UpdateRulePaths
    '*
    Private Sub UpdateRulePaths(ByVal ToRelationId As Integer, ByVal EntitiesContext As SureSyncEntities)
        ' Makes sure every rule of the job has one rule path for each root path that is not marked
        ' Deleted, and sets their actions from the rule's Method. Rule paths are created when
        ' missing and updated when present, and UpdateExistingRelation saves them afterwards.
        Const FuncName = "UpdateRulePaths"
        Dim TraceId As Integer

        Try
            TraceId = cSPI.MELRADEXEnter(ModuleName & "." & FuncName)

            '*****************************************************************
            '* Read the rules, rule paths and root paths for this relation
            '*
            Dim InRules As List(Of RelationRule) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRule))(Function() (From r In EntitiesContext.RelationRules Where r.RelationId = ToRelationId Order By r.RuleNumber Select r).ToList, "InRules")
            Dim InRulePaths As List(Of RelationRulePath) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRulePath))(Function() (From r In EntitiesContext.RelationRulePaths Where r.RelationId = ToRelationId Order By r.RuleNumber Select r).ToList, "InRulePaths")
            ' Root paths with the Deleted flag are left out, so no rule path is created or updated
            ' for them.
            Dim InRootPaths As List(Of RootPath) = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function() (From r In EntitiesContext.RootPaths Where r.RelationId = ToRelationId AndAlso (r.Flags And SureSyncEnums.RootPathFlags.Deleted) = 0 Select r).ToList, "InRulePaths")

            ' Every rule is crossed with every live root path. For example, 3 rules and 2 roots
            ' give 6 lookups, each of which finds or creates one rule path.
            For Each InRule In InRules

                For Each InRootPath In InRootPaths
                    ' Looks the row up by job, root path and rule number. Rows added earlier in
                    ' this same call are not saved yet, but each combination is looked up only
                    ' once.
                    Dim RulePathsRow As RelationRulePath = EntityHelper.ExecuteLinqQuery(Of RelationRulePath)(Function() (From r In EntitiesContext.RelationRulePaths Where r.RelationId = InRule.RelationId AndAlso r.RootPathId = InRootPath.RootPathId AndAlso r.RuleNumber = InRule.RuleNumber Select r).FirstOrDefault, "RulePathsRow")
                    ' A missing combination, such as a rule meeting a newly added root path, gets
                    ' a new row with the job, root and rule keys set.
                    If RulePathsRow Is Nothing Then
                        RulePathsRow = New RelationRulePath
                        RulePathsRow.RelationId = ToRelationId
                        RulePathsRow.RootPathId = InRootPath.RootPathId
                        RulePathsRow.RuleNumber = InRule.RuleNumber

                        '***********************************************
                        '* Add new RulePathsRow
                        '*
                        EntitiesContext.RelationRulePaths.Add(RulePathsRow)
                    End If

                    '**********************************************************************************************************
                    '* set up the basics
                    '*
                    With RulePathsRow
                        ' Same Method-to-action table as in CloneRelation. Here the source choice
                        ' comes from the saved IsSource value, not from the wanted record.
                        Select Case InRule.Method
                            Case 0
                                .Action = 3
                                .Flags = 0
                            Case 2, 3
                                .Action = 5
                                .Flags = 1
                            Case 8
                                .Action = 8
                                .Flags = 1
                            Case 7
                                .Action = 13
                                .Flags = 1
                            Case 10
                                .Action = 14
                                .Flags = 1
                            Case Else
                                ' The default case depends on the source mark: Action 4 with Flags
                                ' 0 for the source root, Action 5 with Flags 1 for every other
                                ' root.
                                If InRootPath.IsSource Then
                                    .Action = 4
                                    .Flags = 0
                                Else
                                    .Action = 5
                                    .Flags = 1
                                End If
                        End Select
                        .AlterDate = Date.UtcNow
                        .AlterUser = SPIBaseW.UserAndMachineNames
                    End With
                Next
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            ' After the error is attached, the exception is thrown again, so
            ' UpdateExistingRelation's catch reports it and returns False instead of saving
            ' half-updated rule paths.
            Throw

        Finally
            cSPI.MELRADEXExit(TraceId)
        End Try
    End Sub


End Class
End Namespace
