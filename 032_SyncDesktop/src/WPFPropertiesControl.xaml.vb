' A WPF user control that hosts the pages of a wizard. Back and Next clicks set a direction on the
' shared WizardNavigation object, call DesktopObject.RunWizard for the new page content and show
' it in InnerContent. After each step, the control reads HasPrevious, HasNext and HasErrors from
' that same object to enable the buttons and change the Next caption. The data context captured at
' first load is kept so that pages can swap in DataContextOverride and later switch back.
' Finishing or cancelling hands control back through WizardFormObject.WizardCompleted.
Imports System.ComponentModel
Imports System.Windows
Imports Telerik.Windows.Controls
Imports LandaRia


Namespace SyncDesktop
Public Class WPFPropertiesControl : Inherits System.Windows.Controls.UserControl : Implements INotifyPropertyChanged
    Private Const ModuleName As String = "WPFPropertiesControl"

#Region "Member Variables"
    ''' <summary>
    ''' Shared navigation state: each handler writes NextOperation before calling RunWizard and
    ''' reads the page flags after it.
    ''' </summary>
    Private m_WizNav As WizardNavigation = Nothing
    Private m_WizFormObj As WizardForm = Nothing
    Private m_DesktopObject As TreeObjectItem = Nothing
    ''' <summary>
    ''' Guards the Loaded handler, since WPF can raise Loaded more than once for the same control.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False
    ''' <summary>
    ''' The DataContext the control had on its first Loaded event, before any page override was
    ''' applied.
    ''' </summary>
    Private m_SavedDataContext As Object = Nothing
