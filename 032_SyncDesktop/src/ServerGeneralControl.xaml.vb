' A WPF user control for editing the ServerItem held in its DataContext. It themes itself on the
' first Loaded event and focuses the login box on every load. It copies each password box into the
' item, skipping any box whose text equals the placeholder. The button runs the item's
' TestConnections. The traced handlers pair MELRADEXEnter with MELRADEXExit in Finally and route
' exceptions to DebugNotify.
Imports System.Windows.Controls
Imports System.Windows
Imports Telerik.Windows.Controls
Imports LandaRia
Imports System.Reflection

Namespace SyncDesktop
''' <summary>
''' Interaction logic for ServerGeneralControl.xaml
''' </summary>
Public Class ServerGeneralControl
    Inherits UserControl

    Const ModuleName As String = "ServerGeneralControl"


    ''' <summary>
    ''' Password text equal to this value counts as unchanged, so the change handlers never write it
    ''' into the ServerItem.
    ''' </summary>
    Const DummyPassword As String = "*12345678*"

    ''' <summary>
    ''' Set after the first theming pass so later Loaded events, which WPF raises again when the
    ''' control is re-attached to the visual tree, skip re-theming.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False

    Sub New()
        InitializeComponent()

    End Sub

    Private Sub ServerGeneralControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        If (Not m_ControlLoaded) Then
            ' happens before child controls are loaded

            g_WPFThemes.SetControlToTheme(CType(Me, Control), Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(Me.panelCredentials, Nothing, Nothing, Nothing, True, True, False)

            m_ControlLoaded = True
        End If

        ' Sits outside the guard, so focus moves to the login name every time the control loads,
        ' not just the first.
        txtLoginName.Focus()
    End Sub

    Private Sub txtPassword_PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtPassword.PasswordChanged
        Dim lWasEntered As Integer

        Try
            lWasEntered = cSPI.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Normal)


            ' A null DataContext is skipped. A non-null value that is not a ServerItem makes CType
            ' throw, and the Catch below reports it.
            If (DataContext IsNot Nothing) Then
                Dim lServerItem = CType(DataContext, ServerItem)

                If txtPassword.Password <> DummyPassword Then
                    lServerItem.AgentReg2C = txtPassword.Password
                End If

            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, CType(Me, ContentControl), "", "")
        Finally
            ' In Finally so the exit trace pairs with the enter trace even when the body throws.
            cSPI.MELRADEXExit(lWasEntered)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same placeholder rule as the first box but writes AgentReg2C2, and has no
    ''' tracing or exception handler.
    ''' </summary>
    Private Sub txtPassword2_PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtPassword2.PasswordChanged
        If (DataContext IsNot Nothing) Then
            Dim lServerItem = CType(DataContext, ServerItem)

            If txtPassword2.Password <> DummyPassword Then
                lServerItem.AgentReg2C2 = txtPassword2.Password
            End If

        End If


    End Sub

    ''' <summary>
    ''' Handles both boxes, so typing after focus replaces the whole content, placeholder included,
    ''' instead of appending to it.
    ''' </summary>
    Private Sub txtPassword_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtPassword.GotFocus, txtPassword2.GotFocus
        CType(sender, PasswordBox).SelectAll()
    End Sub

    Private Sub btnTestConnections_Click(sender As Object, e As RoutedEventArgs) Handles btnTestConnections.Click
        Dim lWasEntered As Integer

        Try
            lWasEntered = cSPI.MELRADEXEnter(ModuleName & ".btnTestConnections_Click", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' Unlike the password handlers there is no null check, so a missing DataContext throws
            ' here and is reported through DebugNotify.
            Dim lServerItem = CType(DataContext, ServerItem)
            lServerItem.TestConnections()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, CType(Me, ContentControl), "", "")
        Finally
            cSPI.MELRADEXExit(lWasEntered)
        End Try
    End Sub

End Class
End Namespace
