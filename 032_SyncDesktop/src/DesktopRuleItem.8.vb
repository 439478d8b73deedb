' Adds small nested data types for rule types and archive rules. Adds PossibleDest, which presents
' one candidate destination path, or the "any root path" choice when its path is Nothing, to
' checkbox bindings. Adds SetTabVisibility, which shows or collapses property tabs according to
' the rule method. PossibleDest reads and writes both its parent rule's AllDestinations flag and
' the path's IsDestination flag, so checking a single path first takes the rule out of
' all-destinations mode. SetTabVisibility then queues change notifications on the main window
' dispatcher so the source bindings refresh after the tabs change.
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.ComponentModel
Imports System.Reflection
Imports SyncCommonLib.SyncVersionAddition
Imports ZendaTec

Namespace SyncDesktop
Partial Public Class DesktopRuleItem
    Inherits TreeObjectItem

    ''' <summary>
    ''' Plain holder pairing a rule's name and number with its description text.
    ''' </summary>
    Public Class RuleType
        Public Property RuleName As String
        Public Property RuleTypeNumber As Int32
        Public Property Description As String
    End Class

    Public Class PossibleDest
        Implements ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Shared with every other PossibleDest of the same rule, so one row's setter changes what
        ''' the other rows' IsChecked getters return.
        ''' </summary>
        Private m_ParentRule As DesktopRuleItem
        Private m_RulePath As RulePathItem

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' DestPath may be Nothing; that instance then stands for the "any root path" row and works
        ''' on the parent's AllDestinations flag instead of a path.
        ''' </summary>
        Public Sub New(ParentRule As DesktopRuleItem, DestPath As RulePathItem)
            m_ParentRule = ParentRule
            m_RulePath = DestPath
        End Sub
        Public ReadOnly Property PropTypeImage As Controls.Viewbox
            Get
                Dim retval As Controls.Viewbox = Nothing
                If m_RulePath IsNot Nothing AndAlso m_RulePath.RootPath IsNot Nothing Then
                    retval = m_RulePath.RootPath.PropTypeImage
                End If

                Return retval
            End Get
        End Property
        Public ReadOnly Property AgentName As String
            Get
                If m_RulePath Is Nothing Then
                    Return ""
                End If

                Return m_RulePath.AgentName
            End Get
        End Property
        Public ReadOnly Property RootPathName As String
            Get
                If m_RulePath Is Nothing Then
                    Return SPICommonSource.SPI_Msg(6342)  ' Any Root Path
                End If

                Return m_RulePath.RootPathName
            End Get
        End Property
        ''' <summary>
        ''' With AllDestinations True, the "any" row reads checked and every specific row reads
        ''' unchecked, even a path whose IsDestination is True; with it False, a row is checked only
        ''' when its path is a destination.
        ''' </summary>
        Public Property IsChecked As Boolean
            Get
                If m_RulePath Is Nothing Then
                    Return m_ParentRule.AllDestinations
                End If

                Return m_ParentRule.AllDestinations = False AndAlso m_RulePath.IsDestination
            End Get
            Set(value As Boolean)
                If m_RulePath Is Nothing Then
                    '  Nothing means they checked Any Root Path
                    m_ParentRule.AllDestinations = value
                Else
                    ' Choosing a specific path while the rule targets all destinations first calls
                    ' ClearAllDestinations, and only then sets this path's flag.
                    If m_ParentRule.AllDestinations Then
                        m_ParentRule.ClearAllDestinations()
                    End If
                    m_RulePath.IsDestination = value
                End If
                ' The notification is raised for this row only.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
            End Set
        End Property
        ''' <summary>
        ''' Unlike IsChecked, this reads and writes the path flag directly and ignores
        ''' AllDestinations; on the "any" row the set does nothing but still raises the IsChecked
        ''' notification.
        ''' </summary>
        Public Property IsDestination As Boolean
            Get
                Dim retval As Boolean = False
                If m_RulePath IsNot Nothing Then
                    retval = m_RulePath.IsDestination
                End If
                Return retval
            End Get
            Set(value As Boolean)
                If m_RulePath IsNot Nothing Then
                    m_RulePath.IsDestination = value
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The tabs are left as they are in wizard mode.
    ''' </summary>
    Public Sub SetTabVisibility()
        Try
            '  Make all tabs visible
            If AsWizard Then Exit Sub

            ' Handle returned by the enter trace and handed back to MELRADEXExit in the Finally
            ' block, so the exit is logged even when the loop throws.
            Dim Tracer As Integer
            Try
                Tracer = cSPI.MELRADEXEnter(ModuleName & "." & _
                           System.Reflection.MethodBase.GetCurrentMethod().Name, CType(1, LandaRia.MELRADEXBase.EnterExitTraceLevels))

                ' Tabs whose Uid starts with one of the three prefixes are collapsed for rule
                ' methods 7 and 8 and shown for any other method; every other tab is always made
                ' visible.
                For Each itm As Telerik.Windows.Controls.RadTabItem In g_MainWindow.ctlSureSyncUI.PropControl.TabControl.Items.Cast(Of Telerik.Windows.Controls.RadTabItem)()
                    '  These get put back on the Copy Rule tab
                    If itm.Uid.StartsWith("RuleCopySecurity") OrElse _
                            itm.Uid.StartsWith("RuleOpenFiles") OrElse _
                            itm.Uid.StartsWith("RuleOptions") Then
                        Select Case m_RuleMethod
                            Case 7, 8
                                '  These methods shouldn't show these tabs
                                itm.Visibility = Visibility.Collapsed
                            Case Else
                                itm.Visibility = Visibility.Visible
                        End Select
                    Else
                        itm.Visibility = Visibility.Visible
                    End If
                Next

                If cSPI.cMELRADEXLog.LogIsActive Then
                    If SelectedSourceRoot Is Nothing Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.SetTabVisibility SelectedSourceRoot=Nothing", ModuleName), True, True)
                    Else
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.SetTabVisibility SelectedSourceRoot={1}", ModuleName, SelectedSourceRoot.ObjectName), True, True)
                    End If
                End If

                ' BeginInvoke queues this work instead of running it now, so the logged
                ' SelectedSourceRoot and the two notifications reflect the state when the
                ' dispatcher gets to them.
                g_MainWindow.Dispatcher.BeginInvoke(Sub()
                                                        If cSPI.cMELRADEXLog.LogIsActive Then
                                                            If SelectedSourceRoot Is Nothing Then
                                                                cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.Dispatcher SelectedSourceRoot=Nothing", ModuleName), True, True)
                                                            Else
                                                                cSPI.cMELRADEXLog.InsertMsg(String.Format("{0}.Dispatcher SelectedSourceRoot={1}", ModuleName, SelectedSourceRoot.ObjectName), True, True)
                                                            End If
                                                        End If

                                                        OnPropertyChanged("PossibleMultiWaySources", True, False)
                                                        OnPropertyChanged("SelectedSourceRoot", True, False)
                                                    End Sub)
            Catch ex As Exception
                ' Errors inside the traced block are reported and swallowed here; only failures
                ' outside it reach the outer handler, which reports them and rethrows.
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                cSPI.MELRADEXExit(Tracer)
            End Try
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Plain holder pairing an archive rule's id with its display name.
    ''' </summary>
    Public Class ArchiveRule
        Public Property ArchiveRuleId As Guid
        Public Property ArchiveRuleName As String
    End Class
End Class
End Namespace
