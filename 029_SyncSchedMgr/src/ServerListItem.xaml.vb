' Provides the row model and status-image converter for server lists. ServerListItem wraps a
' MELRADEXServerItem together with a display name and a service status. It raises PropertyChanged
' when either of these is set, so bound controls refresh. ServerListImageConverter maps a
' ServiceControllerStatus to one of the application's scheduler bitmaps and works in one direction
' only.
Imports System.ComponentModel
Imports System.Globalization
Imports System.ServiceProcess
Imports System.Windows.Data
Imports QuaroTo

Namespace SyncSchedMgr
Public Class ServerListItem
    Implements INotifyPropertyChanged

#Region "Variables"

    Private m_DisplayName As String = ""
    ''' <summary>
    ''' Starts at 0, which is not a defined ServiceControllerStatus member, so a new item is drawn
    ''' with the "SchedulerUnknown" image by the converter's Case Else.
    ''' </summary>
    Private m_Status As ServiceProcess.ServiceControllerStatus

#End Region

#Region "Public Properties"

    Public Property DisplayName As String
        Get
            Return Me.m_DisplayName
        End Get
        Set(value As String)
            Me.m_DisplayName = value
            ' The event is raised on every set, even when the value is unchanged.
            OnPropertyChanged("DisplayName")
        End Set
    End Property

    Public Property Status As ServiceProcess.ServiceControllerStatus
        Get
            Return m_Status
        End Get
        Set(value As ServiceProcess.ServiceControllerStatus)
            m_Status = value
            OnPropertyChanged("Status")
        End Set
    End Property

    ''' <summary>
    ''' An auto-property with no notification, so replacing Server does not refresh bindings.
    ''' </summary>
    Public Property Server As MELRADEXServerItem

#End Region

#Region "Private and protected Methods"

    Private Sub OnPropertyChanged(propname As String)
        ' RaiseEvent does nothing when no handler is attached.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
    End Sub

#End Region

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


#End Region
End Class

Public Class ServerListImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object,
                            culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Convert = Nothing
            If value Is Nothing Then Exit Function
            ' CInt accepts either the boxed enum or an integer, so 4 maps to Running. A
            ' non-numeric value or a missing resource throws, and the Catch then returns Nothing.
            Select Case CType(CInt(value), System.ServiceProcess.ServiceControllerStatus)
                ' All four pending states share the unknown image with any value outside the enum.
                Case System.ServiceProcess.ServiceControllerStatus.StartPending,
                     System.ServiceProcess.ServiceControllerStatus.StopPending,
                     System.ServiceProcess.ServiceControllerStatus.ContinuePending,
                     System.ServiceProcess.ServiceControllerStatus.PausePending
                    Convert = DirectCast(System.Windows.Application.Current.Resources("SchedulerUnknown"), System.Windows.Media.Imaging.BitmapImage)
                Case System.ServiceProcess.ServiceControllerStatus.Paused
                    Convert = DirectCast(System.Windows.Application.Current.Resources("SchedulerPaused"), System.Windows.Media.Imaging.BitmapImage)
                Case System.ServiceProcess.ServiceControllerStatus.Running
                    Convert = DirectCast(System.Windows.Application.Current.Resources("SchedulerRunning"), System.Windows.Media.Imaging.BitmapImage)
                Case System.ServiceProcess.ServiceControllerStatus.Stopped
                    Convert = DirectCast(System.Windows.Application.Current.Resources("SchedulerStopped"), System.Windows.Media.Imaging.BitmapImage)
                Case Else
                    Convert = DirectCast(System.Windows.Application.Current.Resources("SchedulerUnknown"), System.Windows.Media.Imaging.BitmapImage)
            End Select

        Catch ex As Exception
            Convert = Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object,
                                culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The binding is display-only; any attempt to write back through this converter throws.
        Throw New NotSupportedException

    End Function

End Class
End Namespace
