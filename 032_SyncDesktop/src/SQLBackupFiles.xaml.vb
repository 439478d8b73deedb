Option Explicit On

Imports System.ComponentModel
Imports SyncDesktop.Globals
Imports System.Windows
Imports System.Windows.Controls
Imports QuaroTo


Namespace SyncDesktop
Public Class SQLBackupFiles

    '//-------------------------------------------------------------
    '//  Routine:    BrowseFolders_Executed
    '//  Abstract:   This routine is used to allow the user to pick a
    '//              folder to use as a staging area.
    '//-------------------------------------------------------------
    Private Sub BrowseFolders_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' A bad DataContext or server entry throws inside this block and is reported through
        ' DebugNotify rather than leaving the command handler.
        Try
            Dim dlg As BrowseFolderForm = New BrowseFolderForm()
            dlg.Owner = Application.Current.MainWindow  '== Make main window parent ==

            ' DataContext must hold a SQLRestoreItem; another type fails the implicit cast and
            ' Nothing fails on the next line.
            Dim sqlBackupInfo As SQLRestoreItem = Me.DataContext
            Dim pServerItem As MELRADEXServerItem = Nothing

            pServerItem = ServerSet.Item(sqlBackupInfo.ServerId)
            If (dlg.GetFolder(sqlBackupInfo.AgentId, sqlBackupInfo.ServerId, pServerItem.AgentReg1, pServerItem.AgentReg2,
                               sqlBackupInfo.StagingPath, True, True) = True) Then
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

    End Sub

    Private m_ControlLoaded As Boolean = False

    ''' <summary>
    ''' The backup files selected in the grid are the files the restore uses (FilesToRestore).
    ''' </summary>
    Private Sub gridBackupInfo_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles gridBackupInfo.SelectionChanged
        Try
            Dim sqlBackupInfo As SQLRestoreItem = TryCast(Me.DataContext, SQLRestoreItem)
            If sqlBackupInfo Is Nothing Then Return
            sqlBackupInfo.FilesToRestore.Clear()
            For Each backupFile As ZendaTec.MELRADEXSqlBackupFile In gridBackupInfo.SelectedItems
                sqlBackupInfo.FilesToRestore.Add(backupFile)
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub SQLBackupFiles_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        If m_ControlLoaded = False Then
            '== Set theme and colors ==
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True
        End If


    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The grid is themed in the constructor, so its styling is in place before the first
        ' Loaded.
        g_WPFThemes.SetRadGridviewTheme(Me.gridBackupInfo)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
