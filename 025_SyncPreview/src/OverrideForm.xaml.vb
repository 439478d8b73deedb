Imports Microsoft.Win32
Imports System.IO
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Collections.ObjectModel
Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Markup
Imports Telerik.Windows.Controls
Imports ZendaTec
Imports GalbeTec
Imports WelreRix
Imports SyncSQLDBLib
Namespace SyncPreview
Public Class OverrideForm
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub FormPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    'Declare a collection that will be used with this form.  That way,
    'we avoid doing uneeded lookups to the database used for finding the names of the Root Paths, 
    'depending upon what relationship we selected.  In the case of, say, "Copy", there could be any number of root paths, so
    'we save on lookups.
    'It will be the responsibility of this Form's owner to Clear the collections when disposing of them.
    Private m_OverrideSourcePaths As List(Of RootPathItem)
    Private m_OverrideDestinationPaths As List(Of RootPathItem)

    Const ModuleName = "OverrideForm" 'For correct tracing and error-handling

    'Test Override Action to find the "name" of it.
    Private m_OverrideAction As OverrideMethods
    Private m_FormTitle As String = "" 'This is the title of this form.
    Private m_UserDirections As String = "" 'These are the instructions to the user about what to do with this dialog.
    Private m_SourceListBoxLabel As String = "" 'Label used when the user must select a source root path
    Private m_DestListBoxLabel As String = "" 'Label used when the user must select one or more destination root paths
    'This sets up the MVVM "Binding" between this form and the underlying ViewModel.
    Public Property FormTitle() As String
        Get
            Return m_FormTitle
        End Get
        Set(ByVal Value As String)
            m_FormTitle = Value
            ' The window is its own DataContext in the XAML, so raising this event is what updates
            ' the bound Title text. The same holds for the other three properties.
            FormPropertyChanged("FormTitle")
        End Set
    End Property
    Public Property UserDirections() As String
        Get
            Return m_UserDirections
        End Get
        Set(ByVal Value As String)
            m_UserDirections = Value
            FormPropertyChanged("UserDirections")
        End Set
    End Property
    Public Property SourceListBoxLabel() As String
        Get
            Return m_SourceListBoxLabel
        End Get
        Set(ByVal Value As String)
            m_SourceListBoxLabel = Value
            FormPropertyChanged("SourceListBoxLabel")
        End Set
    End Property
    Public Property DestListBoxLabel() As String
        Get
            Return m_DestListBoxLabel
        End Get
        Set(ByVal Value As String)
            m_DestListBoxLabel = Value
            FormPropertyChanged("DestListBoxLabel")
        End Set
    End Property

    'This routine checks to see if the "Select All" checkbox (Tag=0) is checked for the DestinationBox...
    'If it is, then uncheck everything in the list below it.  This is standard WinForm behaivor, but I can't get it work
    'unless I code so that the isThreeState property on the "Select All" button is True.  
    'I want it to be False, because I don't want there to be an "Indeterminate" state.

    Private Sub DestCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        ' The Tag of each checkbox is its row position in lbDestPaths, because the XAML binds it
        ' to AlternationIndex and sets AlternationCount high enough that it never wraps. Row 0 is
        ' always the "Select All" item. This handler runs only on Checked, so unchecking a box
        ' never changes any other row.
        Dim TraceLvl As Integer
        Dim lbThisItem As Integer = 0
        Try
            TraceLvl = cSPI.MELRADEXEnter("OverrideForm.DestCheckBox_Checked")
            'This code unchecks the "Select All" when we have clicked something else.
            If CInt((TryCast(e.OriginalSource, CheckBox)).Tag) = 0 Then 'we know that Select All is checked, so uncheck all the rest.
                ' Starts at 1 so the "Select All" row stays checked while every real destination
                ' is cleared. With four rows, rows 1 to 3 are unchecked.
                For lbThisItem = 1 To m_OverrideDestinationPaths.Count - 1
                    m_OverrideDestinationPaths.Item(lbThisItem).CheckedState = False
                Next lbThisItem
            Else
                ' Checking any single destination clears "Select All", so btnOK_Click never sees
                ' both kinds of choice at once.
                m_OverrideDestinationPaths.Item(0).CheckedState = False
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        'Send back nothing but a message that we did just that...then exit.
        Dim TraceLvl As Integer
        Try
            TraceLvl = cSPI.MELRADEXEnter("OverrideForm.btnCancel_Click")
            cSyncPreview.cStatusBarMsg.StatusMsg = SPI_Msg(TextMsgs.eMsg356)
            ' Both values are reset, so a caller that reads them after Cancel finds no source and
            ' no destinations left from an earlier run.
            cSyncPreview.OverrideSourcePathId = Guid.Empty 'Set to default Guid value
            cSyncPreview.OverrideDestRootIds.Clear()    'Clear the list and set to empty
            ' Setting DialogResult closes the dialog, and ShowDialog in WaitForUser then returns
            ' False.
            Me.DialogResult = False
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        'We have a source or destination defined...return it to the caller, then
        'Exit...
        Dim TraceLvl As Integer
        Dim idx As Integer = 0 'To make a nice loop below
        Dim HasSelectedItem As Boolean = False
        Try
            TraceLvl = cSPI.MELRADEXEnter("OverrideForm.btnOK_Click")
            'Grab the Root Path Id of the Source Id selected from the combo box, if any.
            cSyncPreview.OverrideSourcePathId = Guid.Empty 'Always reset to empty, then find out if we have a selection...
            ' A source is required whenever the source list has been created. Exiting without
            ' setting DialogResult leaves the dialog open so the user can pick one.
            If m_OverrideSourcePaths IsNot Nothing Then
                If comboSourcePath.SelectedIndex = -1 Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(TextMsgs.eMsg1834), Me)
                    Exit Sub
                Else
                    cSyncPreview.OverrideSourcePathId = CType(comboSourcePath.SelectedItem, RootPathItem).RootPathId
                End If
            End If

            'Now look at the Dest listbox.  Save the items that are checked.
            'In this case, a user must select at least one value in that list.
            cSyncPreview.OverrideDestRootIds.Clear()
            ' Item(0) is the "Select All" row added by Initialize. Initialize must therefore have
            ' filled the list, or this line throws and the error goes to DebugNotify.
            If m_OverrideDestinationPaths.Item(0).CheckedState = True Then 'The "Select All" checkbox has been selected
                For idx = 0 To (m_OverrideDestinationPaths.Count - 1)
                    ' The Guid.Empty test drops the "Select All" row itself. The source test keeps
                    ' a path from being both source and destination. For example, with paths A, B
                    ' and C and source B, the destinations become A and C.
                    If m_OverrideDestinationPaths.Item(idx).RootPathId <> Guid.Empty AndAlso
                        m_OverrideDestinationPaths.Item(idx).RootPathId <> cSyncPreview.OverrideSourcePathId Then
                        'Only add the root paths that are "real"...(no null guids or Source path) to the list
                        cSyncPreview.OverrideDestRootIds.Add(m_OverrideDestinationPaths.Item(idx).RootPathId)
                        HasSelectedItem = True
                    End If
                Next idx
            Else
                'Else just pick the checked items from the list...
                For idx = 0 To (m_OverrideDestinationPaths.Count - 1)
                    If m_OverrideDestinationPaths.Item(idx).CheckedState = True Then
                        cSyncPreview.OverrideDestRootIds.Add(m_OverrideDestinationPaths.Item(idx).RootPathId)
                        HasSelectedItem = True
                    End If
                Next idx
            End If
            'Check to see if we have selected anything...(if not, ask the user what to do.
            If HasSelectedItem = False Then
                g_WPFThemes.DisplayAlert(SPI_Msg(TextMsgs.eMsg1835), Me)
                Exit Sub
            End If
            'If everything worked ok, then jump out with a DialogResult = True
            Me.DialogResult = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
    End Sub

    Friend Function Initialize(ByVal FileId As Long, ByVal RelationId As Integer, ByVal Action As OverrideMethods) As Boolean
        Dim TraceLvl As Integer
        Dim ReturnCode As Boolean = False
        Try
            TraceLvl = cSPI.MELRADEXEnter("OverrideForm.Initialize")
            'Is this a relationship that requires the selection of a source?
            'If so, then we should get it from an indexed listbox....OR give the user the option from "Any"...
            m_OverrideAction = Action
            ' The defaults are set first. Each case below overrides only what differs, and any
            ' action not listed keeps them with HasSource False.
            FormTitle = SPI_Msg(TextMsgs.eMsg5456) 'Default Title for this Form
            SourceListBoxLabel = SPI_Msg(TextMsgs.eMsg2722) 'Default Source Label
            DestListBoxLabel = SPI_Msg(TextMsgs.eMsg5457) 'Default Destination Label
            UserDirections = SPI_Msg(TextMsgs.eMsg5458)
            Dim HasSource As Boolean = False
            Select Case m_OverrideAction
                ' Only these four actions fill the source combo box, so only they make btnOK_Click
                ' demand a source.
                Case OverrideMethods.Copy, OverrideMethods.Move, OverrideMethods.Compare, OverrideMethods.ArchiveVersion
                    'In this case, we need a source...
                    Directions.Visibility = Windows.Visibility.Visible
                    SourceLabel.Visibility = Windows.Visibility.Visible
                    comboSourcePath.Visibility = Windows.Visibility.Visible
                    HasSource = True
                    If m_OverrideAction = OverrideMethods.Move Then
                        FormTitle = SPI_Msg(TextMsgs.eMsg1836)
                        UserDirections = SPI_Msg(TextMsgs.eMsg1837)
                    ElseIf m_OverrideAction = OverrideMethods.ArchiveVersion Then
                        FormTitle = SPI_Msg(TextMsgs.eMsg3567)
                    ElseIf m_OverrideAction = OverrideMethods.Compare Then
                        FormTitle = SPI_Msg(TextMsgs.eMsg2280)
                        UserDirections = SPI_Msg(TextMsgs.eMsg2282)
                    End If
                Case OverrideMethods.Delete
                    FormTitle = SPI_Msg(TextMsgs.eMsg1838) 'Override invalid destinations
                    Directions.Visibility = Windows.Visibility.Collapsed
                    SourceLabel.Visibility = Windows.Visibility.Collapsed 'Just for cleanliness
                    comboSourcePath.Visibility = Windows.Visibility.Collapsed 'Hide source, since we don't care here...we might just delete all out-of-date files if need be.
                    HasSource = False
                    DestListBoxLabel = SPI_Msg(TextMsgs.eMsg1839)
                Case OverrideMethods.Skip
                    FormTitle = SPI_Msg(TextMsgs.eMsg1840) 'Override invalid destinations when !INVALID DESTINATIONS occur
                    Directions.Visibility = Windows.Visibility.Collapsed
                    SourceLabel.Visibility = Windows.Visibility.Collapsed 'Just for cleanliness
                    comboSourcePath.Visibility = Windows.Visibility.Collapsed 'Hide source, since we don't care here...we might just skip all un-touchable files if need be.
                    HasSource = False
                    DestListBoxLabel = SPI_Msg(TextMsgs.eMsg1841)
            End Select

            'Whether we need a source or not, we always need the destinations...

            Dim lbThisItem As RootPathItem = Nothing

            'Use our SureSync DB context for doing the work here...
            '*******************************************************************************
            'Add our "Select All (Indeterminate" item to the collections
            '*******************************************************************************
            Using dbSS As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                'Look for all root paths for this relationship, then put them into a dictionary with the AgentName to finish pretty paths"
                Dim RootPathList = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function()
                                                                                           Return (From r In dbSS.RootPaths.AsNoTracking()
                                                                                                   Where r.RelationId = RelationId _
                                                                                AndAlso (r.Flags And 2048) = 0
                                                                                                   Order By r.AgentId, r.Path Select r).ToList()
                                                                                       End Function, "RootPathList")
                Dim ServerNames = EntityHelper.ExecuteLinqQuery(Of Dictionary(Of Integer, String))(Function()
                                                                                                      ' All servers are loaded once, so each root path
                                                                                                      ' below costs a dictionary lookup instead of a
                                                                                                      ' query.
                                                                                                      Return (From r In dbSS.Servers.AsNoTracking() Select r).ToDictionary(Function(x) x.ServerId, Function(y) y.ServerName)
                                                                                                  End Function, "ServerNames")
                'Fill the SOURCE RootPath combo box IF NEEDED
                If HasSource = True Then

                    If m_OverrideSourcePaths Is Nothing Then
                        m_OverrideSourcePaths = New List(Of RootPathItem) 'Yes, initialize to empty.
                    End If
                    ' The selection is cleared before the list is emptied, so the combo box never
                    ' points at an item that no longer exists.
                    comboSourcePath.SelectedIndex = -1 'force a (null) selection 
                    m_OverrideSourcePaths.Clear()   'clean out the contained items
                    comboSourcePath.ItemsSource = m_OverrideSourcePaths              'Connect it up to the source displays
                    Dim SelectedSrcRootPathId As Guid = Guid.Empty
                    Dim SourceIndex = -1
                    For Each srItem As RootPath In RootPathList
                        SourceIndex += 1
                        Dim PrettyPath As String = ""
                        If srItem.AgentId <> 0 Then
                            ' When the server is not found, PrettyPath becomes Nothing, and &
                            ' treats that as an empty string. The result is "[]" followed by the
                            ' path. With a server named SRV and the path D:\Data, the result is
                            ' "[SRV]D:\Data". AgentId 0 shows the bare path.
                            ServerNames.TryGetValue(srItem.AgentId, PrettyPath)
                            PrettyPath = "[" & PrettyPath & "]" & srItem.Path
                        Else
                            PrettyPath = srItem.Path
                        End If

                        lbThisItem = New RootPathItem()
                        lbThisItem.RootPath = PrettyPath
                        lbThisItem.CheckedState = False 'Used only for the Destination RootPathItems.  This is for display purposes only
                        lbThisItem.RootPathId = srItem.RootPathId
                        lbThisItem.RootPathIndex = SourceIndex 'One more than the previous index
                        m_OverrideSourcePaths.Add(lbThisItem)
                    Next
                    ' If there is exactly one root path, it is chosen as the source through
                    ' SelectedValue. This relies on SelectedValuePath="RootPathId" in the XAML.
                    If m_OverrideSourcePaths.Count = 1 Then 'Default to the only root path in this list, since the other is no longer possible.
                        SelectedSrcRootPathId = m_OverrideSourcePaths(0).RootPathId
                    End If
                    'Next line doesn't work, even though it should!  It would pre-select the Idx item.
                    If SelectedSrcRootPathId <> Guid.Empty Then comboSourcePath.SelectedValue = SelectedSrcRootPathId 'make sure we put the right value into here...                 
                End If

                'Fill the DESTINATION RootPath combobox
                If m_OverrideDestinationPaths Is Nothing Then 'Make sure it is initialized BEFORE using it...build twice cost almost nothing.
                    m_OverrideDestinationPaths = New List(Of RootPathItem)
                End If

                ' The list is reused on every Initialize call. Clearing it before adding the rows
                ' keeps "Select All" at row 0 with no leftover rows.
                m_OverrideDestinationPaths.Clear()       'clean out the contained items
                lbDestPaths.ItemsSource = m_OverrideDestinationPaths 'Connect it up to the destination select boxes

                ' RootPathIndex counts positions in RootPathList, not rows in the list box. The
                ' handler above uses the row position from Tag and does not depend on this value.
                Dim dstIndex = -1 'We will use the SELECT ALL as a row 0, so starts at -1
                'OK,  add our "Select All" item now...
                lbThisItem = New RootPathItem()
                lbThisItem.RootPathId = Guid.Empty
                ' "Select All" starts checked, so pressing OK without any change returns every
                ' destination except the source.
                lbThisItem.CheckedState = True 'defaults to what you would see normally with "microsoft-consistent-programs"
                lbThisItem.RootPathIndex = dstIndex
                Select Case m_OverrideAction
                    ' Only the label text differs for Move and Compare. Selection works the same
                    ' way for every action.
                    Case OverrideMethods.Copy, OverrideMethods.Delete, OverrideMethods.Skip, OverrideMethods.ArchiveVersion
                        lbThisItem.RootPath = SPI_Msg(TextMsgs.eMsg1842) 'Select All Destination Root Paths
                    Case Else
                        lbThisItem.RootPath = SPI_Msg(TextMsgs.eMsg1843) 'Select One Destination Root Path
                End Select
                m_OverrideDestinationPaths.Add(lbThisItem)

                'Set up the ListBox collections
                '*******************************************************************************
                For Each destRP As RootPath In RootPathList
                    Dim destPath As String = ""
                    'Increase the index here, since certain root paths will be skipped...so that GUIs work correctly.
                    dstIndex += 1
                    ' *** Don't display or allow selecting of Destination Root Paths that are for Archive Versions if they were deleted...***
                    If Action = OverrideMethods.ArchiveVersion AndAlso (destRP.Flags And 512) <> 0 Then Continue For
                    'We have the AgentId, so we can use that to look up the server name.
                    If destRP.AgentId <> 0 Then
                        ServerNames.TryGetValue(destRP.AgentId, destPath)
                        destPath = "[" & destPath & "]" & destRP.Path
                    Else
                        destPath = destRP.Path
                    End If

                    lbThisItem = New RootPathItem()
                    lbThisItem.RootPath = destPath
                    lbThisItem.CheckedState = False 'Used only for the Destination RootPathItems.  This is for display purposes only
                    lbThisItem.RootPathId = destRP.RootPathId
                    lbThisItem.RootPathIndex = dstIndex 'One more than the previous index
                    m_OverrideDestinationPaths.Add(lbThisItem)
                Next
            End Using
            ' True only when the whole setup finished. On an exception, the error is shown and
            ' False is returned.
            ReturnCode = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
        Return ReturnCode
    End Function

    Friend Function WaitForUser() As Boolean
        Dim TraceLvl As Integer
        Dim ReturnCode As Boolean = False
        Try
            TraceLvl = cSPI.MELRADEXEnter("OverrideForm.WaitForUser")
            'Ok, let's wait for this form to show and get a result.
            Me.Visibility = Visibility.Visible
            ' True only when btnOK_Click set DialogResult to True. Cancel and closing the window
            ' both return False.
            If ShowDialog() <> True Then Exit Function
            ReturnCode = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(TraceLvl)
        End Try
        Return ReturnCode
    End Function

    Private Sub OverrideForm_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'This sub sets the theme information on this form and it's panels.
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
    End Sub

    Private Sub OverrideForm_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub
End Class
End Namespace
