Namespace SyncPreview

Partial Public Class SelectVersionForm

   Private _SkipFile As Boolean

   ''' <summary>
   ''' Creates a new instance of this dialog box
   ''' </summary>
   ''' <param name="FileName">Name of the file</param>
   ''' <param name="Versions">List of versions available</param>
   Public Sub New(FileName As String, Versions As ObservableCollection(Of ZendaTec.FileVersion))
      InitializeComponent()
      ' Message 5459 is expected to contain {0} for the file name.
      txtFileName.Text = String.Format(SPI_Msg(5459), FileName)
      VersionGrid.ItemsSource = Versions
      ' SkipFile is reset here so that it is True only after Skip is clicked.
      SkipFile = False
   End Sub

   ''' <summary>
   ''' Returns the version that is selected
   ''' </summary>
   ''' <returns>Version that is selected</returns>
   Public ReadOnly Property SelectedVersion() As ZendaTec.FileVersion
      Get
         SelectedVersion = Nothing
         If VersionGrid.SelectedItem IsNot Nothing Then
            ' The grid is bound only to FileVersion items, so this cast matches the ItemsSource
            ' set in the constructor.
            SelectedVersion = CType(VersionGrid.SelectedItem, ZendaTec.FileVersion)
         End If
      End Get
   End Property

   Public Property SkipFile() As Boolean
      Get
         Return _SkipFile
      End Get
      Set(value As Boolean)
         _SkipFile = value
      End Set
   End Property

   '
   'User cancelled
   '
   Private Sub Cancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
      Me.DialogResult = False
   End Sub

   '
   'User selected a version
   '
   Private Sub Select_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
      ' Can close with no row selected, in which case SelectedVersion returns Nothing.
      Me.DialogResult = True
   End Sub

   '
   'User wants to skip this file
   '
   Private Sub Skip_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
      SkipFile = True
      ' Skip also returns True, so callers must check SkipFile before using SelectedVersion.
      Me.DialogResult = True
   End Sub


   Private Sub Help_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
      GlobalsPreview.cSyncCommon.DisplayHelpTopic("1")
   End Sub

   '
   'Apply the theme to the window and grid and fit the window onto the screen
   '
   Private Sub SelectVersionForm_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      GlobalsPreview.g_WPFThemes.SetWindowToTheme(Me)
      GlobalsPreview.g_WPFThemes.SetRadGridviewTheme(VersionGrid)
      WPFScreen.FitOntoScreen(Me)
   End Sub
End Class

End Namespace
