' The message numbers the rule wizard and the rule's property tabs read their texts by (SPI_Msg).
' The texts are in a resource that is not in the tree. The members are imported project-wide
' (SyncDesktop.RuleMsgIds), so the rule code names them bare.
Namespace SyncDesktop

Public Enum RuleMsgIds
    msgDevProgErr
    msgHeaderRestoreOptions
    msgHeaderRuleArchiveCreate
    msgHeaderRuleAttributes
    msgHeaderRuleCopySecurity
    msgHeaderRuleDates
    msgHeaderRuleFileMasks
    msgHeaderRuleGeneral
    msgHeaderRuleOpenFiles
    msgHeaderRuleOptions
    msgHeaderRuleSource
    msgInvUIPropTab
    msgWizardDirectionBad
    msgWizardEndOfWizard
    msgWizardMustFixErrors
    msgWizardPrvBeforeFirst
End Enum

End Namespace