#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' A null or empty property name is dropped without raising the event.
    ''' </summary>
    Private Sub RaisePropertyChanged(PropertyName As String)
        If Not String.IsNullOrEmpty(PropertyName) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End If
    End Sub

#Region "Properties"

    Public Property WizNav As WizardNavigation
        Get
            Return m_WizNav
        End Get
        Set(value As WizardNavigation)
            m_WizNav = value
        End Set
    End Property

    Public Property WizardFormObject As WizardForm
        Get
            Return m_WizFormObj
        End Get
        Set(value As WizardForm)
            m_WizFormObj = value
        End Set
    End Property

    Public Property DesktopObject As TreeObjectItem
        Get
            Return m_DesktopObject
        End Get
        Set(value As TreeObjectItem)
            m_DesktopObject = value
        End Set
    End Property
#End Region


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        CancelWizard()
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        ' The Enter handle is paired with MELRADEXExit in Finally, so the exit call runs even when
        ' a step throws.
        Dim MELRADEXMethod As Integer = cSPI.MELRADEXEnter(ModuleName & ".btnBack_Click", MELRADEXBase.EnterExitTraceLevels.extlMethod)
        Try
            ' Going back always leaves a page ahead, so this undoes caption 3205, which is set
            ' once the last page is reached.
            btnNext.Content = SPI_Msg(3206)
            m_WizNav.NextOperation = WizardNavigation.Direction.GoToPrevious
            ' Unlike Next, the content is replaced without checking HasErrors.
            InnerContent.Content = DesktopObject.RunWizard(m_WizNav)

            ' The override is applied only if it is a different object from the saved context.
            ' With no override, InnerContent reverts to the saved context and the busy indicator's
            ' context is cleared. Example: page 2 sets override O, and going back to page 1 (no
            ' override) restores the saved context.
            If m_WizNav.DataContextOverride IsNot Nothing AndAlso m_WizNav.DataContextOverride IsNot m_SavedDataContext Then
                Me.InnerContent.DataContext = m_WizNav.DataContextOverride
                Me.WizardFormObject.BusyIndicator.DataContext = m_WizNav.DataContextOverride
            ElseIf Me.InnerContent.DataContext IsNot m_SavedDataContext Then
                Me.InnerContent.DataContext = m_SavedDataContext
                Me.WizardFormObject.BusyIndicator.DataContext = Nothing
            End If

            If m_WizNav.HasPrevious = False Then
                btnBack.IsEnabled = False
            Else
                btnBack.IsEnabled = True
            End If
            If m_WizNav.HasNext = True Then
                btnNext.IsEnabled = True
            Else
                btnNext.IsEnabled = False
            End If

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(MELRADEXMethod)
        End Try
    End Sub
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        Dim MELRADEXMethod As Integer = cSPI.MELRADEXEnter(ModuleName & ".btnNext_Click", MELRADEXBase.EnterExitTraceLevels.extlMethod)
        Try
            Dim NewContent As Object
            ' Focus moves to Next before RunWizard reads the page.
            Me.btnNext.Focus()
            ' On the last page, the same button means Finish.
            If m_WizNav.HasNext Then
                m_WizNav.NextOperation = WizardNavigation.Direction.GoToNext
            Else
                m_WizNav.NextOperation = WizardNavigation.Direction.Finish
            End If

            NewContent = DesktopObject.RunWizard(m_WizNav)
            ' If RunWizard reports errors, the current page stays on screen and its data contexts
            ' are left unchanged.
            If Not m_WizNav.HasErrors Then
                InnerContent.Content = NewContent
                If m_WizNav.DataContextOverride IsNot Nothing AndAlso m_WizNav.DataContextOverride IsNot m_SavedDataContext Then
                    Me.InnerContent.DataContext = m_WizNav.DataContextOverride
                    Me.WizardFormObject.BusyIndicator.DataContext = m_WizNav.DataContextOverride
                ElseIf Me.InnerContent.DataContext IsNot m_SavedDataContext Then
                    Me.InnerContent.DataContext = m_SavedDataContext
                    Me.WizardFormObject.BusyIndicator.DataContext = Nothing
                End If
            End If
            ' A Finish with errors falls through to the else branch, so the wizard stays open and
            ' only the buttons are updated.
            If m_WizNav.NextOperation = WizardNavigation.Direction.Finish AndAlso Not m_WizNav.HasErrors Then
                WizardFormObject.WizardCompleted(False)
            Else
                ' Only the caption changes here. btnNext.IsEnabled is left as it was.
                If m_WizNav.HasNext = False Then
                    btnNext.Content = SPI_Msg(3205)
                End If
                If m_WizNav.HasPrevious = True Then
                    btnBack.IsEnabled = True
                Else
                    btnBack.IsEnabled = False
                End If
            End If
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(MELRADEXMethod)
        End Try
    End Sub

    Private Sub WPFPropertiesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_ControlLoaded = False Then
            ' Captured once, before any page override can replace it.
            m_SavedDataContext = Me.DataContext
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage, , , , True, True, False)
            m_ControlLoaded = True

            If m_WizNav IsNot Nothing Then
                If m_WizNav.HasNext Then
                    btnNext.IsEnabled = True
                    ' On first load, the override is applied only when a next page exists. A
                    ' single-page wizard just gets caption 3205.
                    If m_WizNav.DataContextOverride IsNot Nothing Then
                        Me.InnerContent.DataContext = m_WizNav.DataContextOverride
                        Me.WizardFormObject.BusyIndicator.DataContext = m_WizNav.DataContextOverride
                    End If
                Else
                    btnNext.Content = SPI_Msg(3205)
                End If
            End If
        End If
    End Sub

    Public Sub CancelWizard()
        ' Declared outside Try so that Finally can use it; if Enter throws, the value stays 0.
        Dim MELRADEXMethod As Integer
        Try
            MELRADEXMethod = cSPI.MELRADEXEnter(ModuleName & ".CancelWizard", MELRADEXBase.EnterExitTraceLevels.extlMethod)
            'Restore Cancel Handling and other changes
            If Me.DataContext Is Nothing Then
                Return
            End If

            ' Order: discard updates first, then run the Cancel step, then report completion with
            ' True.
            DesktopObject.CancelUpdates()
            m_WizNav.NextOperation = WizardNavigation.Direction.Cancel
            DesktopObject.RunWizard(m_WizNav)
            WizardFormObject.WizardCompleted(True)
        Catch ex As Exception
            ' Errors here go to DebugNotify rather than SPI_AssertNotify, as in the button
            ' handlers.
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cSPI.MELRADEXExit(MELRADEXMethod)
        End Try
    End Sub
End Class
End Namespace
