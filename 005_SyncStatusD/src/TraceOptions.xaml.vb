' Lets the user start or stop tracing for the current job. Each button handler builds a
' Command_ChangeJobLogDetailLevel CommandRequest from global job state and the window's controls,
' sends it through StatusServer.StatusSendCommandAsync, and reports the result in an alert. While
' a request is in flight the window is disabled, and the Closing handler cancels any close
' attempted in that state, so each handler re-enables the window before calling Close. The other
' handlers apply the theme and icon and pass resizes to WPFScreen.FitOntoScreen.
Imports System.ComponentModel
Imports System.Windows
Imports SPICommonSource.cSPI
Imports MELRADEXEnums = ElvaVo.MELRADEXEnums
Imports ElvaVo.MELRADEXEnums
Imports LandaRia
Imports System.Windows.Controls
Imports GalbeTec
Imports System.Windows.Input
Imports Telerik
Imports ZendaTec

Public Class TraceOptions
    Const ModuleName As String = "TraceOptions"

#Region " Window Closing"
    ''' <summary>
    ''' Cancels closing whenever the window is disabled, which holds the window open while a button
    ''' handler awaits the server; exceptions go to DebugNotify, and the trace exit always runs in
    ''' Finally.
    ''' </summary>
    Private Sub TraceOptions_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Const MethodName As String = ModuleName & ".TraceOptions_Closing"
        Dim ExitTraceLevel As Integer
        Try
            ExitTraceLevel = MELRADEXEnter(MethodName) 'register this method for profiling

            If Not Me.IsEnabled Then
                e.Cancel = True
            End If
            Exit Sub
        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me)
        Finally
            MELRADEXExit(ExitTraceLevel)
        End Try
    End Sub

    Private Sub TraceOptions_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        Const MethodName As String = ModuleName & ".TraceOptions_Initialized"
        Dim ExitTraceLevel As Integer
        Try
            ExitTraceLevel = MELRADEXEnter(MethodName)
            Globals.g_WPFThemes.SetWindowToTheme(Me)
            ' If g_frmStatus is Nothing, the resulting exception is reported through
            ' SPI_AssertNotify and the window keeps its default icon.
            Me.Icon = Globals.g_frmStatus.Icon 'Set icon to the same icon as Status
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            MELRADEXExit(ExitTraceLevel)
        End Try
    End Sub

    Private Sub TraceOptions_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Const MethodName As String = ModuleName & ".TraceOptions_Loaded"
        Dim ExitTraceLevel As Integer
        Try
            ExitTraceLevel = MELRADEXEnter(MethodName)
            Globals.g_WPFThemes.SetWindowToTheme(Me)
            ' The window theme is applied again here, and panelOptions is themed as well.
            Globals.g_WPFThemes.SetPanelToTheme(panelOptions, Nothing, Nothing, Nothing, True, True, False)
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            MELRADEXExit(ExitTraceLevel)
        End Try
    End Sub

    Private Sub TraceOptions_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

#End Region

    ''' <summary>
    ''' Builds a start request whose LogDetailLevel is the bitwise OR of every checked box and every
    ''' letter typed in txtTraceOptions, then sends it and closes the window.
    ''' </summary>
    Private Async Sub btnStartTrace_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStartTrace.Click
        Dim ExitTraceLevel As Integer
        Const MethodName As String = ModuleName & ".btnStartTrace_Click"
        Try
            ExitTraceLevel = MELRADEXEnter(MethodName)
            ' Disabling the window blocks a second click and, through the Closing handler, any
            ' close until Finally re-enables it.
            Me.IsEnabled = False
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim req As New CommandRequest
            With req
                .CommandText = ""
                .CommandType = CommandRequest.CommandTypes.Command_ChangeJobLogDetailLevel
                .DBGuid = g_DBGuid
                .JobId = g_JobIdForJob
                .PermissionsGranted = 0
                .RelationId = 0
                .RequestorGroups = SecurityUserGroups
                .RequestTrace = New RequestTrace
            End With

            With req.RequestTrace
                .JobDisplayId = g_CurrentStatus.JobStatus.JobDisplayId
                .JobId = g_JobIdForJob
                .TraceFolder = ""
                .LogDetailLevel = 0
                ' Only the start request reads chkTraceWrap; it chooses between the two start
                ' request types.
                If CBool(Me.chkTraceWrap.IsChecked) Then
                    .RequestType = RequestTrace.RequestTypes.StartTraceWithWrapping
                Else
                    .RequestType = RequestTrace.RequestTypes.StartTrace
                End If
                ' Each checked box ORs in its own flag, so checking Job and IO yields
                ' LogDetail_JobProgress Or LogDetail_IO.
                If CBool(Me.chkTraceJob.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_JobProgress
                If CBool(Me.chkTraceIO.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_IO
                If CBool(Me.chkTraceJrnl.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_Journal
                If CBool(Me.chkTraceDriver.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_Drivers

                'Add options specified by user.  Note K = Locks, D = Driver details, H = Server actions, M = Messaging
                Dim strTraceLevels As String = Trim(Me.txtTraceOptions.Text)
                ' Letters are upper-cased first, so "km" and "KM" both add LogDetail_Locks and
                ' LogDetail_SPIMessaging; Trim removes only outer spaces, so an inner space
                ' reaches Case Else.
                For Each ltr In strTraceLevels.ToUpperInvariant.ToArray
                    Select Case ltr
                        Case "K"c
                            .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_Locks
                        Case "D"c
                            ' The letter D adds two flags at once.
                            .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_DriverDetails Or LogDetailLevels.LogDetail_IODetails
                        Case "H"c
                            .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_ServerActions
                        Case "M"c
                            .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_SPIMessaging
                        ' The first unrecognised character is shown in the alert, and the whole
                        ' request is abandoned before anything is sent.
                        Case Else
                            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6238), ltr), Me)
                            ' Exit Sub inside Try still runs Finally, which re-enables the window
                            ' and restores the cursor.
                            Exit Sub
                    End Select
                Next

                ' With no boxes checked and no letters typed the level stays 0, so no request is
                ' sent.
                If .LogDetailLevel = 0 Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(5544), Me)
                    Exit Sub
                End If

            End With

            ' The send reports failure by setting req.ExData rather than throwing, so the result
            ' is checked after the await.
            Await StatusServer.StatusSendCommandAsync(req)
            If req.ExData IsNot Nothing Then
                With req.ExData
                    ' The server's error message is appended on a new line after the fixed alert
                    ' text.
                    g_WPFThemes.DisplayAlert(SPI_Msg(5545) & vbNewLine & .Message, Me)
                End With
            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(5546), Me)
            End If

            ' Re-enabling must come before Close, because the Closing handler would cancel a close
            ' while the window is disabled.
            Me.IsEnabled = True
            Me.Close()
        Catch ex As MELRADEXException
            ' MELRADEXException gets a user alert built from its message, and every other
            ' exception goes to DebugNotify; in both cases the window stays open.
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            Me.IsEnabled = True
            Me.Cursor = Cursors.Arrow
            MELRADEXExit(ExitTraceLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a StopTrace request from the four checkboxes only, so the typed letters and the wrap
    ''' option have no effect when stopping.
    ''' </summary>
    Private Async Sub btnStopTrace_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStopTrace.Click
        Dim ExitTraceLevel As Integer
        Const MethodName As String = ModuleName & ".btnStopTrace_Click"

        Try
            ExitTraceLevel = MELRADEXEnter(MethodName)
            Me.IsEnabled = False
            Me.Cursor = System.Windows.Input.Cursors.Wait

            Dim req As New CommandRequest
            With req
                .CommandText = ""
                .CommandType = CommandRequest.CommandTypes.Command_ChangeJobLogDetailLevel
                .DBGuid = g_DBGuid
                .JobId = g_JobIdForJob
                .PermissionsGranted = 0
                .RelationId = 0
                .RequestorGroups = SecurityUserGroups
                .RequestTrace = New RequestTrace
            End With

            With req.RequestTrace
                .JobDisplayId = g_CurrentStatus.JobStatus.JobDisplayId
                .JobId = g_JobIdForJob
                .TraceFolder = ""
                ' LogDetailLevel is reset to 0 and rebuilt from the checkboxes, so the request
                ' names only the categories checked at the moment of the click.
                .LogDetailLevel = 0
                .RequestType = RequestTrace.RequestTypes.StopTrace
                If CBool(Me.chkTraceJob.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_JobProgress
                If CBool(Me.chkTraceIO.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_IO
                If CBool(Me.chkTraceJrnl.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_Journal
                If CBool(Me.chkTraceDriver.IsChecked) Then .LogDetailLevel = .LogDetailLevel Or LogDetailLevels.LogDetail_Drivers

                ' A stop request with no categories selected is refused with its own alert, and
                ' Finally re-enables the window.
                If .LogDetailLevel = 0 Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(5547), Me)
                    Exit Sub
                End If

            End With

            ' As in the start handler, a failure is signalled through req.ExData and checked after
            ' the await.
            Await StatusServer.StatusSendCommandAsync(req)
            If req.ExData IsNot Nothing Then
                With req.ExData
                    g_WPFThemes.DisplayAlert(SPI_Msg(5548) & vbNewLine & .Message, Me)
                End With
            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(5549), Me)
            End If

            ' Enabled before Close for the same reason as in the start handler.
            Me.IsEnabled = True
            Me.Close()
        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            Me.IsEnabled = True
            Me.Cursor = Cursors.Arrow
            MELRADEXExit(ExitTraceLevel)
        End Try
    End Sub

End Class
