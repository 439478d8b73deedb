' Declares, inside the ribbon window class, a three-member enumeration of tab kinds.
Imports Telerik.Windows.Controls

Namespace SyncDesktop
Partial Public Class MainWindow
    Inherits RadRibbonWindow

#Region "Synce SQL Form"
#End Region

    ''' <summary>
    ''' Members start at 1, so an unassigned variable's default of 0 matches none.
    ''' </summary>
    Public Enum SelectedTabType
        SureSync = 1
        SQLProtection = 2
        SyncEndpoint = 3
    End Enum
End Class
End Namespace
