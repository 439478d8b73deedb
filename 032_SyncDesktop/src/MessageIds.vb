' The message and help-topic numbers the desktop's code reads texts by (SPI_Msg) or hands to the help.
' The texts are in a resource that is not in the tree; a number is taken from the name where it holds one.
Namespace SyncDesktop

Public Enum msgids
    MSG1001_LogonCancel = 1001
    MSG3980_LoadSuresyncRegistration = 3980
    MSG4691_SwitchDatabase = 4691
    MSG5221_ViewAiborted = 5221
    MSG5225_RelationHasChanged = 5225
    MSG6081_OpenClipboard_Fail = 6081
    MSG6082_FolderLoad = 6082
End Enum

Public Enum MsgNum
    ErrorDefaultJobMissing
    ErrorMessageTitle
    LabelLogging
    LblAlertDefinitions
    LblSmtpProfiles
    MessageAlerts
    PriorityLevelAboveNormalDesc
    PriorityLevelBelowNormalDesc
    PriorityLevelHighestDesc
    PriorityLevelLowestDesc
    PriorityLevelNormalDesc
    TabArchiveRules
    TabHeaderBlank
    TabHeaderGeneral
    TabHeaderScheduler
    TabLabelPriority
End Enum

Public Class SPIMSG
    Public Const Msg2935 As Integer = 2935
    Public Const Msg5343 As Integer = 5343
    Public Const Msg5344 As Integer = 5344
    Public Const Msg5345 As Integer = 5345
    Public Const Msg5346 As Integer = 5346
    Public Const Msg6115 As Integer = 6115
    Public Const Msg6432 As Integer = 6432

    Public Enum eSyncDesktopMsg
        ChangeUILogoff
        SaveNotSuccessful
    End Enum
End Class

Public Enum shortMessageIdsCommon
    MSG5153 = 5153
    MSG5154 = 5154
    MSG5155 = 5155
    MSG5156 = 5156
    MSG5157 = 5157
End Enum

Public Enum HelpTopicIds
    AgRuleMasksTab
    AgntRuleSourceTab
    CreateVersionToRestoreJobTab
    IRuleAttributesTab
    IRuleCopySecurityTab
    IRuleDatesTab
    IRuleFileMasksTab
    IRuleGeneralTab
    IRuleOpenFilesTab
    IRuleOptionsTab
    IRuleSourceTab
    RestoreRuleAttributesTab
    RestoreRuleDatesTab
    RestoreRuleFileMasksTab
    RestoreRuleGeneralTab
    RestoreRuleOpenFilesTab
    RestoreRuleOptionsTab
    RuleLocalAgent
    RuleLocalAgentMask
    RuleLocalAgentSource
    WizRuleFileMasksTab
    WizRuleGeneralTab
End Enum

Public Class FormStrings
    Public Enum MessageValues
        eLicensedTo1
        eLicensedTo2
        eLicensedTo3
        eLicensedTo4
        eT3Adv
        eT3Std
    End Enum
End Class

End Namespace
