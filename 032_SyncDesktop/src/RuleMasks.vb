Option Explicit On
Option Strict Off
Imports VB = Microsoft.VisualBasic

Namespace SyncDesktop
Public Class RuleMasks
    ' *********************************************************************************
    '   Unit:       RuleMasks
    '   Description:This class provides #
    '               Initialization tests file and directory masks for validity
    '               controls masks by extending array
    '               Public access to masks
    '               Verifying a directory/subdirectory against masks
    '               Removing directory masks which originated from the parent directory
    '               Adding directory masks which originated from the parent directory
    '               Detection of wildcard masks being applied to directories
    '   Uses Modules:-
    '   Dependencies:-
    ' *********************************************************************************

    ' file and dir mask Privates
    Private Structure TFileMask
        ''' <summary>
        ''' mask holds the text as entered without the "-". MaskLowercase is the form matched with
        ''' Like.
        ''' </summary>
        Dim mask As String
        Dim MaskLowercase As String
        Dim Exclude As Boolean
    End Structure
    ''' <summary>
    ''' This structure is public because DirMask returns it. SubDirMask is the lowercase Like
    ''' pattern, and DirPath is the normalised path as entered.
    ''' </summary>
    Structure TDirMask
        Dim SubDirMask As String
        Dim DirPath As String
        Dim Exclude As Boolean
    End Structure

    ' public privates
    Public ProcessSubDirs As Boolean
    Const ModuleName = "RuleMasks"

    ' allow UBound to grow by these amounts
    Const MaskChunks As Short = 10
    Const DirChunks As Short = 5

    ''' <summary>
    ''' Both arrays are used from index 1. Index 0 is never filled.
    ''' </summary>
    Private pFileMasks() As TFileMask
    Private NumMasks As Integer
    Private pDirMasks() As TDirMask
    Private NumDirMasks As Integer
    Private pBadFileMasks As String
    Private NumBadMasks As Integer
    Private pBadDirMasks As String
    Private NumBadDirMasks As Integer
    Private ApplyToDir As Boolean

    Public Sub Initialize( _
          ByVal DirList As String, _
          ByVal MaskList As String, _
          Optional ByVal DoSubs As Boolean = False, _
          Optional ByVal Expand As Boolean = False, _
          Optional ByVal AllowEmptyList As Boolean = False, _
          Optional ByVal FolderForce As Boolean = False)
        ' ****************************************************************************
        ' Routine:  Initialize
        ' Description:  This routine accepts the folder specifications for a sync,
        '               it verifies that the masks are valid and it resets the module
        '               variables
        ' Parameters:
        '   DirList  - List of directories and masks to be treated as parents
        '   MaskList - Mask for files to be accepted or rejected
        '   DoSubs   - If True, all subdirectories under the directories in DirList
        '               are also processed
        '   Expand   - If True, directory masks and file masks have any environment
        '              strings replaced with actual values
        '
        ' Returns:
        '   Bad File Masks      - With the "bad" masks removed
        '   Properties set      - Bad Dir Masks
        ' Change History:
        ' Date      Reason
        ' 12/10/03  End file mask with "." if it contains no "." characters
        ' 10/21/05  Add FolderForce if a folder other than the main is to be targeted
        ' 01/15/09  Add SubDirMask property for the filemon routines
        ' ****************************************************************************
        Dim el As Integer
        Dim StartChar As String
        Dim pos As Integer
        ' File masks may not contain path separators, but directory masks may contain "\" and "/".
        Dim BadChars() As Char = {"\"c, "/"c, ":"c, Chr(34), "<"c, ">"c, "|"c, Chr(10), Chr(34)}
        Dim BadDirChar() As Char = {":"c, Chr(34), "<"c, ">"c, "|"c, Chr(10), Chr(34)}
        ' Any exception is passed to DebugNotify and not rethrown, so the caller gets whatever
        ' state was reached before the failure.
        Try
            el = cSPI.MELRADEXEnter("RuleMasks.Initialize", LandaRia.MELRADEXBase.EnterExitTraceLevels.spiTraceInfo)
            ProcessSubDirs = DoSubs
            If Expand Then
                ' Expansion is attempted only when a "%" is present.
                If InStr(MaskList, "%") > 0 Then MaskList = Environment.ExpandEnvironmentVariables(MaskList)
                If InStr(DirList, "%") > 0 Then DirList = Environment.ExpandEnvironmentVariables(DirList)
            End If
            ReDim pFileMasks(0 To MaskChunks)
            ReDim pDirMasks(0 To DirChunks)
            NumMasks = 0
            NumDirMasks = 0
            NumBadDirMasks = 0
            NumBadMasks = 0
            pBadDirMasks = ""
            pBadFileMasks = ""
            'parse masks and get actual count
            Do While Len(MaskList) > 0
                NumMasks = NumMasks + 1
                If NumMasks > UBound(pFileMasks) Then
                    ReDim Preserve pFileMasks(0 To (NumMasks + MaskChunks))
                End If
                pFileMasks(NumMasks).mask = cSPI.MELRADEX_ParseDelimitedString(MaskList, "|").Trim()
                pFileMasks(NumMasks).Exclude = False
                If Left(pFileMasks(NumMasks).mask, 1) = "-" Then
                    pFileMasks(NumMasks).Exclude = True
                    pFileMasks(NumMasks).mask = Mid(pFileMasks(NumMasks).mask, 2).Trim()
                End If
                If pFileMasks(NumMasks).mask.IndexOfAny(BadChars) >= 0 Then
                    NumBadMasks = NumBadMasks + 1
                    If NumBadMasks = 1 Then
                        pBadFileMasks = pFileMasks(NumMasks).mask
                    Else
                        pBadFileMasks = pBadFileMasks & " | " & pFileMasks(NumMasks).mask
                    End If
                    ' A rejected mask is recorded and then the count is stepped back, so the next
                    ' entry overwrites its slot. Kept masks stay packed in slots 1 to NumMasks.
                    NumMasks = NumMasks - 1
                Else
                    ' A mask with no "." that does not end in "*" gets a trailing "." so that it
                    ' only matches names without an extension. For example, "readme" becomes
                    ' "readme.", while "data*" stays as it is so that it still matches "data.txt".
                    If Right(pFileMasks(NumMasks).mask, 1) <> "*" Then
                        If InStr(pFileMasks(NumMasks).mask, ".") = 0 Then
                            pFileMasks(NumMasks).mask = pFileMasks(NumMasks).mask & "."
                        End If
                    End If
                    ' Duplicates are compared on the lowercased pattern form, so "*.TXT" after
                    ' "*.txt" is rejected. The text reported is the later mask as it was entered.
                    pFileMasks(NumMasks).MaskLowercase = cSPI.SPI_RemoveLikeCharacters(LCase(pFileMasks(NumMasks).mask))
                    For pos = 1 To NumMasks - 1
                        If pFileMasks(pos).MaskLowercase = pFileMasks(NumMasks).MaskLowercase Then
                            NumBadMasks = NumBadMasks + 1
                            If NumBadMasks = 1 Then
                                pBadFileMasks = pFileMasks(NumMasks).mask
                            Else
                                pBadFileMasks = pBadFileMasks & " | " & pFileMasks(NumMasks).mask
                            End If
                            NumMasks = NumMasks - 1
                            Exit For
                        End If
                    Next
                End If
            Loop
            ' An empty folder list means the rule root "\", unless AllowEmptyList is set. In that
            ' case there are no directory masks, and no folder is ever included.
            If Len(DirList) = 0 And (Not AllowEmptyList) Then DirList = "\"

            ' parse dirs for absolute and relative and get real count
            ' This can be done in conjunction with the file masks
            ' will also warn of errors in the interests of "consistency"
            Do While Len(DirList) > 0
                NumDirMasks = NumDirMasks + 1
                If NumDirMasks > UBound(pDirMasks) Then
                    ReDim Preserve pDirMasks(0 To (NumDirMasks + DirChunks))
                End If

                pDirMasks(NumDirMasks).SubDirMask = cSPI.MELRADEX_ParseDelimitedString(DirList, "|").Trim()
                pDirMasks(NumDirMasks).Exclude = False
                If Left(pDirMasks(NumDirMasks).SubDirMask, 1) = "-" Then
                    pDirMasks(NumDirMasks).Exclude = True
                    ' Unlike file masks, the rest of the text is not trimmed after the "-" is
                    ' removed.
                    pDirMasks(NumDirMasks).SubDirMask = Mid(pDirMasks(NumDirMasks).SubDirMask, 2)
                End If

                If pDirMasks(NumDirMasks).SubDirMask.IndexOfAny(BadDirChar) >= 0 Then
                    NumBadDirMasks = NumBadDirMasks + 1
                    If NumBadDirMasks = 1 Then
                        pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
                    Else
                        pBadDirMasks = pBadDirMasks & " | " & pDirMasks(NumDirMasks).SubDirMask
                    End If
                    NumDirMasks = NumDirMasks - 1
                Else ' no bad characters

                    ' Drive references, doubled separators and ".." are rejected so that every
                    ' directory mask stays relative to the rule root.
                    If InStr(pDirMasks(NumDirMasks).SubDirMask, ":") + _
                        InStr(pDirMasks(NumDirMasks).SubDirMask, "\\") + _
                        InStr(pDirMasks(NumDirMasks).SubDirMask, "..") <> 0 Then
                        NumBadDirMasks = NumBadDirMasks + 1
                        If NumBadDirMasks = 1 Then
                            pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
                        Else
                            pBadDirMasks = pBadDirMasks & " | " & pDirMasks(NumDirMasks).SubDirMask
                        End If
                        NumDirMasks = NumDirMasks - 1
                    Else
                        StartChar = Left(pDirMasks(NumDirMasks).SubDirMask, 1)
                        ' A mask is given a leading "\" unless it starts with a separator or a
                        ' wildcard. For example, "docs" becomes "\docs" before the trailing
                        ' separator is applied.
                        If StartChar <> "\" And StartChar <> "*" And StartChar <> "?" Then
                            pDirMasks(NumDirMasks).SubDirMask = "\" & pDirMasks(NumDirMasks).SubDirMask
                        End If
                        pDirMasks(NumDirMasks).SubDirMask = cSPI.MELRADEX_BackslashAtEnd(pDirMasks(NumDirMasks).SubDirMask, "\")
                        ' DirPath keeps the entered case for listing and for the parent-prefix
                        ' test. SubDirMask is the lowercase pattern used with Like.
                        pDirMasks(NumDirMasks).DirPath = pDirMasks(NumDirMasks).SubDirMask
                        pDirMasks(NumDirMasks).SubDirMask = cSPI.SPI_RemoveLikeCharacters(LCase(pDirMasks(NumDirMasks).SubDirMask))
                        ' When subfolders are processed, the trailing "*" lets the pattern match
                        ' every path below the folder as well. For example, "\docs\*" matches
                        ' "\docs\a\b\".
                        If DoSubs Then
                            pDirMasks(NumDirMasks).SubDirMask = pDirMasks(NumDirMasks).SubDirMask & "*"
                        End If
                        'look for duplicates
                        For pos = 1 To NumDirMasks - 1
                            If pDirMasks(pos).SubDirMask = pDirMasks(NumDirMasks).SubDirMask Then
                                NumBadDirMasks = NumBadDirMasks + 1
                                If NumBadDirMasks = 1 Then
                                    ' The text reported here is the lowercased pattern form, which
                                    ' may include the added "*", not the text as it was entered.
                                    pBadDirMasks = pDirMasks(NumDirMasks).SubDirMask
                                Else
                                    pBadDirMasks = pBadDirMasks & " | " & pDirMasks(NumDirMasks).SubDirMask
                                End If
                                NumDirMasks = NumDirMasks - 1
                                Exit For
                            End If
                        Next
                    End If
                End If
            Loop

            ' Only the first kept file mask is checked. If no mask survives, slot 1 holds either
            ' nothing or rejected text, so the result is False unless FolderForce is set.
            ApplyToDir = pFileMasks(1).mask = "*.*" Or pFileMasks(1).mask = "*" Or pFileMasks(1).mask = "*." Or FolderForce

        Catch ex As Exception
            NotifyError(ex)
        Finally
            cSPI.MELRADEXExit(el)
        End Try
    End Sub

    ReadOnly Property ApplyRuleToDir() As Boolean
        Get
            Return ApplyToDir
        End Get
    End Property

    ReadOnly Property BadFileMasks() As String
        Get
            Return pBadFileMasks
        End Get
    End Property

    ReadOnly Property BadDirMasks() As String
        Get
            Return pBadDirMasks
        End Get
    End Property

    ReadOnly Property FileMaskCount() As Integer
        Get
            Return NumMasks
        End Get
    End Property

    ReadOnly Property SubDirCount() As Integer
        Get
            Return NumDirMasks
        End Get
    End Property

    ReadOnly Property AllDirMasks() As String
        Get
            Dim rstr As String = ""
            Dim ptr As Integer
            For ptr = 1 To NumDirMasks
                If pDirMasks(ptr).Exclude Then
                    rstr = rstr & " | -" & pDirMasks(ptr).DirPath
                Else
                    rstr = rstr & " | " & pDirMasks(ptr).DirPath
                End If

                ' A trailing "." left by the stored path is dropped from each entry before the
                ' next one is appended.
                If Right(rstr, 1) = "." Then rstr = Left(rstr, Len(rstr) - 1)
            Next
            ' Mid from position 4 drops the leading " | ". For example, " | \a\ | -\b\" becomes
            ' "\a\ | -\b\".
            AllDirMasks = Mid(rstr, 4).Trim
        End Get
    End Property

    ReadOnly Property AllFileMasks() As String
        Get
            Dim rstr As String = ""
            Dim ptr As Integer
            For ptr = 1 To NumMasks
                If pFileMasks(ptr).Exclude Then
                    rstr = rstr & " | -" & pFileMasks(ptr).mask
                Else
                    rstr = rstr & " | " & pFileMasks(ptr).mask
                End If
            Next
            AllFileMasks = Mid(rstr, 4).Trim
        End Get
    End Property

    Default ReadOnly Property FileMask(ByVal Index As Integer) As String
        Get
            ' Valid indexes run from 1 to FileMaskCount, because slot 0 is never filled.
            If pFileMasks(Index).Exclude Then
                FileMask = "-" & pFileMasks(Index).mask
            Else
                FileMask = pFileMasks(Index).mask
            End If
        End Get
    End Property

    ReadOnly Property DirMask(ByVal Index As Integer) As TDirMask
        Get
            ' TDirMask is a Structure, so the caller receives a copy and changes to it do not
            ' reach the stored mask.
            DirMask = pDirMasks(Index)
        End Get
    End Property

    Public Function SubDir(ByVal Index As Integer, _
                           Optional ByRef Absolute As Boolean = False, _
                           Optional ByRef StripWildcards As Boolean = False) As String

        ' If Absolute is True the Exclude prefix is present
        ' If StripWildcards is False the Subdirectory if not exluded begins and ends with the separator
        '                                if excluded with directory separator as a prefix and suffix

        If StripWildcards Then
            ' Absolute leaves out the "-" prefix on excluded entries. StripWildcards returns
            ' DirPath without the "*" that is added for recursive rules. Neither ByRef argument is
            ' changed.
            If pDirMasks(Index).Exclude And (Not Absolute) Then
                SubDir = "-" & pDirMasks(Index).DirPath
            Else
                SubDir = pDirMasks(Index).DirPath
            End If
            Exit Function
        End If
        If pDirMasks(Index).Exclude And (Not Absolute) Then ' wildcards
            If ProcessSubDirs Then
                SubDir = "-" & pDirMasks(Index).DirPath & "*"
            Else
                SubDir = "-" & pDirMasks(Index).DirPath
            End If
        Else
            If ProcessSubDirs Then
                SubDir = pDirMasks(Index).DirPath & "*"
            Else
                SubDir = pDirMasks(Index).DirPath
            End If
        End If
    End Function

    ' Function name does not describe the use
    Public Function MaskIncludesSubfolder(ByVal SubfolderToTest As String) As Boolean
        Dim Count As Integer
        MaskIncludesSubfolder = False
        SubfolderToTest = cSPI.MELRADEX_BackslashAtEnd(SubfolderToTest, "\")
        For Count = 1 To NumDirMasks
            ' The last matching directory mask decides, as with file masks. With no match, or with
            ' no directory masks at all, the folder is not included.
            If SubfolderToTest Like pDirMasks(Count).SubDirMask Then
                MaskIncludesSubfolder = Not pDirMasks(Count).Exclude
            End If
        Next
    End Function

    Public Sub RemoveChildFolders(ByVal ParentFolder As String)
        ' ****************************************************************************
        ' Name: RemoveChildFolders()
        ' Description: If a child folder at a lower level is identical
        '               to the current sub folder under evalutaion
        '               then both are removed.  Once it is known to be 
        '               the same as a higher level folder then there is no point
        '               in processing at lower levels
        ' *****************************************************************************
        ' Change History:
        ' Date       Reason
        ' 2014-09-08 Allow for child environment variables which resolve to parent
        ' *****************************************************************************

        ' Entry Diagnostics
        Dim el As Integer
        el = cSPI.MELRADEXEnter("RuleMasks.RemoveChildFolders", LandaRia.MELRADEXBase.EnterExitTraceLevels.spiTraceInfo)
        ' The parent is turned into a lowercase pattern with "*" appended, so any stored path
        ' beginning with it matches. For example, "\Docs\" removes "\docs\" and "\docs\old\".
        ParentFolder = cSPI.SPI_RemoveLikeCharacters(ParentFolder.ToLower) & "*"

        ' *****************************************************************************
        ' Main Body of the Function
        ' *****************************************************************************
        Dim Ndx As Integer
        Dim Idx As Integer
        Dim Subfolder As String
        Dim FoundChild As Boolean
        ' Process the directory masks
        ' testing to see if any are identical to the current subdirectory
        ' if so they do not need to be applied as that was done in earlier processing
        Do
            FoundChild = False
            For Ndx = 1 To NumDirMasks
                Subfolder = pDirMasks(Ndx).DirPath.ToLower
                ' An entry with "%" is compared only if expanding it changes nothing. Entries
                ' whose variables resolve to a real value are kept.
                If Subfolder.IndexOf("%") < 0 OrElse Subfolder = Environment.ExpandEnvironmentVariables(Subfolder) Then
                    If Subfolder Like ParentFolder Then
                        ' Later entries are shifted down by one to keep slots 1 to NumDirMasks
                        ' packed. The scan then restarts, because the indices have moved.
                        For Idx = Ndx + 1 To NumDirMasks
                            pDirMasks(Idx - 1) = pDirMasks(Idx)
                        Next
                        NumDirMasks -= 1
                        FoundChild = True
                        Exit For
                    End If
                End If
            Next
        Loop While FoundChild

        cSPI.MELRADEXExit(el)
    End Sub

    Public Sub RemoveFolder(ByVal SubFolder As String)
        ' ****************************************************************************
        ' Name: RemoveFolder()
        ' Description: Remove a subfolder from the directory mask
        ' Returns: None
        ' Parameters:
        '   String - SubFolder - Subfolder to be removed
        '               CAUTION: must be normalized so that it begins and ends with  \  

        ' *****************************************************************************
        ' Change History:
        ' Date       Reason
        ' 2014-09-19 New function
        ' *****************************************************************************

        ' Entry Diagnostics
        Dim el As Integer
        Dim Ndx As Integer
        Dim Idx As Integer
        Dim Dirname As String
        Dim Found As Boolean


        el = cSPI.MELRADEXEnter("RuleMasks.RemoveFolder", LandaRia.MELRADEXBase.EnterExitTraceLevels.spiTraceInfo)
        SubFolder = SubFolder.ToLower
        ' Process the directory masks
        ' testing to see if any are identical to the current subdirectory
        ' if so they do not need to be applied as that was done in earlier processing
        Do
            Found = False
            For Ndx = 1 To NumDirMasks
                Dirname = pDirMasks(Ndx).DirPath.ToLower
                ' The match is exact apart from case, with no wildcard handling. The outer loop
                ' repeats until every copy is gone.
                If SubFolder = Dirname Then
                    For Idx = Ndx + 1 To NumDirMasks
                        pDirMasks(Idx - 1) = pDirMasks(Idx)
                    Next
                    NumDirMasks -= 1
                    Found = True
                    Exit For
                End If
            Next
        Loop While Found

        cSPI.MELRADEXExit(el)

    End Sub

    Public Sub AddFolder(ByVal SubFolder As String, ByVal Exclude As Boolean)
        ' ****************************************************************************
        ' Name: AddFolder
        ' Description: Add a folder to the existing directory masks
        ' Returns: None
        ' Parameters:
        '   String - SubFolder - Subfolder to be added - CAUTION: should not be an absolute
        '                       or a relartive string beginning with precisely one "\"
        '   Boolean - Exclude  - Is the folder excluded
        '               As this routine is only used for the recursive
        '               progression to new leaf folders the mask is always added as
        '               "coming form the parent

        ' *****************************************************************************
        ' Change History:
        ' Date       Reason
        ' 2014-09-19 New function
        ' *****************************************************************************

        ' Entry Diagnostics
        Dim el As Integer


        el = cSPI.MELRADEXEnter("RuleMasks.AddFolder", LandaRia.MELRADEXBase.EnterExitTraceLevels.spiTraceInfo)
        NumDirMasks += 1
        If NumDirMasks > UBound(pDirMasks) Then
            ' The new mask is placed last, so under the last-match rule it overrides any earlier
            ' mask that matches the same folder.
            ReDim Preserve pDirMasks(0 To (NumDirMasks + MaskChunks))
        End If
        With pDirMasks(NumDirMasks)
            ' The text is stored as given, with no separator prefixing or character checks, so the
            ' caller must pass it already normalised.
            .DirPath = SubFolder
            .SubDirMask = SubFolder.ToLower
            .SubDirMask = cSPI.SPI_RemoveLikeCharacters(LCase(.SubDirMask))
            If ProcessSubDirs Then .SubDirMask &= "*"
            .Exclude = Exclude
        End With
        cSPI.MELRADEXExit(el)

    End Sub

    Public Function TestSubFolder(ByVal NewDirectory As String) As Boolean
        ' ****************************************************************************
        ' Routine: TestSubFolder()
        ' Description: This function performs a cursory examination of the sub directory
        '               and determines if it matches the inclusion criteria. The
        '               caller must test for any exclusion directory masks
        '               This method is used by filemon so as to know when to set
        '               an event true.  There are two conditions which must exist.
        '               1) matches the inclusion mask.  If not, then there is no
        '                  interest
        '               2) if it matches the inclusion mask, but has an exclude mask
        '                  in effect the sync will not need the folder and we do not
        '                  raise an event
        '               Changes are saved to the filemap and used in a subsequent sync
        '             
        ' Parameters:
        '   NewDirectory - directory to be tested
        ' Returns: true it matches inclusion masks, but not exclusions
        ' *****************************************************************************

        Dim LowerDir As String

        ' ****************************************************************************
        ' Main Body of the Function
        ' ****************************************************************************
        TestSubFolder = False
        Try
            Dim Ndx As Integer

            ' The folder is only lowercased here. No trailing "\" is added, unlike in
            ' MaskIncludesSubfolder, so the caller supplies the final form. The last matching mask
            ' decides.
            LowerDir = LCase(NewDirectory)
            For Ndx = 1 To NumDirMasks
                If LowerDir Like pDirMasks(Ndx).SubDirMask Then
                    TestSubFolder = Not pDirMasks(Ndx).Exclude
                End If
            Next

        Catch ex As Exception
            ' The error context is attached and the same exception is rethrown to the caller.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        End Try


    End Function

    Public Function AnySubfolderMasks(ByVal Folder As String) As Boolean

        ' ****************************************************************************
        ' Routine: AnySubfolderMasks()
        ' Description: Does any Non-Exclude subfolder Directory mask begin with Folder
        '               in the File Watcher we must determine for every folder if any
        '               of its subfolders may be monitored.  If none exist we do not
        '               add a watcher for changes to the disk or any other file monitor
        ' Parameters:
        '   ByVal Folder as string - This should end with the folder separator
        ' Returns:
        '       true if at least one match found
        ' ****************************************************************************

        Dim ReservedChars As Char() = {"*"c, "?"c} ' probably not reserved, but risky

        ' ****************************************************************************
        ' Main Body of the Function
        ' ****************************************************************************
        Dim DirPtr As Integer
        Dim lfolder As String

        AnySubfolderMasks = False
        lfolder = LCase(Folder)
        For DirPtr = 1 To NumDirMasks
            ' This is a plain prefix test against the lowercase pattern form. For example, Folder
            ' "\a\" finds "\a\b\*", and a mask equal to Folder also counts.
            If Not pDirMasks(DirPtr).Exclude AndAlso Left(pDirMasks(DirPtr).SubDirMask, lfolder.Length) = lfolder Then
                AnySubfolderMasks = True
                Exit For
            End If
        Next

    End Function

    Public Function AnySubfolderExclusions(ByVal Folder As String) As Boolean
        ' ****************************************************************************
        ' Routine: AnySubfolderExclusions()
        ' Description: Does any Subfolder Directory mask which Excludes begin with Folder
        '               This is used in the File Watcher.  When processing different 
        '               SyncIDs which intersect they must share a common filemap, which
        '               is potentially large.  Sometimes a subfolder is excluded, but
        '               for archive populations it has been automatically moved from
        '               the source machine to Archive.  This makes it possible to 
        '               include the same subfolder which is already in the filemap and
        '               recorded as EXCLUDED in such a way that the folder is included.
        '               This routine is used to determine if we need to record that
        '               exclusion information.
        ' Parameters:
        '   ByVal Folder as string - This should end with the folder separator
        ' Returns:
        '       true if at least one match found
        ' ****************************************************************************

        Dim ReservedChars As Char() = {"*"c, "?"c} ' probably not reserved, but risky

        ' ****************************************************************************
        ' Main Body of the Function
        ' ****************************************************************************
        Dim DirPtr As Integer
        Dim lfolder As String

        AnySubfolderExclusions = False
        lfolder = LCase(Folder)
        For DirPtr = 1 To NumDirMasks
            ' As with include masks, this is a plain prefix test. A single excluding mask at or
            ' below Folder is enough.
            If pDirMasks(DirPtr).Exclude AndAlso Left(pDirMasks(DirPtr).SubDirMask, lfolder.Length) = lfolder Then
                AnySubfolderExclusions = True
                Exit For
            End If
        Next

    End Function

    Public Function TestDirMasks(ByRef DirectoryName As String, ByRef IsParentDir As Boolean, ByRef RuleIsSkip As Boolean, ByVal SubdirLower As String) As Boolean
        ' ****************************************************************************
        ' Name: TestDirMasks()
        ' Description: used with filter by directory to test if
        '               - we want to save this directory and its files in the sync file
        '               - the folder is the parent
        ' Parameters:
        '   variables - Declare as STRING     DirectoryName
        '                        at a minimum TestDirMasks requires a declared string
        '                                     IsParentDir
        '                                     RuleIsSkip
        '               PARAMETERS            DirectoryName
        '                        this is a root path, directories of which may be
        '                        selected or rejected.  "/" is treated as a separator
        '                        The string may not begin with ".."
        '                        * Note there is no length limit restriction
        '                        * Note there is no object / character restriction
        '                        * Note there is no testing for accessible path
        '                          of a remote
        '                        * Note ".", "..", and backslash backslash results in
        '                          a bad folder mask
        '                        * the string is converted to lower case not satisfy
        '                        * leading & trailing / converted to single \
        '                        * Note the string must be normalized to single leading
        '                          and trailing Path Separators
        '                        RuleIsSkip if the masks are processing a Skip, then
        '                          all folders must be added by another rule
        '                                     True if no folder should be added, only
        '                                     potential parents of a Non-Skip mask
        '                                     False if a folder should be added if
        '                                     the masks add the folder, or if it is
        '                                     a potential parent
        '                                     IsParentDir as boolean
        '                        add a Directory name which is prefix of an inclusion
        '                        directory mask
        '                        BUT REJECTED BY EXCLUSION DIRECTORY MASK
        ' Returns: true if the Path is accepted, false if rejected
        ' ****************************************************************************
        ' Change History:
        ' Date      Reason
        ' 12/18/09  Strip off the "*"
        '               allow the pChangedPath to be converted to lower case
        '               include to a single directory separator character
        '               then add

        Dim ptr As Integer
        Dim IsParentDirPtr As Integer
        Dim SubDir As String

        ' we always need to test if the folder gets put in the filemap.
        ' we must test if the sync folder or one of its subfolders has any items to sync.
        ' In other words, if the folder "CHANGED PATH" might lead to a subfolder that COULD sync,
        ' then we test for the exclude masks.  We cannot test with File Masks

        SubDir = SubdirLower & LCase(DirectoryName) & "\"
        ' The starting value comes from the general include test. It holds only for non-Skip
        ' rules, or when subfolders are processed, and only when the file masks apply to folders.
        ' When ApplyToDir is set, the loop below decides again, with the last match winning.
        TestDirMasks = MaskIncludesSubfolder(SubDir) AndAlso (ProcessSubDirs OrElse Not RuleIsSkip) AndAlso ApplyToDir
        For ptr = 1 To NumDirMasks

            ' **********************************************************************
            ' Determine Current folder is added to FileMap and whether it is 
            ' explicitly included or excluded.  If the rule is only a filter rule
            ' we do not need to save it in the filemap.
            ' **********************************************************************
            If ApplyToDir Then
                If SubDir Like pDirMasks(ptr).SubDirMask Then
                    TestDirMasks = Not pDirMasks(ptr).Exclude
                End If
            ElseIf SubDir Like pDirMasks(ptr).SubDirMask AndAlso Not RuleIsSkip Then
                ' In filter-only rules the folder is not accepted here; a matching mask only marks
                ' whether it can lead to included content. This assignment can also reset
                ' IsParentDir to False, so the caller must set its starting value.
                IsParentDir = Not pDirMasks(ptr).Exclude
            End If

            If Not RuleIsSkip Then
                If Not pDirMasks(ptr).Exclude Then
                    ' The parent test compares only the part of an include mask before its first
                    ' wildcard. Without a wildcard, the whole path is used.
                    IsParentDirPtr = pDirMasks(ptr).DirPath.IndexOfAny({"*"c, "?"c})
                    If IsParentDirPtr = -1 Then
                        ' For example, a mask path of "\a\b\c\" cut to the length of "\a\" gives
                        ' "\a\", so "\a\" is marked as a parent. When SubDir is longer than the
                        ' mask path, it must match the whole mask path.
                        If SubDir Like cSPI.SPI_RemoveLikeCharacters(LCase(Left(pDirMasks(ptr).DirPath, Len(SubDir)))) Then
                            ' multi character but SubDir is too short
                            IsParentDir = True
                        End If
                    Else
                        ' For example, "\a\*\x\" has its first wildcard at position 3, so only the
                        ' first three characters, "\a\", are compared.
                        If Left(SubDir, IsParentDirPtr) Like cSPI.SPI_RemoveLikeCharacters(LCase(Left(pDirMasks(ptr).DirPath, IsParentDirPtr))) Then
                            IsParentDir = True
                        End If
                    End If
                End If

            End If
        Next
        ' **********************************************************************

        If ProcessSubDirs Then
            ' In a recursive non-Skip rule, an accepted folder is also treated as a parent,
            ' because its subfolders are accepted too.
            If TestDirMasks Then
                If Not RuleIsSkip Then IsParentDir = True
            End If
        End If

    End Function

    Public Function TestFileMasks(ByRef FileName As String) As Boolean
        ' ****************************************************************************
        ' Function name: TestFileMasks()
        ' Description: Test a file against the file mask set
        ' Parameters:
        '   FileName - File to be tested
        '               * Note if no "." character appears, we MUST add it.
        ' Returns: true or false depending on test results
        ' ****************************************************************************
        ' Change History:
        ' Date       Reason
        ' 12/10/03   Append "." if no "." in pChangedPath
        ' 08/29/2008 Remove wildcard test 
        ' ****************************************************************************

        Dim ptr As Integer
        Dim tstr As String

        ' YES we always test file masks

        TestFileMasks = False
        ' A name without "." gets one appended, the same way masks were normalised in Initialize.
        ' For example, "README" is tested as "readme.", which matches the mask "readme." and the
        ' mask "*.".
        If InStr(FileName, ".") = 0 Then
            tstr = LCase(FileName) & "."
        Else
            tstr = LCase(FileName)
        End If
        For ptr = 1 To NumMasks
            ' Masks are tried in list order and the last one that matches decides, so a later
            ' exclude overrides an earlier include and the other way round. If no mask matches,
            ' the file is rejected.
            If tstr Like pFileMasks(ptr).MaskLowercase Then
                TestFileMasks = Not pFileMasks(ptr).Exclude
            End If
        Next

    End Function

    ' The WPF theme is named here alone, so the methods that report through it compile without WPF (Mono has none).
    Private Sub NotifyError(ex As Exception)
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
    End Sub

End Class
End Namespace
