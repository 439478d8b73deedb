' Implements a WPF dialog that reads a tab-separated text file of client names and root paths and
' turns each accepted row into a RootPath record for the job passed to the constructor. The user
' types a file path or picks one with Browse_Click, Import_Click checks that the path is present
' and exists, and Import reads the header row to find the columns. Import then checks each data
' row against ServerSet and the database, and collects the new rows in ImportedRoots. Row problems
' and a final count are gathered into one alert that is shown when Import ends. On success the
' dialog closes with DialogResult True so the caller can read ImportedRoots.
Imports Telerik.Windows.Controls

Imports System.ComponentModel
Imports System.Data
Imports System.Windows

Imports SyncSQLDBLib

Namespace SyncDesktop
Public Class ImportSyncEndpointClientRoots
  Inherits Window
  Implements INotifyPropertyChanged

#Region "Constants"

  ''' <summary>
  ''' Joined with each method's SUB_NAME to form the name passed to cSPI.MELRADEXEnter.
  ''' </summary>
  Private Const ModuleName As String = "ImportSyncEndpointClientRoots"

#End Region

#Region "Variables"

  Private m_BusyMessage As String = "Loading ..."
  Private m_ProgressMessage As String = ""
  ''' <summary>
  ''' Set once by the constructor; it is used both in the query that finds clients already in the
  ''' job and as RelationId on every new row.
  ''' </summary>
  Private m_JobId As Integer = 0
  ''' <summary>
  ''' This list is cleared at the start of each import, so rows from an earlier failed run are not kept.
  ''' </summary>
  Private m_ImportedRoots As List(Of SyncSQLDBLib.RootPath) = New List(Of SyncSQLDBLib.RootPath)

  ''' <summary>
  ''' Left empty until the ImportColumns getter first runs and fills it.
  ''' </summary>
  Dim _ImportColumns As New List(Of ImportColumn)

#End Region

#Region "Constructor"

  ''' <summary>
  ''' JobId selects the job that imported roots are attached to.
  ''' </summary>
  Public Sub New(ByVal JobId As Integer)

    InitializeComponent()

    'Set App theme.
    g_WPFThemes.SetRadGridviewTheme(gridColumnNames)
    ' Makes the XAML bindings resolve against this window's own properties, such as BusyMessage,
    ' ProgressMessage and ImportColumns.
    Me.DataContext = Me

    m_JobId = JobId

  End Sub	 'New

#End Region

#Region "Properties"

  Public ReadOnly Property ImportedRoots As List(Of SyncSQLDBLib.RootPath)
    Get
      Return m_ImportedRoots
    End Get
  End Property

  ''' <summary>
  ''' Built lazily: the first read fills nine column-name and description pairs from message
  ''' strings, and later reads return the same list.
  ''' </summary>
  Public ReadOnly Property ImportColumns As List(Of ImportColumn)
    Get
      If _ImportColumns.Count = 0 Then
        With _ImportColumns
          .Add(New ImportColumn(SPI_Msg(6602), SPI_Msg(6603) & SPI_Msg(6604) & " "))
          .Add(New ImportColumn(SPI_Msg(4260), SPI_Msg(5120) & SPI_Msg(4642)))
          .Add(New ImportColumn(SPI_Msg(6605), SPI_Msg(6606) & SPI_Msg(4655) & SPI_Msg(6607) & " "))
          .Add(New ImportColumn(SPI_Msg(6608), SPI_Msg(6609) & SPI_Msg(4655) & SPI_Msg(6607) & " "))
          .Add(New ImportColumn(SPI_Msg(4271), SPI_Msg(6610) & SPI_Msg(4655) & SPI_Msg(6611) & " "))
          .Add(New ImportColumn(SPI_Msg(6612), SPI_Msg(6613) & SPI_Msg(4655) & SPI_Msg(6607) & " "))
          .Add(New ImportColumn(SPI_Msg(6614), SPI_Msg(6615) & SPI_Msg(4655) & SPI_Msg(6607) & " "))
          .Add(New ImportColumn(SPI_Msg(6616), SPI_Msg(6617) & SPI_Msg(4655) & SPI_Msg(6611) & " "))
          .Add(New ImportColumn(SPI_Msg(6618), SPI_Msg(6619) & SPI_Msg(4655) & SPI_Msg(6611) & " "))
        End With
        ' Raised only on the first fill, so bindings that read the property before it was filled
        ' refresh once.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ImportColumns"))
      End If
      Return _ImportColumns
    End Get
  End Property

