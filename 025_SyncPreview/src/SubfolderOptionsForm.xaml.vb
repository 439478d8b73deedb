' A WPF dialog that asks how subfolders should be handled for a given override action and stores
' the answer in shared cSyncPreview state. GetUserResponse picks the option labels from message
' numbers based on the action, shows the window modally, and returns True only when OK closes it.
' Each Checked handler writes a SubFolderMethods value straight into cSyncPreview.m_SubMethod, so
' the last option checked before closing is the one that stays; Cancel resets it to DontProcess.
' Every handler wraps its work in trace enter/exit calls and passes exceptions to DebugNotify
' instead of letting them propagate.
Imports System.ComponentModel
Imports System.Windows
Imports GalbeTec

Namespace SyncPreview
Public Class SubfolderOptionsForm
    Implements INotifyPropertyChanged

#Region "Data"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Const ModuleName As String = "SubfolderOptionsForm"

    Private m_DoNotDoItText As String = ""
    Private m_DoItText As String = ""
    Private m_AskText As String = ""
#End Region

#Region "Properties and Events"
    ''' <summary>
    ''' Raises PropertyChanged with the given name, which lets WPF bindings on the three label texts
    ''' refresh; the string must match the property name exactly or the bound text will not update.
    ''' </summary>
    Private Sub FormPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property DoNotDoItText As String
        Get
            Return m_DoNotDoItText
        End Get
        Set
            m_DoNotDoItText = Value
            FormPropertyChanged("DoNotDoItText")
        End Set
    End Property

    Public Property DoItText As String
        Get
            Return m_DoItText
        End Get
        Set
            m_DoItText = Value
            FormPropertyChanged("DoItText")
        End Set
    End Property

    Public Property AskText As String
        Get
            Return m_AskText
        End Get
        Set
            m_AskText = Value
            FormPropertyChanged("AskText")
        End Set
    End Property
#End Region

#Region "Form and Control Events"
    Private Sub SubfolderOptions_GotFocus(sender As Object, e As RoutedEventArgs)
        Const ThisMethod As String = ModuleName & ".SubfolderOptions_GotFocus"
        Dim ThisTraceLevel As Integer

        Try
            ThisTraceLevel = cSPI.MELRADEXEnter(ThisMethod)

            ' Sets the shared help topic while this dialog has focus, so a help request opens this
            ' dialog's topic.
            cSyncPreview.m_HelpTopicId = "85"

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.MELRADEXExit(ThisTraceLevel)

        End Try

    End Sub

    Private Sub DoNotDoIt_Checked(sender As Object, e As RoutedEventArgs)
        Const ThisMethod As String = ModuleName & ".DoNotDoIt_Checked"
        Dim ThisTraceLevel As Integer

        Try
            ThisTraceLevel = cSPI.MELRADEXEnter(ThisMethod)

            ' Stored immediately on check rather than on OK, so the shared setting changes even
            ' before the user confirms.
            cSyncPreview.m_SubMethod = SyncPreview.SubFolderMethods.DontProcess

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.MELRADEXExit(ThisTraceLevel)

        End Try

    End Sub

    Private Sub DoIt_Checked(sender As Object, e As RoutedEventArgs)
        Const ThisMethod As String = ModuleName & ".DoIt_Checked"
        Dim ThisTraceLevel As Integer

        Try
            ThisTraceLevel = cSPI.MELRADEXEnter(ThisMethod)

            cSyncPreview.m_SubMethod = SyncPreview.SubFolderMethods.ProcessAll

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.MELRADEXExit(ThisTraceLevel)

        End Try

    End Sub

    Private Sub Ask_Checked(sender As Object, e As RoutedEventArgs)
        Const ThisMethod As String = ModuleName & ".Ask_Checked"
        Dim ThisTraceLevel As Integer

        Try
            ThisTraceLevel = cSPI.MELRADEXEnter(ThisMethod)

            cSyncPreview.m_SubMethod = SyncPreview.SubFolderMethods.AskUser

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.MELRADEXExit(ThisTraceLevel)

        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Const ThisMethod As String = ModuleName & ".btnCancel_Click"
        Dim ThisTraceLevel As Integer

        Try
            ThisTraceLevel = cSPI.MELRADEXEnter(ThisMethod)

            ' Forces DontProcess so that an option checked before cancelling does not stay in
            ' effect.
            cSyncPreview.m_SubMethod = SyncPreview.SubFolderMethods.DontProcess

            ' Setting DialogResult on a modal window closes it and makes ShowDialog return False.
            DialogResult = False

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.MELRADEXExit(ThisTraceLevel)

        End Try

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Const ThisMethod As String = ModuleName & ".btnOK_Click"
        Dim ThisTraceLevel As Integer

        Try
            ThisTraceLevel = cSPI.MELRADEXEnter(ThisMethod)

            ' ShowDialog returns True; m_SubMethod keeps whatever value the Checked handlers last
            ' wrote.
            DialogResult = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.MELRADEXExit(ThisTraceLevel)

        End Try

    End Sub

    Friend Function GetUserResponse(Action As OverrideMethods) As Boolean
        Const ThisMethod As String = ModuleName & ".GetUserResponse"
        Dim ThisTraceLevel As Integer
        ' This local shadows the Window's DialogResult property and is the function's return
        ' value, False unless the dialog is accepted.
        Dim DialogResult As Boolean = False

        Try
            ThisTraceLevel = cSPI.MELRADEXEnter(ThisMethod)

            Select Case Action
                Case OverrideMethods.Delete
                    ' Delete skips the labels and the dialog entirely, so the function returns
                    ' False and m_SubMethod is left unchanged.
                    Exit Try
                Case OverrideMethods.Skip
                    DoItText = SPI_Msg(3560)
                    DoNotDoItText = SPI_Msg(3561)
                Case OverrideMethods.UndoOverride
                    DoItText = SPI_Msg(3562)
                    DoNotDoItText = SPI_Msg(3563)
                Case OverrideMethods.Compare
                    DoItText = SPI_Msg(3564)
                    DoNotDoItText = SPI_Msg(3561)
                ' Any action not listed above gets message 3565 for the "do it" label, with the
                ' same "don't" label as Skip and Compare.
                Case Else
                    DoItText = SPI_Msg(3565)
                    DoNotDoItText = SPI_Msg(3561)
            End Select

            AskText = SPI_Msg(5460)

            ' Cancel, or closing the window without OK, leaves ShowDialog False and skips setting
            ' the result.
            If Not Me.ShowDialog Then
                Exit Try

            End If

            DialogResult = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.MELRADEXExit(ThisTraceLevel)

        End Try

        ' True only when the dialog was shown and accepted; an exception along the way also leaves
        ' False.
        Return DialogResult

    End Function

    ''' <summary>
    ''' Theming is applied on Loaded, once the window's elements exist.
    ''' </summary>
    Private Sub SubfolderOptionsForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(SubfolderOptions,,,, True)

    End Sub

    Private Sub SubfolderOptionsForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Runs on every size change so a resized window is kept within the screen.
        WPFScreen.FitOntoScreen(Me, e)

    End Sub

#End Region

End Class
End Namespace
