' Edits the stored credentials of the RootPathItem bound as DataContext. Both click handlers read
' a stored user id and password from the item and convert them with TranslateFrom. They prefill a
' modal GenericLogonForm owned by the hosting window. When the user accepts, changed values are
' converted back with TranslateTo and stored. The agent handler uses AgentReg1/AgentReg2 and the
' other handler uses FtpRegister1/FtpRegister2; in both directions, selector 1 is used for user
' ids and 2 for passwords. Each handler also sets a text box to the chosen user id or a
' placeholder message.
Imports System.Windows
Imports SPILicenseLib.SPICrypto.Symmetric

Namespace SyncDesktop

Public Class RootPathOptionsControl
  Const ModuleName As String = "RootPathOptionsControl"

  ''' <summary>
  ''' Makes the theme calls in Loaded run only on the first load.
  ''' </summary>
  Private m_ControlLoaded As Boolean = False

  Sub New()
    InitializeComponent()
  End Sub

  Private Sub RootPathOptionsControl_Loaded(
      ByVal sender As System.Object,
      ByVal e As System.Windows.RoutedEventArgs) _
  Handles Me.Loaded
    If m_ControlLoaded Then Return

    g_WPFThemes.SetControlToTheme(Me)
    g_WPFThemes.SetPanelToTheme(panelPage)

    m_ControlLoaded = True
  End Sub

  ''' <summary>
  ''' Logon_Click calls StartsWith on this value when the entered user id is empty, so it needs a
  ''' value before that handler runs.
  ''' </summary>
  Private _CurrentPath As String

  Public Property CurrentPath() As String
    Get
      Return _CurrentPath
    End Get
    Set(ByVal value As String)
      _CurrentPath = value
    End Set
  End Property

  Private Sub AgentLogon_Click( _
      ByVal sender As System.Object,
      ByVal e As System.Windows.RoutedEventArgs)
    Dim dlg As GenericLogonForm
    Dim userid As String = ""
    Dim password As String = ""

    Try
      If Me.DataContext Is Nothing Then Return

      Dim Item As RootPathItem = DirectCast(Me.DataContext, RootPathItem)

      If Not String.IsNullOrEmpty(Item.AgentReg1) Then _
        userid = TranslateFrom(Item.AgentReg1, 1)
      If Not String.IsNullOrEmpty(Item.AgentReg2) Then _
        password = TranslateFrom(Item.AgentReg2, 2)

      ' The original values are kept so that only fields the user actually changed are rewritten,
      ' and unchanged ones keep their stored form.
      Dim oldid As String = userid
      Dim oldpwd As String = password
      dlg = New GenericLogonForm(userid, password, False, _
                                 SPI_Msg(5069) & SPI_Msg(5070), _
                                 True)
      dlg.Owner = Window.GetWindow(Me)
      dlg.Title = SPI_Msg(1006)
      If dlg.ShowDialog Then
        userid = dlg.txtUserId.Text.Trim
        password = dlg.txtPassword.Password
        ' The user id is compared ignoring case, so changing only letter case (e.g. 'Admin' to
        ' 'admin') leaves AgentReg1 as it was; passwords are compared exactly.
        If String.Compare(userid, oldid, True) <> 0 Then
          ' A field the user emptied is stored as an empty string instead of being passed to
          ' TranslateTo.
          If Not String.IsNullOrEmpty(userid) Then _
            Item.AgentReg1 = TranslateTo(userid, 1) _
          Else Item.AgentReg1 = ""
        End If

        If password <> oldpwd Then
          If Not String.IsNullOrEmpty(password) Then _
            Item.AgentReg2 = TranslateTo(password, 2) _
          Else Item.AgentReg2 = ""
        End If
      End If

      ' This runs even when the dialog was cancelled, so the text box then shows whatever the
      ' dialog's user id box holds, either the prefilled value or the user's edit.
      If String.IsNullOrEmpty(dlg.txtUserId.Text.Trim) Then
        txtAgentUserId.Text = SPI_Msg(7)
      Else
        txtAgentUserId.Text = dlg.txtUserId.Text.Trim
      End If

      dlg = Nothing
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub


  Private Sub Logon_Click( _
      ByVal sender As System.Object, _
      ByVal e As System.Windows.RoutedEventArgs)
    Dim dlg As GenericLogonForm
    Dim userid As String = ""
    Dim password As String = ""

    Try
      If Me.DataContext Is Nothing Then Return

      Dim Item As RootPathItem = DirectCast(Me.DataContext, RootPathItem)

      If Not String.IsNullOrEmpty(Item.FtpRegister1) Then _
        userid = TranslateFrom(Item.FtpRegister1, 1)
      If Not String.IsNullOrEmpty(Item.FtpRegister2) Then _
        password = TranslateFrom(Item.FtpRegister2, 2)

      Dim oldid As String = userid
      Dim oldpwd As String = password

      ' This is the last argument to GenericLogonForm: True unless the item is an FTP path.
      Dim shareOrFTP As Boolean = True
      If Me.DataContext IsNot Nothing Then
        shareOrFTP = Not DirectCast(Me.DataContext, RootPathItem).IsFtp
      End If

      dlg = New GenericLogonForm(userid, password, True,
                                 SPI_Msg(5067) & SPI_Msg(5068),
                                 shareOrFTP)
      dlg.Owner = Window.GetWindow(Me)
      dlg.Title = SPI_Msg(1008)
      If dlg.ShowDialog Then
        txtUserId.Text = dlg.txtUserId.Text.Trim
        userid = txtUserId.Text
        password = dlg.txtPassword.Password

        ' Placeholder when no user id is entered: an ftp: CurrentPath gets one message, otherwise
        ' a non-empty password alone gets another, and with neither the text box is left empty.
        If String.IsNullOrEmpty(userid) Then
          If CurrentPath.StartsWith("ftp:", StringComparison.CurrentCultureIgnoreCase) Then
            txtUserId.Text = SPI_Msg(385)
          ElseIf Not String.IsNullOrEmpty(password) Then
            txtUserId.Text = SPI_Msg(1009)
          End If
        End If
        ' Unlike the agent handler, this comparison is case-sensitive, so a change in letter case
        ' alone is stored again.
        If userid <> oldid Then
          If Not String.IsNullOrEmpty(userid) Then _
            Item.FtpRegister1 = TranslateTo(userid, 1) _
          Else Item.FtpRegister1 = ""
        End If
        If password <> oldpwd Then
          If Not String.IsNullOrEmpty(password) Then _
            Item.FtpRegister2 = TranslateTo(password, 2) _
          Else Item.FtpRegister2 = ""
        End If

      End If
      dlg = Nothing
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me)
    End Try
  End Sub
End Class
End Namespace
