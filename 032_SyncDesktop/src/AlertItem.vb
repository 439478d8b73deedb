' Subclasses TreeObjectItem, holding an Alert in m_Alert, and overrides the base item's update,
' delete, original-value, wizard and validation hooks. ApplyUpdates, DeleteItem and
' SetOriginalValues each open a cSPI.MELRADEXEnter call tagged with ModuleName plus the method
' name, close it with MELRADEXExit in Finally, and report caught exceptions through DebugNotify.
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports LandaRia
Imports ZendaTec
Namespace SyncDesktop
Public Class AlertItem
  Inherits TreeObjectItem
  ''' <summary>
  ''' Prefix for the tags passed to MELRADEXEnter, giving for example "AlertItem.ApplyUpdates".
  ''' </summary>
  Private Const ModuleName As String = "AlertItem"
  Private m_Alert As Alert = Nothing

  Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
    Dim hEntryHandle As Integer
    Try
      hEntryHandle = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates")

    Catch ex As Exception
      Globals.g_WPFThemes.DebugNotify(ex)
    Finally
      ' Runs in Finally so the entry handle is passed back even after a caught exception; if
      ' MELRADEXEnter itself throws, hEntryHandle is still 0 here.
      cSPI.MELRADEXExit(hEntryHandle)
    End Try
  End Sub

  Public Overrides Sub DbUpdateCompleted(ByVal UpdatePerformed As TreeObjectItem.UpdateType, Optional ByVal SkipObjectChanges As Boolean = False)
  End Sub

  Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
    Dim hEntryHandle As Integer
    Dim blnSuccess As Boolean = False

    Try
      hEntryHandle = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem")

    Catch ex As Exception
      Globals.g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(hEntryHandle)
    End Try
    ' False unless the Try block sets blnSuccess; a caught exception also leaves it False.
    Return blnSuccess
  End Function

  Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
    ' Callers must not run a wizard for this item type, and UpdateFolderItem likewise throws
    ' NotSupportedException.
    Throw New NotSupportedException
  End Function

  Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
    Dim hEntryHandle As Integer
    Try
      hEntryHandle = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues")

    Catch ex As Exception
      Globals.g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.MELRADEXExit(hEntryHandle)
    End Try
  End Sub

  Public Overrides Function UpdateFolderItem(ByVal ArgClass As ObjectChange) As TreeObjectItem
    Throw New NotSupportedException
  End Function

  Public Overrides Sub ValidateInput(ByVal TabType As UIPropertyTabs)
  End Sub

  Protected Overrides Sub ValidateProperty(ByVal PropName As String)
  End Sub
End Class
End Namespace