#End Region

#Region "Methods"

  Private Sub Import_Click(ByVal sender As Object,
                           ByVal e As System.Windows.RoutedEventArgs)

    Const SUB_NAME As String = "Import_Click"

    Dim sp As Integer = 0

    Try
      sp = cSPI.MELRADEXEnter(ModuleName & "." & SUB_NAME,
                LandaRia.MELRADEXBase.EnterExitTraceLevels.etl1MethodsExternal)

      ' A null or empty CurrentText leaves the path empty, which the next check reports as a
      ' missing path.
      Dim sImportPath As String = ""
      If Not String.IsNullOrEmpty(txtImportPath.CurrentText) Then
        sImportPath = txtImportPath.CurrentText.Trim
      End If

      If String.IsNullOrEmpty(sImportPath) Then
        g_WPFThemes.DisplayAlert(SPI_Msg(4228),
                                 Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Exit Sub
      End If
      If Not IO.File.Exists(sImportPath) Then
        g_WPFThemes.DisplayAlert(SPI_Msg(4229),
                                 Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Exit Sub
      End If

      ' The dialog closes only when Import returns True, which happens only when every line up to
      ' the end of the file was read without an abort or an exception; otherwise the window stays
      ' open after the alert.
      If Import(sImportPath) Then
        Me.DialogResult = True
        Me.Close()
      End If

    Catch ex As Exception
      ' Any unexpected error is passed to DebugNotify rather than escaping the click handler.
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
    Finally
      ' Runs on every exit path, including the early Exit Sub returns, so each Enter call is
      ' paired with an Exit call.
      cSPI.MELRADEXExit(sp)
    End Try

  End Sub	 'Import_Click

  Private Function Import(ByVal ImportPath As String) As Boolean

    Const SUB_NAME As String = "Import"

    Dim sp As Integer = 0
    Dim sr As IO.StreamReader = Nothing
    Dim sLine As String
    Dim sColumnNames As String()
    Dim sb As New System.Text.StringBuilder(256)
    Dim row As SyncSQLDBLib.RootPath
    ' One-based number of the physical line last read, including blank lines, so messages point at
    ' the line as it appears in the file.
    Dim lineIdx As Integer = 1
    ' Each of these holds a zero-based field index in the header, or -1 when that column is not
    ' present.
    Dim columnNum As Integer = -1
    Dim pathNum As Integer = -1
    Dim enabledNum As Integer = -1
    Dim clientEnableNum As Integer = -1
    Dim createRootNum As Integer = -1
    Dim allowSecurityNum As Integer = -1
    Dim verifyVolumeNum As Integer = -1
    Dim copyCreatedNum As Integer = -1
    Dim ignoreCaseNum As Integer = -1
    ' Counts rows whose client was found and not already in the job; successfullyClientAddCounter
    ' counts rows that then produced a RootPath.
    Dim attemptedClientImportCounter As Integer = 0
    Dim successfullyClientAddCounter As Integer = 0

    ' These option values are declared once for the whole file and change only when a row supplies
    ' a recognized value, so a value set by one row stays in effect for later rows that leave that
    ' column empty.
    Dim RootIsEnabled As Boolean = True
    Dim IsClientEnabled As Boolean = True
    Dim AllowSecurity As Boolean = True
    Dim CreateRoot As Boolean = False
    Dim VerifyVolume As Boolean = True
    Dim CopyCreated As Boolean = False
    Dim CaseInSensitive As Boolean = False
    Dim bRet As Boolean = False

    Try
      sp = cSPI.MELRADEXEnter(ModuleName & "." & SUB_NAME,
                LandaRia.MELRADEXBase.EnterExitTraceLevels.etl1MethodsExternal)

      'Set our busy icon to true.
      Me.BusyMessage = SPI_Msg(5136)
      ' Turned back off in Finally, so the indicator clears even after an early exit or an
      ' exception.
      Me.BusyIndicator.IsBusy = True

      m_ImportedRoots.Clear()

      ' Opened with the default StreamReader encoding detection and closed in Finally.
      sr = New IO.StreamReader(ImportPath)

      'Get the first line.  If it is blank, then exit.
      If sr.EndOfStream Then
        ' An empty file adds a message and leaves bRet False.
        sb.Append(SPI_Msg(4230))
        GoTo Exit_Import
      End If

      sLine = sr.ReadLine
      lineIdx = 1
      ' Skips leading lines that hold only spaces or tabs; the first line with any other text is
      ' taken as the header.
      Do Until Len(sLine.Replace(vbTab, "").Trim) <> 0
        If sr.EndOfStream Then
          sb.Append(SPI_Msg(4230))
          GoTo Exit_Import
        End If
        sLine = sr.ReadLine
        lineIdx += 1
      Loop

      'See if we can find the column names
      sColumnNames = sLine.Split(vbTab)
      Dim columnCount As Integer = sColumnNames.Length
      ' Header names are compared trimmed and lower-cased, so "Root Path" and " root path " both
      ' match. If a name appears twice, the later index wins. Empty header cells are ignored.
      For i = 0 To sColumnNames.Length - 1
        Dim s As String = sColumnNames(i).Trim.ToLower

        'Check for surrounding quotes.
        If s.StartsWith("""") AndAlso s.EndsWith("""") Then
          ' Trim removes every leading and trailing quote, not only one pair, so a header of
          ' ""client"" also becomes client.
          s = s.Trim(""""c)
        End If

        'Check for surrounding single quotes.
        If s.StartsWith("'") AndAlso s.EndsWith("'") Then
          s = s.Trim("'"c)
        End If

        Select Case s
          Case ""

          Case "client name",
             "client"                     'Client name
            columnNum = i
          Case "root path"                'Root path
            pathNum = i
          Case "root enabled"             'Enabled 
            enabledNum = i
          Case "client enabled"           'client enabled
            clientEnableNum = i
          Case "create root"              'Create root
            createRootNum = i
          Case "allow security"           'Allow security
            allowSecurityNum = i
          Case "verify volume"            'Verify volume
            verifyVolumeNum = i
          Case "copy created"
            copyCreatedNum = i
          Case "ignore case"
            ignoreCaseNum = i
          Case Else
            ' An unrecognized header is reported with its original text, and any such message
            ' stops the import before data rows are read.
            sb.Append(String.Format(SPI_Msg(4231), sColumnNames(i)))
        End Select
      Next
    
      'If we didn't find columns, add to either the msg.
      If columnNum = -1 Then
        ' Client name and root path are the only required columns; the other columns fall back to
        ' the option defaults.
        sb.Append(String.Format(SPI_Msg(4258), SPI_Msg(6620))) 'Client name
      End If
      If pathNum = -1 Then
        sb.Append(String.Format(SPI_Msg(4258), SPI_Msg(4260))) 'Root path
      End If

      ' At this point sb holds only header errors, so any content means the file's layout was
      ' rejected.
      If sb.Length > 0 Then
        sb.Append(vbCrLf)
        sb.Append(SPI_Msg(4235))
        GoTo Exit_Import
      End If

      Dim svrItm As QuaroTo.MELRADEXServerItem = Nothing
      'Get all other lines
      While Not sr.EndOfStream
        ' Stops reading once more than 1000 characters of messages have built up, so a badly
        ' formed file does not produce an endless alert.
        If sb.Length > 1000 Then
          sb.Append(SPI_Msg(4251) & SPI_Msg(3784))
          GoTo Exit_Import
        End If
        sLine = sr.ReadLine
        lineIdx += 1
        'Is the line blank?
        If Len(sLine.Trim) = 0 Then GoTo Next_Line 'Yes, just get the next line.
        ' Split reuses sColumnNames, which now holds the fields of the current data row rather
        ' than the header names.
        sColumnNames = sLine.Split(vbTab)

        'See if there are the right number of fields.
        If sColumnNames.Length < columnCount Then
          'There aren't.  Add more.
          ReDim Preserve sColumnNames(columnCount - 1)
        End If

        'Trim the fields
        For idx As Integer = 0 To UBound(sColumnNames)
          ' Slots added by ReDim Preserve are Nothing; for example, a header with 3 columns and a
          ' row "srv1<tab>C:\data" gives 2 fields, padded to 3, and the third becomes "".
          If sColumnNames(idx) Is Nothing Then
            sColumnNames(idx) = ""
          Else
            sColumnNames(idx) = sColumnNames(idx).Trim

            'Check for surrounding quotes.
            If sColumnNames(idx).StartsWith("""") AndAlso sColumnNames(idx).EndsWith("""") Then
              sColumnNames(idx) = sColumnNames(idx).Trim(""""c)
            End If

            'Check for surrounding single quotes.
            If sColumnNames(idx).StartsWith("'") AndAlso sColumnNames(idx).EndsWith("'") Then
              sColumnNames(idx) = sColumnNames(idx).Trim("'"c)
            End If

          End If
        Next

        ' A row with both required fields empty, such as a row of only separators, is skipped
        ' silently. Both indexes are valid because the header check above rejected files without
        ' them.
        If Len(sColumnNames(columnNum)) = 0 AndAlso Len(sColumnNames(pathNum)) = 0 Then
          GoTo Next_Line
        End If

        Dim sClientName As String = sColumnNames(columnNum)
        ' A row missing only one of the two required fields is reported and not imported.
        If Len(sColumnNames(columnNum)) = 0 Then
          sb.Append(String.Format(SPI_Msg(4236), lineIdx, SPI_Msg(6620)) & SPI_Msg(4238) & vbCrLf)
        ElseIf Len(sColumnNames(pathNum)) = 0 Then
          sb.Append(String.Format(SPI_Msg(4236), lineIdx, SPI_Msg(4260)) & SPI_Msg(4238) & vbCrLf)
        Else

          'Check to see if the client is already in the DB.
          svrItm = Nothing
          ' The client must already exist in ServerSet; a name that is not found is reported and
          ' the row is skipped without counting as attempted.
          svrItm = ServerSet.FindServerByName(sClientName)
          If svrItm Is Nothing Then
            sb.Append(String.Format(SPI_Msg(6622), lineIdx, sClientName, If(enabledNum >= 0, sColumnNames(enabledNum), "")) & SPI_Msg(4238) & vbCrLf)
            GoTo Next_Line
          Else
            ' A fresh read-committed context is opened for each row and disposed right after the
            ' check.
            Using dbTasksCtx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
              'Yes - see if it has jobs associated with it.
              If WelreRix.EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() (From r In dbTasksCtx.RootPaths.AsNoTracking() Where r.RelationId = m_JobId AndAlso (r.Flags And 524288) = 0 AndAlso (r.Flags And 268435456) <> 0 AndAlso (r.AgentId = svrItm.ServerId OrElse r.ServerId = svrItm.ServerId) Select (True)).FirstOrDefault, "RelationJobsRow") Then
                sb.Append(String.Format(SPI_Msg(6621), lineIdx, sClientName) & SPI_Msg(4238) & vbCrLf)
                GoTo Next_Line
              End If
            End Using

            attemptedClientImportCounter += 1
          End If

          ' Called on the UI thread, so the setter updates the value directly rather than posting
          ' it through the dispatcher.
          ProgressMessage = String.Format(SPI_Msg(6623), lineIdx, sClientName)

          'Check the value for enable.
          If enabledNum >= 0 AndAlso Len(sColumnNames(enabledNum)) > 0 Then
            Select Case sColumnNames(enabledNum).ToLower
              Case "y", "yes", "t", "true"
                RootIsEnabled = True
              Case "n", "no", "f", "false"
                RootIsEnabled = False
              Case Else
                sb.Append(String.Format(SPI_Msg(4242), lineIdx, SPI_Msg(6624), sColumnNames(enabledNum)) & SPI_Msg(4244) & vbCrLf)
            End Select
          End If

          'Check the value for client enabled.
          If clientEnableNum >= 0 AndAlso Len(sColumnNames(clientEnableNum)) > 0 Then
            Select Case sColumnNames(clientEnableNum).ToLower
              Case "y", "yes", "t", "true"
                IsClientEnabled = True
              Case "n", "no", "f", "false"
                IsClientEnabled = False
              Case Else
                sb.Append(String.Format(SPI_Msg(4242), lineIdx, SPI_Msg(6625), sColumnNames(clientEnableNum)) & SPI_Msg(4244) & vbCrLf)
            End Select
          End If

          'Check the value for create root.
          If createRootNum >= 0 AndAlso Len(sColumnNames(createRootNum)) > 0 Then
            Select Case sColumnNames(createRootNum).ToLower
              Case "y", "yes", "t", "true"
                CreateRoot = True
              Case "n", "no", "f", "false"
                CreateRoot = False
              Case Else
                sb.Append(String.Format(SPI_Msg(4242), lineIdx, SPI_Msg(4271), sColumnNames(createRootNum)) & SPI_Msg(4244) & vbCrLf)
            End Select
          End If

          'Check the value for copy created.
          If copyCreatedNum >= 0 AndAlso Len(sColumnNames(copyCreatedNum)) > 0 Then
            Select Case sColumnNames(copyCreatedNum).ToLower
              Case "y", "yes", "t", "true"
                CopyCreated = True
              Case "n", "no", "f", "false"
                CopyCreated = False
              Case Else
                sb.Append(String.Format(SPI_Msg(4242), lineIdx, SPI_Msg(6616), sColumnNames(copyCreatedNum)) & SPI_Msg(4244) & vbCrLf)
            End Select
          End If

          'Check the value for ignore case.
          If ignoreCaseNum >= 0 AndAlso Len(sColumnNames(ignoreCaseNum)) > 0 Then
            Select Case sColumnNames(ignoreCaseNum).ToLower
              Case "y", "yes", "t", "true"
                CaseInSensitive = True
              Case "n", "no", "f", "false"
                CaseInSensitive = False
              Case Else
                sb.Append(String.Format(SPI_Msg(4242), lineIdx, SPI_Msg(6618), sColumnNames(ignoreCaseNum)) & SPI_Msg(4244) & vbCrLf)
            End Select
          End If

          'Check the value for verify volumes.
          If verifyVolumeNum >= 0 AndAlso Len(sColumnNames(verifyVolumeNum)) > 0 Then
            Select Case sColumnNames(verifyVolumeNum).ToLower
              Case "y", "yes", "t", "true"
                VerifyVolume = True
              Case "n", "no", "f", "false"
                VerifyVolume = False
              Case Else
                sb.Append(String.Format(SPI_Msg(4242), lineIdx, SPI_Msg(6614), sColumnNames(verifyVolumeNum)) & SPI_Msg(4244) & vbCrLf)
            End Select
          End If

          'Check the value for allow security changes.
          If allowSecurityNum >= 0 AndAlso Len(sColumnNames(allowSecurityNum)) > 0 Then
            Select Case sColumnNames(allowSecurityNum).ToLower
              Case "y", "yes", "t", "true"
                AllowSecurity = True
              Case "n", "no", "f", "false"
                AllowSecurity = False
              Case Else
                sb.Append(String.Format(SPI_Msg(4242), lineIdx, SPI_Msg(6612), sColumnNames(allowSecurityNum)) & SPI_Msg(4244) & vbCrLf)
            End Select
          End If

          'Create the row.
          row = New RootPath()
          With row
            .AgentId = svrItm.ServerId
            .AlertDefnId = Guid.Empty
            .AlertFilter = 0
            .AlterDate = Date.UtcNow
            .AlterUser = SPIStdBaseWLib.SPIBaseW.UserAndMachineNames
            .AltRootPath = ""
            .BackupRetention = 0L
            .BackupRootPathId = Guid.Empty
            .SQLDatabase = ""
            .SQLInstance = ""
            .DateChecked = LandaRia.MELRADEXBase.DBDateZero
            .EnableMonitoring = True
            ' Every row starts from this base value, and each option ORs in one bit; for example,
            ' with CreateRoot true the value becomes 268435744 Or 2 = 268435746.
            .Flags = 268435744
            ' These bits are inverted for the enabled and verify-volume options: a bit is set when
            ' the option is False, while the other options set their bit when True.
            If Not RootIsEnabled Then .Flags = .Flags Or 131072
            If CreateRoot Then .Flags = .Flags Or 2
            If CaseInSensitive Then .Flags = .Flags Or 8
            If CopyCreated Then .Flags = .Flags Or 128
            If Not VerifyVolume Then .Flags = .Flags Or 64
            If AllowSecurity Then .Flags = .Flags Or 16
            .FtpProfileID = 0
            .FtpRegister1 = ""
            .FtpRegister2 = ""
            .IsBackupRoot = False
            .IsSource = False
            .LastBackupPurgeDate = LandaRia.MELRADEXBase.DBDateZero
            .LastVolumeName = ""
            .LastVolumeSerial = 0
            .PriorityAdjust = 0
            .RelationId = m_JobId
            ' A new Guid is generated for each row, so importing the same file twice gives rows
            ' with different ids.
            .RootPathId = Guid.NewGuid
            ' The path is taken as written after trimming and removing quotes; it is not checked
            ' against the file system here.
            .Path = sColumnNames(pathNum)
            .Security = 0L
            .ServerId = svrItm.ServerId
            .StorageType = 0
            .ZoneAdj = 0
          End With
          ' The client-enabled value is stored on the server item from ServerSet, not on the row;
          ' when one client appears on several lines, the last of them decides.
          svrItm.IsSyncEndpointClientEnabled = IsClientEnabled

          successfullyClientAddCounter += 1

          'Adds row to the importedRoots list.
          m_ImportedRoots.Add(row)

        End If

Next_Line:
      End While

      ' Reached only after the While loop ends normally; the GoTo Exit_Import jumps and exceptions
      ' leave bRet False.
      bRet = True

    Catch ex As Exception
      ' The message includes lineIdx, so it names the line that was being processed when the error
      ' occurred.
      sb.Append(String.Format(SPI_Msg(4252), lineIdx) & LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex) & vbCrLf & SPI_Msg(4253))
    Finally
      If sr IsNot Nothing Then
        sr.Close()
        sr.Dispose()
        sr = Nothing
      End If
      ' Appended on every exit, early aborts included, so the alert below always appears and
      ' always ends with the success and attempt counts.
      sb.Append(String.Format(SPI_Msg(6626), successfullyClientAddCounter, attemptedClientImportCounter))

      If sb.Length > 0 Then
        g_WPFThemes.DisplayAlert(sb.ToString, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
      End If

      Me.BusyIndicator.IsBusy = False
      cSPI.MELRADEXExit(sp)
    End Try

Exit_Import:
    ' The Exit_Import jumps leave the Try block, so Finally has already shown the alert and reset
    ' the busy indicator before this return.
    Return bRet

  End Function		'Import

  ''' <summary>
  ''' Setting DialogResult also closes a window shown with ShowDialog, and the caller receives
  ''' False.
  ''' </summary>
  Private Sub Cancel_Click(ByVal sender As Object,
                           ByVal e As System.Windows.RoutedEventArgs)

    'Just close.
    Me.DialogResult = False

  End Sub	 'Cancel_Click

  Private Sub CmdHelp_Executed(ByVal sender As Object,
                               ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

    'Show the help topic for SureSync.
    cSyncCommon.DisplayHelpTopic("126")

  End Sub	 'cmdHelp_Executed

#End Region

#Region "WPF Properties"


  Public Property BusyMessage() As String
    Get
      Return m_BusyMessage
    End Get
    Set(ByVal value As String)

      'Use this in case you are called from another thread
      If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
        SetBusyMessage(value)
      Else
        Me.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                             Sub() SetBusyMessage(value))
      End If

    End Set
  End Property	 'BusyMessage

  Public Property ProgressMessage() As String
    Get
      Return m_ProgressMessage
    End Get
    Set(ByVal value As String)

      'Use this in case you are called from another thread
      If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
        SetProgressMessage(value)
      Else
        Me.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal,
                                  Sub() SetProgressMessage(value))
      End If

    End Set
  End Property	'ProgressMessage

  Private Sub SetProgressMessage(ByVal msg As String)

    ' Len returns 0 for Nothing, so a null message is stored as an empty string and bindings never
    ' see Nothing.
    If Len(msg) = 0 Then
      m_ProgressMessage = ""
    Else
      m_ProgressMessage = msg
    End If

    RaiseEvent PropertyChanged(Me,
                               New PropertyChangedEventArgs("ProgressMessage"))


  End Sub	'SetProgressMessage

  Private Sub SetBusyMessage(ByVal msg As String)

    m_BusyMessage = msg
    RaiseEvent PropertyChanged(Me,
                               New PropertyChangedEventArgs("BusyMessage"))

  End Sub	 'SetBusyMessage

  Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "WPF Methods"

  Private Sub Browse_Click(ByVal sender As Object,
                           ByVal e As System.Windows.RoutedEventArgs)

    Const SUB_NAME As String = "cmdBrowse_Click"

    Dim sp As Integer = 0

    Try
      sp = cSPI.MELRADEXEnter(ModuleName & "." & SUB_NAME,
                LandaRia.MELRADEXBase.EnterExitTraceLevels.etl1MethodsExternal)

      'Get the import path
      Dim [OF] As New Microsoft.Win32.OpenFileDialog

      [OF].CheckFileExists = True
      [OF].CheckPathExists = True
      [OF].DefaultExt = ".txt"
      [OF].Filter = "Text Files (*.txt;*.csv)|*.txt;*.csv|All files (*.*)|*.*"
      [OF].FilterIndex = 0
      ' The folder of the current path text is used as the starting folder; with no text, the
      ' dialog picks its own start folder.
      If Len(txtImportPath.CurrentText) > 0 Then
        [OF].InitialDirectory = cSPI.MELRADEX_GetDirFromPath(txtImportPath.CurrentText, False)
      End If
      [OF].Multiselect = False
      [OF].ReadOnlyChecked = True
      [OF].Title = SPI_Msg(4255)
      [OF].ValidateNames = True
      ' GetValueOrDefault treats a closed dialog with no choice as False, so the path text is only
      ' replaced when a file is chosen.
      If [OF].ShowDialog(Me).GetValueOrDefault Then
        txtImportPath.CurrentText = [OF].FileName
      End If

      [OF] = Nothing
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
    Finally
      cSPI.MELRADEXExit(sp)
    End Try

  End Sub	 'cmdBrowse_Click

  Private Sub ImportSyncEndpointClientRoots_Loaded(ByVal sender As Object,
                                                   ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    ' Themes are applied on Loaded, after the XAML tree is built, so panelPage exists when it is
    ' themed.
    g_WPFThemes.SetWindowToTheme(Me)
    g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

  End Sub	 'ImportSyncEndpointClientRoots_Loaded


  Private Sub ImportSyncEndpointClientRoots_SizeChanged(ByVal sender As Object,
                                                        ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

    ' Each resize is passed to GalbeTec.WPFScreen.FitOntoScreen together with the size event data.
    GalbeTec.WPFScreen.FitOntoScreen(Me, e)

  End Sub	'ImportSyncEndpointClientRoots_SizeChanged

#End Region

#Region "Classes"

  ''' <summary>
  ''' Holds one line of help text shown in the column grid: the header name to use in the file and
  ''' what the column means.
  ''' </summary>
  Public Class ImportColumn

    Public Property ColumnNames As String
    Public Property ColumnDescription As String

    Public Sub New(ByVal Names As String, ByVal Description As String)
      ColumnNames = Names
      ColumnDescription = Description
    End Sub

  End Class	'ImportColumn

#End Region

End Class	'ImportSyncEndpointClientRoots
End Namespace	'SyncDesktop
