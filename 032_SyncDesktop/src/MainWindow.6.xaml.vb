Imports System.Windows.Controls.Primitives
Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports ElvaVo
Imports System.ComponentModel
Imports Telerik.Windows.Controls
Imports SyncLicenseLib

Namespace SyncDesktop

Partial Public Class MainWindow
    Inherits RadRibbonWindow
    Implements INotifyPropertyChanged

#Region "Ribbon Bar Buttons"

#End Region

#Region "Status Screens"
#End Region

End Class
End Namespace
