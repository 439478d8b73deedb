#Region "Option Statements"
Option Explicit On
Option Strict On
#End Region

#Region "Imports Statements"
Imports GalbeTec
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPISqlLib.SPISql
Imports WelreRix
Imports SyncObjSecurityLib
Imports System.Windows.Interop
Imports Telerik.Windows.Controls
#End Region

Namespace SyncDesktop

Public Class SelectGroupsForm
    Const ModuleName As String = "SelectGroupsForm"

    Private Sub SelectGroupsForm_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim EnterLevel As Integer
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".SelectGroupsForm_Loaded")
            Me.Icon = g_MainIcon
            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            ' Switching to Manual after load keeps the current size fixed. Later content changes,
            ' such as expanding the tree or filling the grid, then no longer resize the window.
            Me.SizeToContent = System.Windows.SizeToContent.Manual
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
        Return

    End Sub

    ''' <summary>
    ''' Handle loading children on the fly
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub DETree_LoadChildren(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        Dim EnterLevel As Integer
        Dim Item As Telerik.Windows.Controls.RadTreeViewItem
        Dim DE As DirectoryEntryInfo
        Try
            EnterLevel = cSPI.MELRADEXEnter(ModuleName & ".DETree_LoadChildren")

            ' Without a DataContext, an expanded node loads no children.
            If (Not Me.DataContext Is Nothing) Then
                'We need to get the DirectoryEntryInfo object for this item from the OriginalSource
                Item = DirectCast(e.OriginalSource, Telerik.Windows.Controls.RadTreeViewItem)
                DE = DirectCast(Item.Item, DirectoryEntryInfo)
                DirectCast(Me.DataContext, ActiveDirectoryHelper).LoadOnDemandDirectoryEntries(DE)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(EnterLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Cancel selected, set result and close
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Cancel_Clicked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Ok selected, set result and close
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Ok_Clicked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Setting DialogResult closes the dialog. It throws if the window was not shown
            ' modally, so the exception is reported here.
            Me.DialogResult = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub GetGroupList_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try

            ' A DataContext that is missing or is not an ActiveDirectoryHelper throws here, and
            ' DebugNotify reports it.
            DirectCast(Me.DataContext, ActiveDirectoryHelper).LoadGroupsAndUser()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The node picked in the tree is the source the users and groups are looked up in.
    ''' </summary>
    Private Sub DETree_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            If Me.DataContext Is Nothing OrElse e.AddedItems Is Nothing OrElse e.AddedItems.Count = 0 Then Return
            DirectCast(Me.DataContext, ActiveDirectoryHelper).SelectedDirectoryEntryInfo = TryCast(e.AddedItems(0), DirectoryEntryInfo)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

#Region "Busy Indicator"
    Private Sub BusyTaskMessage_Updated(sender As System.Object, e As System.Windows.Data.DataTransferEventArgs)
        'This routine handles setting the IsBusyIndicator status automatically each time
        ' we update the binding panel
        Try
            ' The bound message drives the indicator: non-empty text means busy and empty text
            ' means idle. IsBusy is only written when it has to change.
            If (Not String.IsNullOrEmpty(tbBusy.Text) AndAlso _
                Not BusyIndicator.IsBusy) Then
                BusyIndicator.IsBusy = True
            ElseIf (String.IsNullOrEmpty(tbBusy.Text) AndAlso BusyIndicator.IsBusy) Then
                BusyIndicator.IsBusy = False
            End If

        Catch ex As Exception
            'Don't do anything here, not meaningful (we terminate processing possibly early and this can non-meaninglylead to exceptions)
        End Try
    End Sub
#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        g_WPFThemes.SetRadGridviewTheme(gridFilters)
    End Sub

    Private Sub SelectGroupsForm_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        'Always call this method when the size has changed to ensure property fits onto the screen
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class

End Namespace
