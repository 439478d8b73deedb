Imports System.Windows
Imports Telerik.Windows.Controls.RibbonView
Imports SyncPassedPropLib
Imports System.ServiceModel
Imports System.IO.Packaging
Imports LandaRia
Imports System.EnterpriseServices
Imports System.ServiceProcess

Namespace SyncDesktop
''' <summary>
''' State object passed between wizard steps. It holds no logic, so each caller decides what the
''' flags mean for it.
''' </summary>
Public Class WizardNavigation
    ''' <summary>
    ''' Start is the first member, so NextOperation on a new instance is Start until a caller sets
    ''' it.
    ''' </summary>
    Public Enum Direction
        Start
        GoToNext
        GoToPrevious
        Cancel
        Finish
    End Enum
    Public Property NextOperation As Direction
    Public Property HasNext As Boolean
    Public Property HasPrevious As Boolean
    Public Property HasErrors As Boolean

    ''' <summary>
    ''' Use this to set DataContextOverride when navigating to a sub wizard. DataContextOverride
    ''' Allow for a wizard page to change the main DataContext
    ''' </summary>
    Public Property DataContextOverride As TreeObjectItem

    Public Property SkipApplyUpdates As Boolean

    ''' <summary>
    ''' Like the other Boolean flags, this stays False until a caller sets it.
    ''' </summary>
    Public Property IsNestedWizard As Boolean

    ''' <summary>
    ''' Used to control the wizard form when nesting different wizard using DataContextOverride
    '''  Example:
    '''   1.  I'm in LicensedDevice
    '''   2.  Selected device creation, which switches over to an embed wizard form.
    '''   3.  After canceling the embed wizard I cannot call Close on the CurrentMainWizardform
    '''       because it is not created.  The current wizard form is no longer the main wizard form
    '''       since I've navigated to a embed wizard form.
    ''' </summary>
    Public Property WizardForm As WizardForm

End Class
End Namespace
