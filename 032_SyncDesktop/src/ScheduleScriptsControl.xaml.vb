Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms

Imports System.Globalization
Imports Telerik.Windows.Controls

Imports SPISqlLib.cSISSQLDBRel
Imports SPICommonSource

Namespace SyncDesktop
Public Class ScheduleScriptsControl
    Private m_ControlLoaded As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        rdtScriptWait.Culture = New CultureInfo("en-US")
        ' This is the same writable en-US culture with a 24-hour HH:mm pattern, so a wait of 90
        ' minutes reads 01:30.
        rdtScriptWait.Culture.DateTimeFormat = New DateTimeFormatInfo
        rdtScriptWait.Culture.DateTimeFormat.ShortTimePattern = "HH:mm"

    End Sub

    Private Sub ScheduleScriptsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded

        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            g_WPFThemes.SetPanelToTheme(panelOptions1)
            g_WPFThemes.SetPanelToTheme(panelOptions2)

            m_ControlLoaded = True
        End If

    End Sub

    Private Sub BrowseOnFinish(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Errors are shown through DebugNotify and not raised, and the text box keeps its old
        ' value.
        Try
            txtEndScriptPath.CurrentText = BrowseForScript(txtEndScriptPath.CurrentText.Trim)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    Private Sub BrowseOnStart(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            txtStartScriptPath.CurrentText = BrowseForScript(txtStartScriptPath.CurrentText.Trim)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the picked file in quotes, followed by a space and the original text. On cancel or
    ''' error it returns the original text unchanged.
    ''' </summary>
    Private Function BrowseForScript(ByVal WorkScriptPath As String) As String
        ' If user presses ESC during browse, we will return to him
        ' the original string he sent us. I.e., unchanged.
        Dim Path As String = WorkScriptPath
        Try
            ' Also, just in case, take care of unexpected quoting inside the original string.
            ' Strip off the filename and just leave us a directory.
            Dim SingleFilePath As String = cSPI.MELRADEX_ParseDelimitedString(WorkScriptPath, " ").Trim

            Dim dlg As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog
            dlg.Title = SPI_Msg(FileActionNVPair.FindScriptFile)
            dlg.FileName = cSPI.MELRADEX_GetFileFromPath(SingleFilePath)
            dlg.Filter = "Batch file (*.bat)|*.bat|Programs (*.exe)|*.exe|Windows Scripting Host (*.vbs)|*.vbs|Batch & Script Files (*.bat; *.vbs)|*.Bat; *.Vbs|All Files|*.*"

            ' FilterIndex is one-based, so 4 preselects the combined batch and script filter.
            dlg.FilterIndex = 4
            ' The dialog refuses a typed name that does not exist as a file.
            dlg.CheckFileExists = True
            dlg.DefaultExt = ".bat"

            ' We need to decide the starting folder for the browse. A best guess would be
            ' the last folder used to obtain a fully qualified path and filename. However,
            ' (1) the last folder could have been null if the user used relative path, and
            ' (2) the last no-path name used is someplace in the library, especially after
            ' a default sync has been saved. The answer we've decided to go with is that:
            ' (A) if we have pathing, either explicit or implied, we will allow that for
            ' our starting directory; but
            ' (B) if we do not, we'll start the user in the shared data folder.

            If Not String.IsNullOrEmpty(WorkScriptPath) Then
                dlg.InitialDirectory = cSPI.MELRADEX_GetDirFromPath(SingleFilePath)
            Else
                ' Callers pass trimmed text, so a blank or whitespace-only box starts in the
                ' shared data folder.
                dlg.InitialDirectory = cSPI.SharedDataFolderForProductVersion
            End If





            ' Pop open our BrowseFile dialog, and get the selected file.
            If dlg.ShowDialog(System.Windows.Window.GetWindow(Me)) <> True Then
                Return Path
            End If

            dlg.FileName = cSPIW.SPI_UNCPath(dlg.FileName)

            ' Add double-quotes around value, in case of embedded spaces. Add argument list, if there is one.
            Path = """" & dlg.FileName & """ " & WorkScriptPath
            dlg = Nothing

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try

        Return Path
    End Function

End Class
End Namespace
