' Imports a tab-delimited text file of root paths into the relation selected in the tree, adding
' or updating its RootPath rows and, if the user chooses, deleting roots the file does not list.
' ImportRelationPaths checks the selection and its permission bit, asks for the file and the
' delete choice, then parses each line into flags and credentials, resolves the agent and path
' servers through ServerSet, and stages RootPath and RelationRulePath changes on one database
' context. After all lines, every rule of the relation is rechecked so it keeps an include path
' and enough paths for its method, and only then are the changes saved and ServerSet written. An
' Exit Sub before the save leaves the database unchanged, and the Finally block closes the file,
' reloads ServerSet and the desktop folders, and ends the busy state.
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Win32
Imports SPIComServiceSetLib
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports QuaroTo
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.SureSyncEnums
Imports SyncSQLDBLib

Namespace SyncDesktop
Partial Public Class SureSyncUI
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Has no return value: the outcome is either the saved database state plus a completion alert,
    ''' or an alert that quotes the offending line or rule check with nothing saved.
    ''' </summary>
    Public Sub ImportRelationPaths()
        Dim iFiles As Integer
        Dim iInFile As Integer
        ' SvcId and ComService are declared outside the line loop, so a line with an empty server
        ' field reuses the agent id and ComService left by the previous line, or 0 and Nothing if
        ' no earlier line named a server.
        Dim SvcId As Integer
        ' Holds the RootPathId of the last file line whose keep-include field is true; Guid.Empty
        ' means no line asked for it, and the rule pass then keeps each rule's existing include.
        Dim keepThisInclude As Guid
        ' Set when the first rule falls back to its first path as the include, so that alert
        ' appears at most once per import even when several rules need the fallback.
        Dim FatalSetupErrorShown As Boolean
        Dim sFtpProfileName As String
        Dim ComService As ComServiceItem = Nothing
        Dim PathInfo As MELRADEXPathInfo = Nothing
        Try
            ' The value returned here is handed to MELRADEXExit in the Finally block, pairing
            ' entry and exit tracing on every return path.
            iFiles = cSPI.MELRADEXEnter("SureSyncUI.ImportRelations", MELRADEXBase.EnterExitTraceLevels.Normal)
            ' No selection and a selected node that is not a DesktopJobItem both end with the same
            ' alert.
            If (treeObjects.SelectedItem Is Nothing) Then
                g_WPFThemes.DisplayAlert(SPI_Msg(5189), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Return
            End If
            ' Activate the current Relation
            Dim aDesktopJob As DesktopJobItem = Nothing
            If (TypeOf treeObjects.SelectedItem Is DesktopJobItem) Then
                aDesktopJob = DirectCast(treeObjects.SelectedItem, DesktopJobItem)
            Else
                g_WPFThemes.DisplayAlert(SPI_Msg(5189), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Return
            End If
            ' Only bit 1 of Permissions is tested: for example 7 And 1 = 1 lets the import go on,
            ' while 6 And 1 = 0 stops it before any dialog opens.
            If (CInt(aDesktopJob.Permissions) And 1) = 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4028), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Return
            End If
            ' Browse for a path file
            Dim oDialog As New OpenFileDialog()
            oDialog.AddExtension = True
            oDialog.CheckFileExists = True
            oDialog.CheckPathExists = True
            oDialog.DefaultExt = ".txt"
            oDialog.FileName = "PathList.txt"
            ' The two message strings are joined with a bar, the separator the dialog's Filter
            ' format expects between its parts; FilterIndex 1 selects the first entry.
            Dim sFilter As New StringBuilder(128)
            sFilter.Append(SPI_Msg(3672))
            sFilter.Append("|")
            sFilter.Append(SPI_Msg(1062))
            oDialog.Filter = sFilter.ToString()
            oDialog.FilterIndex = 1
            oDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            oDialog.Multiselect = False
            oDialog.Title = SPI_Msg(3135)
            If (oDialog.ShowDialog(ParentWindow) <> True) Then Return
            Dim sRootSettingsFile As String = oDialog.FileName
            oDialog = Nothing
            ' figure out wether we want to delete the folders that are not in the path file.
            ' Or just add the relationpaths that are in the file and preserve those that are not
            Dim bKillNotInList As Boolean = False
            ' True from the confirm means roots of the relation that the file does not list are
            ' deleted at the end; False only adds or updates roots and leaves unlisted ones in
            ' place.
            bKillNotInList = g_WPFThemes.DisplayConfirm(SPI_Msg(3673) + vbCrLf + vbCrLf +
                                                        SPI_Msg(3674) +
                                                        SPI_Msg(3675),
                                                        Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True)
            ' From here on, every early Return or Exit Sub still passes through the Finally block,
            ' which calls DesktopBusyEnd.
            ParentWindow.DesktopBusyStart(SPI_Msg(3166))
            ' A result of 0 is treated as no file number available; the Finally block only closes
            ' a non-zero number.
            iInFile = FreeFile()
            If (iInFile = 0) Then
                g_WPFThemes.DisplayAlert(SPI_Msg(3167), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Return
            End If
            FileOpen(iInFile, sRootSettingsFile, OpenMode.Input, OpenAccess.Read, OpenShare.Shared, 4096) ' BUFFER NEEDED

            ' All reads and staged changes for the whole import share this one context, and
            ' nothing is written until SaveChanges near the end, so leaving the Using early drops
            ' every staged add, update and delete.
            Using db = cSyncDBAccess.CreateDBContext(System.Data.IsolationLevel.ReadCommitted, 0, False)
                ' get all roots and rules
                Dim l As List(Of RootPath) = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function() (From rp In db.RootPaths
                                                                                                             Where
                                                                                                         rp.RelationId = aDesktopJob.JobId
                                                                                                             Select rp).ToList, "RootRows")

                ' we first test to see which roots are not included in the settings file, so we can delete them
                Dim ToBeDeleted As New HashSet(Of Guid)
                ToBeDeleted.Clear()
                ' With the delete option, every existing root id is seeded here and each file line
                ' that matches a root removes its id, so what remains after the loop is exactly
                ' the roots the file did not mention.
                If bKillNotInList Then
                    For Each r In l
                        ToBeDeleted.Add(r.RootPathId)
                    Next
                End If

                ' Reads the file one line at a time until end of file; a single bad field on any
                ' line stops the whole import unsaved, even when earlier lines were fine.
                Do Until EOF(iInFile)
                    Dim sLine As String = LineInput(iInFile)
                    sLine = sLine.Trim()
                    ' Whitespace-only lines and lines whose first non-blank character is an
                    ' apostrophe are skipped, so a line such as "   ' note" is ignored.
                    If (Len(sLine) = 0) OrElse sLine.StartsWith("'"c) Then
                        Continue Do
                    End If
                    ' Kept because the field parsing below works on sLine, and the untouched line
                    ' is what the error alerts quote back to the user.
                    Dim OriginalLine As String = sLine

                    ' Every root starts with IncludeAlert; each yes/no field below can only add a
                    ' flag to it, never remove one.
                    Dim RootPathFlags As SureSyncEnums.RootPathFlags = SureSyncEnums.RootPathFlags.IncludeAlert
                    ' Successive MELRADEX_ParseDelimitedString calls on sLine yield the
                    ' tab-separated fields in file order: agent server, path, enable, recurse,
                    ' purge, monitoring, security, FTP user, FTP password token, FTP profile,
                    ' verify, keep-include, agent user, agent password token and one further
                    ' field.
                    Dim sServer As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()
                    ' This second field is the path itself; it is what existing roots are matched
                    ' against and what is stored as Path.
                    Dim sServerName As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()

                    ' Yes/no fields accept 1, t, true, y or yes and 0, f, false, n or no in any
                    ' letter case; anything else alerts with the original line and ends the import
                    ' unsaved. Enable defaults to off when blank.
                    Dim sRUN_adT As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim().ToLower()
                    Select Case sRUN_adT
                        Case "1", "t", "true", "y", "yes"
                            RootPathFlags = RootPathFlags Or SureSyncEnums.RootPathFlags.CompleteEnabling
                        Case "0", "f", "false", "n", "no", ""
                        Case Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(4031) +
                                                     SPI_Msg(4032) + vbCrLf +
                                                     SPI_Msg(4033) + vbCrLf + OriginalLine,
                                                     Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400
                               )
                            Exit Sub
                    End Select

                    ' Recurse also defaults to off when the field is blank.
                    Dim sRECURSE_adT As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim().ToLower()
                    Select Case sRECURSE_adT
                        Case "1", "t", "true", "y", "yes"
                            RootPathFlags = RootPathFlags Or SureSyncEnums.RootPathFlags.CompleteRecurse
                        Case "0", "f", "false", "n", "no", ""
                        Case Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(4034) +
                                                     SPI_Msg(4032) + vbCrLf +
                                                     SPI_Msg(4033) + vbCrLf + OriginalLine,
                                                     Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400
                               )
                            Exit Sub
                    End Select

                    ' Unlike enable and recurse, a blank purge field counts as yes, so
                    ' CompletePurge is set unless the file says no.
                    Dim sPURGEDELETE_adT As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim().ToLower()
                    Select Case sPURGEDELETE_adT
                        Case "1", "t", "true", "y", "yes", ""
                            RootPathFlags = RootPathFlags Or SureSyncEnums.RootPathFlags.CompletePurge
                        Case "0", "f", "false", "n", "no"
                        Case Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(4035) +
                                                     SPI_Msg(4032) + vbCrLf +
                                                     SPI_Msg(4033) + vbCrLf + OriginalLine,
                                                     Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400
                               )
                            Exit Sub
                    End Select

                    ' This value goes to EnableMonitoring rather than Flags, and a blank field
                    ' means true.
                    Dim sERROUT_adT As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim().ToLower()
                    Dim sERROUT As Boolean
                    Select Case sERROUT_adT
                        Case "1", "t", "true", "y", "yes", ""
                            sERROUT = True
                        Case "0", "f", "false", "n", "no"
                            sERROUT = False
                        Case Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(4036) +
                                                     SPI_Msg(4032) + vbCrLf +
                                                     SPI_Msg(4033) + vbCrLf + OriginalLine,
                                                     Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400
                               )
                            Exit Sub
                    End Select

                    ' Blank also means yes here. Worked example: enable y, recurse blank, purge
                    ' blank, monitoring n, security blank give IncludeAlert Or CompleteEnabling Or
                    ' CompletePurge Or CompleteSecurity with EnableMonitoring False.
                    Dim sSECURITY_adT As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim().ToLower()
                    Select Case sSECURITY_adT
                        Case "1", "t", "true", "y", "yes", ""
                            RootPathFlags = RootPathFlags Or SureSyncEnums.RootPathFlags.CompleteSecurity
                        Case "0", "f", "false", "n", "no"
                        Case Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(4035) +
                                                     SPI_Msg(4032) + vbCrLf +
                                                     SPI_Msg(4033) + vbCrLf + OriginalLine,
                                                     Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400
                               )
                            Exit Sub
                    End Select

                    ' The FTP user and password token are stored on the root only when the user
                    ' field is non-empty; a blank profile name leaves FtpProfileID at 0.
                    Dim sFTP_User_Key As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()
                    Dim sFTP_Password_Token As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()
                    sFtpProfileName = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()

                    ' Verify defaults to off when blank.
                    Dim sVERIFY_adT As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim().ToLower()
                    Select Case sVERIFY_adT
                        Case "1", "t", "true", "y", "yes"
                            RootPathFlags = RootPathFlags Or SureSyncEnums.RootPathFlags.CompleteVerify
                        Case "0", "f", "false", "n", "no", ""
                        Case Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(4037) +
                                                     SPI_Msg(4032) + vbCrLf +
                                                     SPI_Msg(4033) + vbCrLf + OriginalLine,
                                                     Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400
                               )
                            Exit Sub
                    End Select

                    ' A true value makes this line's root the preferred include for every rule; if
                    ' several lines set it, the last one wins because keepThisInclude is simply
                    ' overwritten.
                    Dim sKEEPINCLUDE_adT As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim().ToLower()
                    Dim sKEEPINCLUDE As Boolean
                    Select Case sKEEPINCLUDE_adT
                        Case "1", "t", "true", "y", "yes"
                            sKEEPINCLUDE = True
                        Case "0", "f", "false", "n", "no", ""
                            sKEEPINCLUDE = False
                        Case Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(4038) +
                                                     SPI_Msg(4032) + vbCrLf +
                                                     SPI_Msg(4033) + vbCrLf + OriginalLine,
                                                     Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400
                               )
                            Exit Sub
                    End Select

                    ' Agent credentials from the file are used only when the named agent server
                    ' has no AgentReg1 yet and both values are non-empty.
                    Dim sAgent_User_Key As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()
                    Dim sAgent_Password_Token As String = cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()
                    cSPI.MELRADEX_ParseDelimitedString(sLine, vbTab).Trim()

                    ' All strings have been parsed.

                    ' check server entity
                    If (Len(sServer) > 0) Then
                        Dim oAService As MELRADEXServerItem
                        ' A blank first field skips this whole block, leaving SvcId and ComService
                        ' as they were; a name ServerSet does not know stops the import unsaved.
                        oAService = ServerSet.FindServerByName(sServer)
                        If (oAService Is Nothing) Then
                            g_WPFThemes.DisplayAlert(String.Format("The machine name of '{0}' is not defined. ", sServer), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                            Exit Sub
                        Else
                            ' Marks the agent server as used by relation file paths; this change
                            ' and any credentials stored below live on the ServerSet item and are
                            ' written by UpdateDatabase only after a successful save.
                            oAService.ProductUse = oAService.ProductUse Or ProductFlags.RelationsFilePath
                            ' Store this information so some day we can track filepaths by machine name
                            If (Len(oAService.AgentReg1) = 0) AndAlso (Len(sAgent_User_Key) > 0) AndAlso (Len(sAgent_Password_Token) > 0) Then
                                ' Go ahead and add this reg-code
                                oAService.AgentReg1 = SPICrypto.Symmetric.TranslateTo(sAgent_User_Key, 1)
                                oAService.AgentReg2 = SPICrypto.Symmetric.TranslateTo(sAgent_Password_Token, 2)
                            End If
                        End If

                        Dim SPIEx As MELRADEXException
                        ' Still empty means neither the ServerSet item nor the file supplied a
                        ' user id, so the user is asked; the cursor is forced to an arrow for the
                        ' logon dialog.
                        If (Len(oAService.AgentReg1) = 0) Then
                            ' prompt for the credentials only when we need to
                            Mouse.OverrideCursor = Cursors.Arrow
                            Dim sNewErrorMessage As String = String.Format(SPI_Msg(4577), sServer)
                            ' AgentReg1 is empty at this point, so only a stored AgentReg2 can
                            ' prefill the form; keys 1 and 2 match those used by TranslateTo.
                            Dim UserId As String = SPICrypto.Symmetric.TranslateFrom(oAService.AgentReg1, 1)
                            Dim UserPwd As String = SPICrypto.Symmetric.TranslateFrom(oAService.AgentReg2, 2)
                            Dim fLogon As New GenericLogonForm(UserId, UserPwd, False, sNewErrorMessage, False)
                            fLogon.Owner = System.Windows.Application.Current.MainWindow
                            ' Cancelling the logon alerts and ends the import with nothing saved.
                            If (fLogon.ShowDialog() <> True) Then
                                g_WPFThemes.DisplayAlert(SPI_Msg(4039), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                                fLogon = Nothing
                                Exit Sub
                            End If
                            ' Both values are cleared first so a blank entry in the form leaves
                            ' that value empty rather than keeping an older one; if the user id is
                            ' left blank, the next line naming this server prompts again.
                            oAService.AgentReg1 = ""
                            oAService.AgentReg2 = ""
                            If Not String.IsNullOrEmpty(fLogon.txtUserId.Text.Trim()) Then oAService.AgentReg1 = SPICrypto.Symmetric.TranslateTo(fLogon.txtUserId.Text.Trim(), 1)
                            If Not String.IsNullOrEmpty(fLogon.txtPassword.Password.Trim()) Then oAService.AgentReg2 = SPICrypto.Symmetric.TranslateTo(fLogon.txtPassword.Password.Trim(), 2)
                            fLogon = Nothing
                        End If

                        ' SvcId becomes the root's AgentId and is the value existing roots are
                        ' matched on below.
                        SvcId = oAService.ServerId
                        ComService = oAService.ComService
                        SPIEx = Nothing

                        ' Connect to the service
                        If (ComService IsNot Nothing) Then
                            ComService.FileIOConnectToService(SPIEx)
                        End If
                        ' A missing ComService or a failed connection does not stop the import by
                        ' itself: confirming goes on without a connection, and declining ends the
                        ' import unsaved.
                        If (ComService Is Nothing) OrElse (ComService.FileIOConnected = False) Then
                            ' We are not connected.
                            Dim TxtMsg As String = String.Format(SPI_Msg(4578), sServer) +
                                                   SPI_Msg(4041)
                            If Not g_WPFThemes.DisplayConfirm(TxtMsg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                                Exit Sub
                            End If
                        End If
                    End If

                    ' Gather information about the path including special names not stored in the databaase.
                    ServerSet.ParsePath(sServerName, PathInfo, ComService, True, True, False, False)
                    Dim ProxyId As Integer
                    ' ParsePath above fills PathInfo from the path field using the current
                    ' ComService; the server named in that path must also be known to ServerSet
                    ' and can differ from the agent server in the first field.
                    Dim oServer As MELRADEXServerItem = ServerSet.FindServerByName(PathInfo.ServerName(False))
                    ' This server will be stored in the serverset table. How do we know if our table is big enough to hold all servers? The find routine will automatically expand the table if it needs to..
                    If (oServer Is Nothing) Then
                        g_WPFThemes.DisplayAlert(String.Format("The machine name of '{0}' is not defined. ", PathInfo.ServerName(False)), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        Exit Sub
                    End If
                    ' ProxyId is the path's server and is stored as ServerId, while SvcId from the
                    ' first field is stored as AgentId.
                    ProxyId = oServer.ServerId
                    Dim iFtpProfileID As Integer = 0
                    ' Profiles are looked up by name across the whole FtpProfiles table, not per
                    ' server.
                    If Len(sFtpProfileName) > 0 Then
                        ' FtpProfiles will now be shared across multiple computers
                        Dim oFTPItem As FtpProfile = EntityHelper.ExecuteLinqQuery(Of FtpProfile)(Function() (From fp In db.FtpProfiles
                                                                                                              Where
                                                                                                          fp.ProfileName = sFtpProfileName
                                                                                                              Select fp).FirstOrDefault, "FTPProfileRow")
                        ' An unknown profile name only alerts; the line is still imported with
                        ' FtpProfileID 0.
                        If (oFTPItem Is Nothing) Then
                            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(3169), sFtpProfileName) + String.Format(SPI_Msg(3170), sServerName), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        Else
                            iFtpProfileID = oFTPItem.FtpProfileID
                        End If
                    End If

                    ' search for a root path row to modify
                    Dim bRootAlreadyExists As Boolean = False
                    Dim oRoot As RootPath = Nothing

                    ' A match needs the same agent id and the same path text ignoring case, so
                    ' D:\Data and d:\data under agent 3 hit one root, while the same path under
                    ' another agent becomes a new root; the loop stops at the first match.
                    For Each rp As RootPath In l
                        If (SvcId = rp.AgentId) AndAlso (StrComp(sServerName, rp.Path, vbTextCompare) = 0) Then
                            oRoot = rp
                            bRootAlreadyExists = True
                            If (bKillNotInList = True) Then
                                ' remove from ToBeDeleted hashset, since that item exists also -> need to be kept
                                ToBeDeleted.Remove(rp.RootPathId)
                            End If
                            Exit For
                        End If
                    Next

                    ' if we have not yet found the relationpath row, add it
                    If oRoot Is Nothing Then
                        ' A new root gets a fresh id here, and that id is what the rule paths
                        ' below and keepThisInclude refer to.
                        oRoot = New RootPath()
                        oRoot.RootPathId = Guid.NewGuid()
                    End If

                    ' Matched and new roots are both fully overwritten: alert, backup, SQL, volume
                    ' and date-checked fields are reset, so values set elsewhere on a matched root
                    ' do not survive the import.
                    With oRoot
                        .AgentId = SvcId
                        .AlertDefnId = Guid.Empty
                        .AlertFilter = 0
                        .AlterDate = Date.UtcNow
                        .AlterUser = SPIBaseW.UserAndMachineNames
                        .AltRootPath = ""
                        .BackupRetention = 0
                        .BackupRootPathId = Guid.Empty
                        .SQLDatabase = ""
                        .SQLInstance = ""
                        .DateChecked = MELRADEXBase.DBDateZero
                        .EnableMonitoring = sERROUT
                        .Flags = RootPathFlags
                        .FtpProfileID = iFtpProfileID
                        ' When the FTP user is blank, both FTP registers are cleared even if a
                        ' password token was given.
                        If Len(sFTP_User_Key) > 0 Then
                            .FtpRegister1 = SPICrypto.Symmetric.TranslateTo(sFTP_User_Key, 1)
                            .FtpRegister2 = SPICrypto.Symmetric.TranslateTo(sFTP_Password_Token, 2)
                        Else
                            .FtpRegister1 = ""
                            .FtpRegister2 = ""
                        End If
                        .IsBackupRoot = False
                        .IsSource = False
                        .LastBackupPurgeDate = MELRADEXBase.DBDateZero
                        .LastVolumeName = String.Empty
                        .LastVolumeSerial = 0
                        .PriorityAdjust = 0
                        .RelationId = aDesktopJob.JobId
                        .Path = sServerName
                        ' Computed from the relation, ProxyId, SvcId and the final flag value, so
                        ' it has to follow the Flags assignment.
                        .Security = cSyncCommon.RootPaths_Security_Calc(aDesktopJob.JobId, 0, ProxyId, SvcId, CType(RootPathFlags, Integer))
                        .ServerId = ProxyId
                        .StorageType = 0
                        .ZoneAdj = 0
                    End With
                    ' Only new roots are added to the context and counted in the path server's
                    ' RootRefCount; an updated root leaves the count unchanged.
                    If Not bRootAlreadyExists Then
                        db.RootPaths.Add(oRoot)
                        ' Increment reference count since it is getting invoked by this relation
                        ' The reference count rises once per new root and is written through
                        ' ServerSet after the import itself is saved.
                        oServer.RootRefCount += 1
                    End If
                    ' Reads oRoot.RootPathId, so for a new root the freshly created id is
                    ' recorded.
                    If sKEEPINCLUDE Then
                        keepThisInclude = oRoot.RootPathId
                    End If
                    ' Each new root is attached to every existing rule of the relation as a
                    ' destination path, Action 5 with the DestNode flag; roots that already
                    ' existed keep their current rule paths.
                    If Not bRootAlreadyExists Then
                        ' get the original rules
                        Dim OldRuleRows As List(Of RelationRule) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRule))(Function() (From rct In db.RelationRules
                                                                                                                                   Where
                                                                                                                               rct.RelationId = aDesktopJob.JobId
                                                                                                                                   Select rct).ToList, "RuleRows")
                        For Each rl In OldRuleRows
                            Dim RelPath As New RelationRulePath()
                            RelPath.Action = 5
                            RelPath.Flags = SureSyncEnums.RelationRulePathFlagValues.DestNode
                            RelPath.AlterDate = Date.UtcNow
                            RelPath.AlterUser = SPIBaseW.UserAndMachineNames
                            RelPath.RelationId = aDesktopJob.JobId
                            RelPath.RootPathId = oRoot.RootPathId
                            RelPath.RuleNumber = rl.RuleNumber
                            db.RelationRulePaths.Add(RelPath)
                        Next
                    End If
                Loop

                ' try to place the keepThisInclude along with the other includes
                Dim OldRuleRows_2 As List(Of RelationRule) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRule))(Function() (From rct In db.RelationRules
                                                                                                                              Where
                                                                                                                          rct.RelationId = aDesktopJob.JobId
                                                                                                                              Select rct).ToList, "OldRuleRows")
                ' Second pass, after every line is staged: each rule of the relation is marked
                ' NeedsTouch and its path list is checked against its method.
                For Each rl In OldRuleRows_2
                    rl.Flags = rl.Flags Or RelationFlags.NeedsTouch
                    Dim IncludeId As Guid = Guid.Empty
                    Dim OldRuleRows_3 As List(Of RelationRulePath) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRulePath))(Function() (From rct In db.RelationRulePaths
                                                                                                                                            Where
                                                                                                                                        rct.RelationId = aDesktopJob.JobId _
                                                                                                                                                AndAlso rct.RuleNumber = rl.RuleNumber
                                                                                                                                            Select rct).ToList, "OldRuleRows")
                    ' The query returns only saved rows, so paths added earlier in this import are
                    ' merged in from Local, the context's tracked entities, skipping any already
                    ' in the list.
                    For Each lp As RelationRulePath In db.RelationRulePaths.Local
                        If lp.RelationId = aDesktopJob.JobId AndAlso lp.RuleNumber = rl.RuleNumber AndAlso Not OldRuleRows_3.Contains(lp) Then
                            OldRuleRows_3.Add(lp)
                        End If
                    Next
                    ' Copy, mirror, move, synchronize, multi-way, replicate and
                    ' leftover-is-include methods need more than one path and one include, meaning
                    ' a path without DestNode.
                    Select Case CType(rl.Method, RuleMethods)
                        Case RuleMethods.LeftOverIsInclude, RuleMethods.MirrorPrimary, RuleMethods.MirrorSecondary, RuleMethods.Synchronize,
                             RuleMethods.CopyPrimary, RuleMethods.CopySecondary, RuleMethods.MovePrimary, RuleMethods.MoveSecondary,
                             RuleMethods.MultiWaySync, RuleMethods.Replicate
                            ' One path or none stops the import unsaved.
                            If Not OldRuleRows_3.Count > 1 Then
                                g_WPFThemes.DisplayAlert(SPI_Msg(5191) + SPI_Msg(4043), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                                Exit Sub
                            End If
                            For Each rp In OldRuleRows_3
                                ' With a preferred include, every path of the rule is reset to
                                ' destination (Action 5, DestNode) and only the path whose root is
                                ' keepThisInclude becomes the include with Action 4; for roots A,
                                ' B and C with B preferred, A and C end as destinations and B as
                                ' include.
                                If keepThisInclude <> Guid.Empty Then
                                    ' in this case, we are interested to keep this specific include path and not someother one.
                                    ' so we alter the pathrows accordingly
                                    rp.Flags = SureSyncEnums.RelationRulePathFlagValues.DestNode
                                    rp.Action = 5
                                    If rp.RootPathId = keepThisInclude Then
                                        rp.Flags = rp.Flags And Not SureSyncEnums.RelationRulePathFlagValues.DestNode
                                        IncludeId = rp.RootPathId
                                        rp.Action = 4
                                    End If
                                Else
                                    ' Without a preferred include, flags are left as they are and
                                    ' the last path lacking DestNode is taken as the include.
                                    If (rp.Flags And SureSyncEnums.RelationRulePathFlagValues.DestNode) = 0 Then
                                        IncludeId = rp.RootPathId
                                    End If
                                End If
                            Next
                            ' No include was found, either because every path is a destination or
                            ' because the preferred root is not among this rule's paths, so the
                            ' first path in the list is promoted to include with Action 4.
                            If IncludeId = Guid.Empty Then
                                Dim fix As RelationRulePath = OldRuleRows_3(0)
                                fix.Flags = fix.Flags And Not SureSyncEnums.RelationRulePathFlagValues.DestNode
                                fix.Action = 4
                                If Not FatalSetupErrorShown Then
                                    FatalSetupErrorShown = True
                                    g_WPFThemes.DisplayAlert(SPI_Msg(4044) + SPI_Msg(4045), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                                End If
                            End If

                        ' The two delete methods need at least one path and get no include check.
                        Case RuleMethods.DeletePrimaryNotSecondary, RuleMethods.DeletePrimaryOrSecondaryOlder
                            If OldRuleRows_3.Count < 1 Then
                                g_WPFThemes.DisplayAlert(SPI_Msg(5192) + SPI_Msg(4043), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                                Exit Sub
                            End If
                        ' Every other method needs at least two paths.
                        Case Else
                            If OldRuleRows_3.Count < 2 Then
                                g_WPFThemes.DisplayAlert(SPI_Msg(5191) + SPI_Msg(4043), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                                Exit Sub
                            End If
                    End Select
                Next

                ' remove the root paths from the db - as requested by the settingsfile
                If bKillNotInList Then
                    ' Runs only with the delete option; each root left in ToBeDeleted existed
                    ' before the import, so its rule paths are saved rows that the database query
                    ' finds.
                    For Each delRootPathId In ToBeDeleted
                        ' remove all related relationrulepaths
                        Dim OldRuleRows As List(Of RelationRulePath) = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRulePath))(Function() (From rct In db.RelationRulePaths
                                                                                                                                    Where
                                                                                                                                rct.RootPathId = delRootPathId
                                                                                                                                    Select rct).ToList, "OldRuleRows")
                        For Each r In OldRuleRows
                            db.RelationRulePaths.Remove(r)
                        Next
                        ' The root to remove is taken from the list read at the start rather than
                        ' queried again.
                        Dim toDelete As RootPath = (From rp As RootPath In l
                                                    Where
                                                rp.RootPathId = delRootPathId
                                                    Select rp).FirstOrDefault

                        If toDelete IsNot Nothing Then
                            db.RootPaths.Remove(toDelete)
                        End If
                    Next
                End If

                ' Reached only when every line and every rule passed; the relation's changes are
                ' saved first, then ServerSet writes its items, including the ProductUse bits and
                ' agent credentials set above.
                cSyncDBAccess.SaveChanges(db)
                ServerSet.UpdateDatabase(Nothing)
            End Using
            ' The completion alert appears only after both saves; an exception skips it.
            g_WPFThemes.DisplayAlert(SPI_Msg(4047), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Catch ex As Exception
            ' Exceptions, including errors from the save, are reported through DebugNotify and not
            ' rethrown; the Finally block still runs.
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            If (iInFile <> 0) Then FileClose(iInFile)
            ' Reinitializes ServerSet and reloads the SureSync desktop folders on every exit path,
            ' whether the import was saved or not.
            ServerSet.InitializeFromDatabase()
            m_DesktopFoldersSet.LoadDesktopFolders(MainWindow.SelectedTabType.SureSync)
            ' Ends the busy state begun before the file was opened; returns that happen before
            ' DesktopBusyStart also reach this call.
            ParentWindow.DesktopBusyEnd("")
            ' Use the focus feature to reset Toolbar and Menu (IsMouseOver) status logic
            treeObjects.Focus()
            cSPI.MELRADEXExit(iFiles)
        End Try
        Return
    End Sub

End Class
End Namespace
