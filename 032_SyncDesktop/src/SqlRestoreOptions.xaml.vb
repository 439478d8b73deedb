Namespace SyncDesktop
''' <summary>
''' SQLRestoreOptions UserControl
''' </summary>
Public Class SQLRestoreOptions

    ''' <summary>
    ''' Loaded can fire more than once for the same instance. This flag keeps the theme from being
    ''' applied again.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    ''' <summary>
    ''' The recovery states a restore may leave the database in (the recovery state list).
    ''' </summary>
    Public Shared ReadOnly Property RecoveryStates As SQL_RecoveryStates()
        Get
            Return {SQL_RecoveryStates.RestoreToSourceState, SQL_RecoveryStates.RecoverDatabaseAfterRestore, SQL_RecoveryStates.NoRecoveryRestoringMore}
        End Get
    End Property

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
    ''' Handles the Loaded event that fires when SQLRestoreOptions is first created.
    ''' This is where we change
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SQLRestoreOptions_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded


        ' Themes the control first, then panelPage, only on the first load.
        If Not m_ControlLoaded Then

            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)

            m_ControlLoaded = True

        End If

    End Sub

#End Region


End Class

End Namespace
