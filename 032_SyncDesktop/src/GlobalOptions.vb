' Backs the global options view as a fixed set of six tabs, each wrapping its own options object,
' built on first request with the general options tab marked selected. SelectedTab raises
' PropertyChanged so a bound view can follow which tab is current.
Imports System.ComponentModel
Imports SyncSQLDBLib
Namespace SyncDesktop
Public Class GlobalOptions
    Implements INotifyPropertyChanged

    Private Const ModuleName As String = "GlobalOptions"
    ''' <summary>
    ''' Filled once by the TabItems getter; the same tab and options objects are returned on every
    ''' later read.
    ''' </summary>
    Private m_TabItems As New List(Of PropTabItem)
    Private m_SelectedTab As PropTabItem = Nothing

    Public Property SelectedTab() As PropTabItem
        Get
            Return m_SelectedTab
        End Get
        Set(value As PropTabItem)
            ' Reference comparison: assigning the tab that is already selected raises no event.
            If value Is m_SelectedTab Then Exit Property
            m_SelectedTab = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedTab"))
        End Set
    End Property

    Public ReadOnly Property TabItems() As List(Of PropTabItem)
        Get
            Dim NewTabItem As PropTabItem
            ' Built only while empty, so repeated reads keep the existing options objects and
            ' their pending edits.
            If m_TabItems.Count = 0 Then
                NewTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalGeneralOptions)
                ' Constructing GeneralOptions loads its stored settings immediately.
                NewTabItem.MFTObject = New GeneralOptions()
                NewTabItem.IsSelected = True
                m_TabItems.Add(NewTabItem)

                NewTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalLoggingOptions)
                NewTabItem.MFTObject = New LoggingOptions()
                m_TabItems.Add(NewTabItem)

                NewTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalAlertOptions)
                NewTabItem.MFTObject = New AlertOptions()
                m_TabItems.Add(NewTabItem)

                NewTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalSchedulerOptions)
                NewTabItem.MFTObject = New SchedulerOptions()
                m_TabItems.Add(NewTabItem)

                NewTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalPriorityOptions)
                NewTabItem.MFTObject = New PriorityOptions()
                m_TabItems.Add(NewTabItem)

                NewTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalFtpOptions)
                NewTabItem.MFTObject = New FtpOptions()
                m_TabItems.Add(NewTabItem)
            End If
            Return m_TabItems
        End Get
    End Property

    'Implements INotifyPropertyChanged.
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class

End Namespace
