' Holds the general application settings (UI theme, whether a one-hour time difference counts as
' equal, the preview prompt and the trial run folder) as an editable tree item. The constructor
' and SetOriginalValues load the current values from their stores (the theme service, the control
' table and the cached sync options) and snapshot them as originals, clearing any pending changes.
' Property setters raise change notifications through the base class. ApplyUpdates validates,
' writes back each property named in m_ChangedHash to the store it was read from, then reloads.
' CancelUpdates discards edits by reloading.
Imports System.ComponentModel
Imports System.IO
Imports LandaRia
Imports GalbeTec
Imports SyncSQLDBLib
Namespace SyncDesktop
    Public Class GeneralOptions
        Inherits TreeObjectItem
        Private Const ModuleName As String = "GeneralOptions"
        ''' <summary>
        ''' Built on the first read of Themes and reused afterward.
        ''' </summary>
        Private m_Themes As SortedDictionary(Of String, String)
        ''' <summary>
        ''' An empty string stands for the default theme, both here and when ApplyUpdates compares
        ''' against the active theme.
        ''' </summary>
        Private m_SelectedTheme As String = ""

        Private m_OneHourDifferentialEqual As Boolean = True

        Private m_PreviewPrompt As Boolean = False

        ''' <summary>
        ''' Kept without surrounding spaces; empty means no trial run folder is set.
        ''' </summary>
        Private m_TrialRunFolder As String = ""

        Public Sub New()
            MyBase.New()
            ' Loads the stored settings and records them as originals, so a new object starts with
            ' an empty change list.
            SetOriginalValues()
        End Sub

        Public Property SelectedTheme() As String
            Get
                Return m_SelectedTheme
            End Get
            Set(value As String)
                ' Compares the trimmed value, so setting " Blue " while "Blue" is held raises no
                ' notification.
                If Trim(value) <> m_SelectedTheme Then
                    m_SelectedTheme = Trim(value)
                    MyBase.OnPropertyChanged("SelectedTheme")
                End If
            End Set
        End Property

        Public Property OneHourDifferentialEqual() As Boolean
            Get
                Return m_OneHourDifferentialEqual
            End Get
            Set(value As Boolean)
                ' Unlike SelectedTheme, this raises a notification even when the value is
                ' unchanged.
                m_OneHourDifferentialEqual = value
                MyBase.OnPropertyChanged("OneHourDifferentialEqual")
            End Set
        End Property

        Public Property PreviewPrompt() As Boolean
            Get
                Return m_PreviewPrompt
            End Get
            Set(value As Boolean)
                m_PreviewPrompt = value
                MyBase.OnPropertyChanged("PreviewPrompt")
            End Set
        End Property

        ''' <summary>
        ''' When set, stores the trial run folder without surrounding spaces.
        ''' </summary>
        Public Property TrialRunFolder() As String
            Get
                Return m_TrialRunFolder
            End Get
            Set(value As String)
                value = Trim(value)
                m_TrialRunFolder = Trim(value)
                ' No path checks happen here; ValidateProperty does them when ApplyUpdates runs.
                OnPropertyChanged("TrialRunFolder")
            End Set
        End Property


        Public ReadOnly Property Themes() As SortedDictionary(Of String, String)
            Get
                If m_Themes Is Nothing Then
                    ' Copies the shared theme table, so the removals below leave WPFTheme.Themes
                    ' itself unchanged.
                    m_Themes = New SortedDictionary(Of String, String)(WPFTheme.Themes)
                    'Remove the dummy themes
                    m_Themes.Remove("modern")
                    ' Remove returns False for a missing key instead of throwing, so either name
                    ' may be absent.
                    m_Themes.Remove("windows8touch")
                End If
                Return m_Themes
            End Get
        End Property

        ''' <summary>
        ''' Validates first and stops with an alert if anything is in error; otherwise saves each
        ''' changed property to its own store.
        ''' </summary>
        Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
            Const thisMethod As String = "GeneralOptions.ApplyUpdates"
            Dim entEnter As Integer
            Dim SyncOptionsChanged As Boolean = False
            Try
                ' The returned value goes back to MELRADEXExit in Finally, so every exit path
                ' pairs the two calls.
                entEnter = cSPI.MELRADEXEnter(thisMethod)

                'Validate the input information
                ValidateInput(UIPropertyTabs.None)

                'No need to set error - that is done in the propertychanged event

                If HasErrors Then
                    ' Shows the save-failed message, then the collected error text on a new line.
                    g_WPFThemes.DisplayAlert(String.Format("{0}{1}{2}", SPI_Msg(SPIMsg.eSyncDesktopMsg.SaveNotSuccessful), vbCrLf, [Error]))
                    RaisePropChngOnChangedPropertyErrors()
                    ' Nothing has been written yet, and the pending edits are kept.
                    Exit Sub
                End If

                ' Each name is handled on its own; only PreviewPrompt sets a flag that is acted on
                ' after the loop.
                For Each vPropName As String In m_ChangedHash.Keys
                    Select Case vPropName
                        Case "SelectedTheme"
                            ' Normalized the same way as m_SelectedTheme: if the default theme is
                            ' active and still selected, both are "" and nothing is saved.
                            Dim currentTheme As String = If(WPFTheme.IsDefaultTheme, "", WPFTheme.ThemeName)

                            'does the original and new string match/equate?
                            If m_SelectedTheme.Equals(currentTheme) Then
                                ' Skips both the save and the logoff alert when the selection
                                ' matches the active theme.
                                Continue For
                            End If

                            'Save the theme selection.
                            g_WPFThemes.SaveThemeChange(m_SelectedTheme)
                            g_WPFThemes.DisplayAlert(SPI_Msg(SPIMsg.eSyncDesktopMsg.ChangeUILogoff))
                        Case "OneHourDifferentialEqual"
                            ' Written under the same control key that SetOriginalValues reads
                            ' back.
                            cSyncDBAccess.ControlValueSet("1HrDifferential", m_OneHourDifferentialEqual)
                        Case "TrialRunFolder"
                            'Trial run folder should end in "\" appended by the user
                            m_TrialRunFolder = cSPI.MELRADEX_BackslashAtEnd(Trim(TrialRunFolder), "\")
                            'If they gave us "\" then make it empty
                            If TrialRunFolder = "\" Then m_TrialRunFolder = ""
                            ' SetOriginalValues reads this key after the save, so the form then
                            ' shows the normalized value.
                            cSyncDBAccess.ControlValueSet("TrialRunFolder", m_TrialRunFolder)
                        Case "PreviewPrompt"
                            ' Only the cached option is updated here; the flag makes
                            ' SyncOptionsSet run once after the loop.
                            cSyncCommon.optPreviewPrompt = PreviewPrompt
                            SyncOptionsChanged = True
                    End Select
                Next

                'if options changed then save cached options
                If SyncOptionsChanged Then cSyncCommon.SyncOptionsSet()

            Catch ex As Exception
                ' Reported and rethrown; the Finally block still runs first.
                Globals.g_WPFThemes.DebugNotify(ex)
                Throw
            Finally
                ' This runs on success, on validation failure and on exception. Unless validation
                ' failed, the object afterward holds the stored values and has no pending changes.
                If Not HasErrors Then SetOriginalValues()
                'Raise the Has changes event.
                RaiseHasChanges()
                cSPI.MELRADEXExit(entEnter)
            End Try
        End Sub

        Public Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As TreeObjectItem.UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)
            'We don't change the database with this object
        End Sub

        Public Overrides Sub CancelUpdates()
            Try
                ' Reloads from the stores after the base cancel, discarding pending edits; errors
                ' are reported but not rethrown, unlike ApplyUpdates.
                MyBase.CancelUpdates()
                SetOriginalValues()
            Catch ex As Exception
                Globals.g_WPFThemes.DebugNotify(ex)
            End Try
        End Sub

        Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
            ' These tree-item operations do not apply to the options object and throw if called.
            Throw New NotSupportedException()
        End Function

        Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' RaiseChangeEvents is passed through to each CacheOriginalPropertyValue call.
        ''' </summary>
        Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
            Const thisMethod As String = "GeneralOptions.SetOriginalValues"
            Dim entEnter As Integer
            Try
                entEnter = cSPI.MELRADEXEnter(thisMethod)
                ' Both hashes are cleared first, so no change recorded before the reload survives
                ' it.
                m_OriginalHash.Clear()
                m_ChangedHash.Clear()
                m_SelectedTheme = WPFTheme.ThemeName
                ' The default theme is held as "" to match the comparison in ApplyUpdates.
                If WPFTheme.IsDefaultTheme Then
                    m_SelectedTheme = ""
                End If
                Me.CacheOriginalPropertyValue("SelectedTheme", RaiseChangeEvents)

                ' True is passed as the second argument, matching the field's initializer.
                m_OneHourDifferentialEqual = cSyncDBAccess.ControlValueGet("1HrDifferential", True)
                Me.CacheOriginalPropertyValue("OneHourDifferentialEqual", RaiseChangeEvents)

                m_TrialRunFolder = cSyncDBAccess.ControlValueGet("TrialRunFolder", "")
                Me.CacheOriginalPropertyValue("TrialRunFolder", RaiseChangeEvents)

                ' Read from the cached sync options rather than the control table, the same place
                ' ApplyUpdates writes it.
                m_PreviewPrompt = cSyncCommon.optPreviewPrompt
                CacheOriginalPropertyValue("PreviewPrompt", RaiseChangeEvents)

            Catch ex As Exception
                Globals.g_WPFThemes.DebugNotify(ex)
                Throw
            Finally
                cSPI.MELRADEXExit(entEnter)
            End Try
        End Sub

        Public Overrides Function UpdateFolderItem(ByVal ArgClass As ZendaTec.ObjectChange) As TreeObjectItem
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' ApplyUpdates passes UIPropertyTabs.None, so the folder check runs on save; any other tab
        ''' value checks nothing.
        ''' </summary>
        Public Overrides Sub ValidateInput(ByVal TabType As UIPropertyTabs)
            'Make sure critical fields that have to be present has data
            If TabType = UIPropertyTabs.None Then
                ValidateProperty("TrialRunFolder")
            End If
        End Sub

        Protected Overrides Sub ValidateProperty(ByVal PropName As String)
            If PropName = "TrialRunFolder" Then
                ' Clears the previous error first, so a corrected path stops being flagged.
                MyBase.UpdatePropertyError(PropName, "")
                ' An empty folder is valid and skips every check.
                If Len(TrialRunFolder) > 0 Then
                    Try
                        'The trial run folder must be a full path that includes a local drive letter.
                        If Not System.IO.Path.IsPathRooted(TrialRunFolder) Then
                            MyBase.UpdatePropertyError(PropName, "Your trial run folder path is invalid. ")
                            Exit Sub
                        End If
                        ' "C:\Trial" passes; "\\server\share" fails because its second character
                        ' is "\"; a one-character path such as "\" stops at the length test before
                        ' Substring can throw.
                        If Len(TrialRunFolder) < 2 OrElse TrialRunFolder.Substring(1, 1) <> ":" Then
                            MyBase.UpdatePropertyError(PropName, "The trial run folder path must reference a local drive letter, as viewed by the job. ")
                            Exit Sub
                        End If
                        ' The result is discarded; the call matters only for the exception a
                        ' malformed path raises, which is caught below.
                        Dim vFile As String = System.IO.Path.GetFullPath(TrialRunFolder)
                    Catch ex As Exception
                        ' The exception's message follows the general error on a new line.
                        MyBase.UpdatePropertyError(PropName, "Your trial run folder path is invalid. " & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                    End Try
                End If
            End If
        End Sub

    End Class
End Namespace
