' Small holder classes nested in SureSyncUI keep a job, an entity context, a rule, a root-path id
' or a change, so that methods without parameters can query or call into the UI using that stored
' state. An iu pairs a SureSyncEntities context with an iv, whose DesktopJobItem supplies the
' JobId. ix and iy reach that context and job through an iu, so its arn and aro must be set before
' their queries run. ja and jb pass a stored change or server item on to SureSyncUI methods.
Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports SyncSQLDBLib
Imports System.ComponentModel
Imports LandaRia
Imports System.Data.Entity
Imports SPIStdBaseWLib
Imports System.Windows.Controls
Imports SyncLicenseLib
Imports GalbeTec
Imports SPIEMailLib
Imports Telerik.Windows.Controls.GridView
Imports System.Windows.Documents
Imports System.Windows.Controls.Primitives
Imports System.Collections.Concurrent
Imports QuaroTo
Imports ZendaTec

Namespace SyncDesktop

Partial Public Class SureSyncUI
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged


#Region "Branch_iu_Lambda"
Partial Friend NotInheritable Class iu
    Public arn As SureSyncEntities
    Public aro As iv

    Friend Function art() As List(Of RelationRule)
        ' Reads the job's rules ordered by RuleNumber without change tracking, so edits to the
        ' returned entities are not saved through arn; aru returns the same rows tracked.
        Return (From r In arn.RelationRules.AsNoTracking() Where r.RelationId = aro.arv.JobId Order By r.RuleNumber Select r).ToList()
    End Function

    Friend Function aru() As List(Of RelationRule)
        Return (From r In arn.RelationRules Where r.RelationId = aro.arv.JobId Order By r.RuleNumber Select r).ToList()
    End Function
End Class
#End Region

#Region "Branch_iv_Lambda"
Friend NotInheritable Class iv
    Public arv As DesktopJobItem
    Public arw As iw

    ''' <summary>
    ''' Copies only arv from the source, leaving arw Nothing; a Nothing argument leaves both fields
    ''' unset.
    ''' </summary>
    Public Sub New(ByVal arg0 As iv)
        If arg0 IsNot Nothing Then
            arv = arg0.arv
        End If
    End Sub
End Class
#End Region

#Region "Branch_iw_Lambda"
Friend NotInheritable Class iw
    Public arx As String

    Public Sub New(ByVal arg0 As iw)
        If arg0 IsNot Nothing Then
            arx = arg0.arx
        End If
    End Sub
End Class
#End Region

#Region "Branch_ix_Lambda"
Friend NotInheritable Class ix
    Public ary As RelationRule
    Public arz As iu

    ''' <summary>
    ''' Copies ary but not arz, which must be assigned separately before asa is called.
    ''' </summary>
    Public Sub New(ByVal arg0 As ix)
        If arg0 IsNot Nothing Then
            ary = arg0.ary
        End If
    End Sub

    Friend Function asa() As List(Of RelationRulePath)
        ' Both RelationId and RuleNumber must match, so only paths of the stored rule within this
        ' job are returned.
        Return (From r In arz.arn.RelationRulePaths Where r.RelationId = arz.aro.arv.JobId AndAlso r.RuleNumber = ary.RuleNumber Select r).ToList()
    End Function
End Class
#End Region

#Region "Branch_iy_Lambda"
Friend NotInheritable Class iy
    Public asb As Guid
    Public asc As iu

    Public Sub New(ByVal arg0 As iy)
        If arg0 IsNot Nothing Then
            asb = arg0.asb
        End If
    End Sub

    Friend Function asd() As List(Of RelationRulePath)
        ' Selects this job's paths under the stored root path, whatever their rule number.
        Return (From r In asc.arn.RelationRulePaths Where r.RelationId = asc.aro.arv.JobId AndAlso r.RootPathId = asb Select r).ToList()
    End Function

    Friend Function ase(ByVal rp As RootPath) As Boolean
        Return (rp.RootPathId = asb)
    End Function
End Class
#End Region

#Region "Branch_ja_Lambda"
Friend NotInheritable Class ja
    Public ash As ObjectChange
    Public asi As SureSyncUI

    Public Sub New(ByVal arg0 As ja)
        If arg0 IsNot Nothing Then
            ash = arg0.ash
        End If
    End Sub

    Friend Sub asj()
        asi.StatusObjectChangeMain(ash)
    End Sub
End Class
#End Region

#Region "Branch_jb_Lambda"
Friend NotInheritable Class jb
    Public ask As MELRADEXServerItem
    Public asl As jc

    Public Sub New(ByVal arg0 As jb)
        If arg0 IsNot Nothing Then
            ask = arg0.ask
        End If
    End Sub

    ''' <summary>
    ''' Uses the flag held in the linked jc, so asl must be assigned before this runs.
    ''' </summary>
    Friend Sub asm()
        asl.aso.TestSchedulerStatus(ask, asl.asn)
    End Sub
End Class
#End Region

#Region "Branch_jc_Lambda"
Friend NotInheritable Class jc
    Public asn As Boolean
    Public aso As SureSyncUI

    Public Sub New(ByVal arg0 As jc)
        If arg0 IsNot Nothing Then
            asn = arg0.asn
        End If
    End Sub
End Class
#End Region

''' <summary>
''' Values are distinct powers of two, so they can be combined with Or; for example, RootRels Or
''' RootMons gives 5.
''' </summary>
Friend Enum ExpNode_Flags As Integer
    None = 0
    RootRels = 1
    RootScheds = 2
    RootMons = 4
    RootRests = 8
End Enum

End Class

End Namespace
