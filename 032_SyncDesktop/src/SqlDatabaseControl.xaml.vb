Imports System.Collections.ObjectModel
Imports Telerik.Windows.Controls
Imports ZendaTec
Imports System.Windows.Threading
Imports System.Windows.Data

Namespace SyncDesktop
''' <summary>
''' SqlDatabaseControl UserControl
''' </summary>
Public Class SqlDatabaseControl

    ''' <summary>
    ''' Loaded fires again whenever the control is re-added to the visual tree, so this flag keeps
    ''' the theming a one-time step.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

#Region " Constructors and Destructors "
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Executed handler for the UICommand for EnumerateSQLServerDbs
    ''' </summary>
    ''' <param name="sender">The source of the Invoke</param>
    ''' <param name="e">The event arguments</param>
    Private Sub EnumerateSQLServerDbs_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        Try

            If Me.DataContext Is Nothing Then
                Exit Sub
            End If

            ' A DataContext of any other type throws here and is reported through the Catch below.
            Dim pDbCtl As SQLRestoreItem = CType(Me.DataContext, SQLRestoreItem)
            ' The work item runs on a pool thread, and this Try does not cover it. Any exception
            ' raised during enumeration surfaces on that thread, not here.
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf pDbCtl.EnumerateSQLServerDbs)

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me)
        End Try

    End Sub


    ''' <summary>
    ''' Handles the Loaded event that fires when SqlDatabaseControl is first created.
    ''' This is where we change
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SqlDatabaseControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded


        If Not m_ControlLoaded Then

            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)

            m_ControlLoaded = True

        End If

    End Sub

#End Region


    ''' <summary>
    ''' Handles the DropDownOpened event that fires when the database drop down is expanded
    ''' </summary>
    Private Sub comboDatabase_DropDownOpened(sender As Object, e As EventArgs) Handles comboDatabase.DropDownOpened

        Try
            ' Query only while the list is unset or empty. Reopening the drop-down after databases
            ' have loaded does not hit the server again, but an empty result is queried again on
            ' every open.
            Dim pCVS As CollectionViewSource = CType(Me.Resources.Item("DbNameView"), CollectionViewSource)
            If (pCVS.Source IsNot Nothing) Then
                If (CType(pCVS.Source, ObservableCollection(Of MELRADEXSqlDatabase)).Count <> 0) Then
                    Exit Sub
                End If
            End If

            'Has the instance been set.
            If Me.DataContext Is Nothing Then
                ' No instance to enumerate yet. The list stays empty until a DataContext is set.
                Exit Sub
            End If

            'Enumerate the databases on it's own thread...
            Dim pDbCtl As SQLRestoreItem = CType(Me.DataContext, SQLRestoreItem)
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf pDbCtl.EnumerateSQLServerDbs)

        Catch ex As Exception
            Globals.g_WPFThemes.DebugNotify(ex, Me)
        End Try

    End Sub


End Class

End Namespace
