' Code-behind for the main options page: a themed tab control plus Apply and Cancel buttons. Both
' buttons act on the TreeObjectItem bound as cmdApply's DataContext, so that binding decides which
' object is saved or reverted. Changing tabs updates the shared g_HelpTopicId so that help follows
' the page on screen. Each handler catches its own errors and reports them through DebugNotify.
Imports Telerik.Windows.Controls
Imports WelreRix

Namespace SyncDesktop
Partial Public Class GlobalOptionsControl

    Private m_ControlLoaded As Boolean = False

#Region " Constructor "

    '--------------------------------------------------------------
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' This runs after InitializeComponent because TabControl does not exist until that call
        ' returns.
        g_WPFThemes.SetRadTabTheme(Me.TabControl)
    End Sub

#End Region

#Region " Control Events "

    '--------------------------------------------------------------
    Private Sub GlobalOptionsControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The flag keeps the theming from repeating when Loaded fires more than once.
            If Not m_ControlLoaded Then
                g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
                g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)

                m_ControlLoaded = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    '--------------------------------------------------------------
    Private Sub Cancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If cmdApply.DataContext IsNot Nothing Then
                ' Cancel reads cmdApply's DataContext rather than its own, so it reverts exactly
                ' the object that Apply would save.
                CType(cmdApply.DataContext, TreeObjectItem).CancelUpdates()
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    '--------------------------------------------------------------
    Private Sub Apply_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            If cmdApply.DataContext IsNot Nothing Then
                ' This is the same ApplyUpdates(Nothing) call that the alert test button uses to
                ' save pending edits.
                CType(cmdApply.DataContext, TreeObjectItem).ApplyUpdates(Nothing)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    '--------------------------------------------------------------
    Private Sub TabControl_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.RadSelectionChangedEventArgs) Handles TabControl.SelectionChanged
        Try
            ' When a selection is cleared and nothing new is selected, the current help topic
            ' stays as it is.
            If e.AddedItems Is Nothing OrElse e.AddedItems.Count = 0 Then Exit Sub

            If TypeOf e.AddedItems(0) Is PropTabItem Then
                ' g_HelpTopicId is global state, so this changes which help topic the whole
                ' application treats as current. Only PropTabItems carry a topic; selecting a
                ' plain RadTabItem leaves the previous topic in place.
                g_HelpTopicId = (CType(e.AddedItems(0), PropTabItem)).HelpTopicId
            ElseIf TypeOf e.AddedItems(0) Is RadTabItem Then
                Dim addedItem = CType(e.AddedItems(0), RadTabItem)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

#End Region

End Class
End Namespace
