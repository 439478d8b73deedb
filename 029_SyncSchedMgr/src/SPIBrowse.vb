Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.InteropServices
Imports SPICommonSource

Namespace SyncSchedMgr
''' <summary>
''' Shows the shell browse dialog in computer-only mode. Returns the chosen computer's display name,
''' or "" on cancel.
''' </summary>
Class SPIBrowse

    Const ModuleName As String = "SPIBrowse"

    ''' <summary>
    ''' Field order and types must match the native BROWSEINFOW layout, because the structure is
    ''' passed ByRef to SHBrowseForFolderW. Strings are marshaled as UTF-16.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=8)>
    Structure BROWSEINFO
        Public hwndOwner As IntPtr
        Public pidlRoot As IntPtr
        Public pszDisplayName As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpszTitle As String
        Public ulFlags As Integer
        <MarshalAs(UnmanagedType.FunctionPtr)> Public lpfn As BFFCALLBACK
        Public lParam As IntPtr
        Public iImage As Integer
    End Structure

    Private Enum BrowseFlags
        BIF_RETURNONLYFSDIRS = 1            'only file system directories.
        BIF_DONTGOBELOWDOMAIN = 2           'Don't traverse below domain level in net tree
        BIF_STATUSTEXT = 4                  'put status text control on dialog - not supported in new UI
        BIF_RETURNFSANCESTORS = &H8         'the current selection to be an ancestor of a file system
        BIF_EDITBOX = &H10                  'Include an edit control
        BIF_VALIDATE = &H20                 'edit control put something valid. Else return CANCEL. valid only with BIF_EDITBOX
        BIF_NEWDIALOGSTYLE = &H40           'New UI with resizing and a "make new directory" button (only works on Win2000+)
        BIF_USENEWUI = &H40 Or &H10         'older versions of SHBrowseForFolder will treat BIF_USENEWUI as BIF_EDITBOX
        BIF_BROWSEINCLUDEURLS = &H80        'allow URLs
        BIF_UAHINT = &H100                  'add a UA hint above tree view (pidlRoot must be NULL)
        BIF_NONEWFOLDERBUTTON = &H200       'no "make new directory" button
        BIF_NOTRANSLATETARGETS = &H400      'Handy if pidlRoot is set since returned IDs may be relative to pidlRoot
        BIF_BROWSEFORCOMPUTER = &H1000      'Only returns computers
        BIF_BROWSEFORPRINTER = &H2000       'Only returns printers
        BIF_BROWSEINCLUDEFILES = &H4000     'Ignored by Win2000
        BIF_SHAREABLE = &HFFFF8000          'Don't exclude shared directories
    End Enum

    ''' <summary>
    ''' Methods are called through the COM vtable by position, so their declared order must not
    ''' change.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000002-0000-0000-C000-000000000046")>
    Public Interface IMalloc

        <PreserveSig()> Function Alloc(ByVal cb As Integer) As IntPtr
        <PreserveSig()> Function Realloc(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr
        <PreserveSig()> Sub Free(ByVal pv As IntPtr)
        <PreserveSig()> Function GetSize(ByVal pv As IntPtr) As Integer
        <PreserveSig()> Function DidAlloc(ByVal pv As IntPtr) As Integer
        <PreserveSig()> Sub HeapMinimize()

    End Interface

    ''' <summary>
    ''' Shell allocator used to release PIDLs that the shell returns.
    ''' </summary>
    Private Shared Function GetSHMalloc() As IMalloc
        Dim i As IMalloc = Nothing
        SHGetMalloc(i)
        Return i
    End Function

    <DllImport("shell32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Public Shared Function SHGetMalloc(ByRef ppMalloc As IMalloc) As Integer
    End Function

    <DllImport("shell32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Public Shared Function SHGetSpecialFolderLocation(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByRef ppidl As IntPtr) As Integer
    End Function

    <DllImport("shell32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Public Shared Function SHGetPathFromIDList(ByVal pidl As IntPtr, ByVal Path As System.Text.StringBuilder) As Integer
    End Function

    <DllImport("shell32", EntryPoint:="SHBrowseForFolderW", CharSet:=CharSet.Unicode, ExactSpelling:=True, SetLastError:=True)>
    Public Shared Function SHBrowseForFolder(ByRef bi As BROWSEINFO) As IntPtr
    End Function

    Public Delegate Function BFFCALLBACK(ByVal hwnd As IntPtr, ByVal uMsg As UInt32, ByVal lParam As IntPtr, ByVal lpData As IntPtr) As Integer

    <Flags()>
    Public Enum BffStyles
        RestrictToFilesystem = &H1
        RestrictToDomain = &H2
        RestrictToSubfolders = &H8
        ShowTextBox = &H10
        ValidateSelection = &H20
        NewDialogStyle = &H40
        BrowseForComputer = &H1000
        BrowseForPrinter = &H2000
        BrowseForEverything = &H4000
    End Enum

    Function SPI_BrowseComputer(Optional ByRef HelpText As String = "") As String

        Const ProcName As String = "SPI_BrowseComputer"

        Dim I As BROWSEINFO
        Dim Path As String
        Dim SPIContext As Integer
        Dim Style As BffStyles = BffStyles.BrowseForComputer
        Dim SpacePointer As IntPtr
        Dim pidl As IntPtr

        I = New BROWSEINFO
        Path = ""

        Try

            'enter procedure
            SPIContext = cSPI.MELRADEXEnter(ModuleName + "." + ProcName, LandaRia.MELRADEXBase.EnterExitTraceLevels.Wrapper)


            I.pidlRoot = IntPtr.Zero
            ' pidlRoot receives the PIDL of special folder &H12, which becomes the root of the
            ' browse tree.
            SHGetSpecialFolderLocation(IntPtr.Zero, &H12, I.pidlRoot)

            ' SHBrowseForFolder writes the selected item's display name here. 520 bytes holds 260
            ' UTF-16 characters including the terminator.
            SpacePointer = cSPIW.SPI_MemoryAllocate(520)
            I.pszDisplayName = SpacePointer

            If Not IsNothing(HelpText) Then
                I.lpszTitle = HelpText
            End If

            ' Only BrowseForComputer (&H1000) is set, so only computers can be chosen. lpfn stays
            ' Nothing, so no callback is installed.
            I.ulFlags = CType(Style, Integer)

            pidl = SHBrowseForFolder(I)

            'if non-empty response - read the chosen name
            If Not pidl.Equals(IntPtr.Zero) Then

                ' A non-zero PIDL means OK was pressed. The name comes from the display buffer
                ' because a computer is not a file system folder. The PIDL was allocated by the
                ' shell, so the shell allocator frees it.
                Path = Marshal.PtrToStringUni(I.pszDisplayName)

                'find the dialog manager and tell it to free
                GetSHMalloc().Free(pidl)
            End If

            If Not I.pidlRoot.Equals(IntPtr.Zero) Then
                GetSHMalloc().Free(I.pidlRoot)
            End If

            cSPIW.SPI_MemoryFree(SpacePointer)


        Catch ex As Exception

            'display the error without exiting
            SchedMgrGlobals.g_WPFThemes.DebugNotify(ex)

        End Try

        'exit procedure
        cSPI.MELRADEXExit(SPIContext)

        ' Stays "" when the dialog is cancelled or an exception was caught.
        Return Path

    End Function

End Class
End Namespace
