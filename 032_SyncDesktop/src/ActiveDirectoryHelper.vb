' A WPF-bindable model for picking Windows users and groups: the local computer and the domains
' form a tree, a chosen entry is searched, and the checked results are collected. Construction
' seeds two roots. Expanding the dummy "Domains" root loads domains on a background task, first
' from the current forest and otherwise through the WinNT provider. Selecting an entry clears the
' results and probes LDAP in the background. LoadGroupsAndUser then searches by LDAP or by WinNT
' enumeration, depending on that probe, or validates a typed account in AddEntry mode, and appends
' well-known accounts. Collection changes from worker threads are marshalled onto the application
' dispatcher, and PropertyChanged keeps bindings current.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Threading
Imports System.Windows
Imports LandaRia
Namespace SyncDesktop
Public Class ActiveDirectoryHelper
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Prefix for the trace names passed to cSPI.MELRADEXEnter, so each method traces as
    ''' "ActiveDirectoryHelper.&lt;method&gt;".
    ''' </summary>
    Const ModuleName As String = "ActiveDirectoryHelper"

    ''' <summary>
    ''' Seeds DirectoryEntries at construction, so a bound tree has its two roots before any user
    ''' action.
    ''' </summary>
    Public Sub New()
        Call LoadInitialDirectoryEntries()
    End Sub
    ''' <summary>
    ''' Search modes; AddEntry is not a filter but makes GetGroupsAndUsers validate and add the
    ''' typed account name instead of searching.
    ''' </summary>
    Public Enum DEFilterTypes
        NoFilter
        StartsWith
        ExactMatch
        AddEntry
    End Enum

    ''' <summary>
    ''' Item type for FilterTypes, pairing the label a UI shows with the mode it selects.
    ''' </summary>
    Public Class DirectoryEntryFilter
        Public Property DisplayText As String
        Public Property FilterType As DEFilterTypes
    End Class

    ''' <summary>
    ''' The first line of the message depends on whether a real entry is selected, meaning one that
    ''' is not Nothing and not the dummy Domains node. The SelectedDirectoryEntryInfo setter raises
    ''' a change for this property on every selection.
    ''' </summary>
    Public ReadOnly Property EmptyContentMessage As String
        Get
            If m_SelectedDirectoryEntryInfo Is Nothing OrElse m_SelectedDirectoryEntryInfo.SchemaType = DirectoryEntryInfo.DeschemaType.dummy Then
                Return SPI_Msg(6506) & vbNewLine & vbNewLine & SPI_Msg(6507)
            Else
                Return SPI_Msg(3857) & vbNewLine & vbNewLine & SPI_Msg(6507)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Recounted on each read; bindings re-read it only when CheckedChanged raises its change
    ''' notification.
    ''' </summary>
    Public ReadOnly Property SelectedUserGroupCount As Integer
        Get
            Return (From fn In m_FilteredUsersAndGroups
                    Where fn.IsChecked = True).Count
        End Get
    End Property

    ''' <summary>
    ''' Raises PropertyChanged only on an actual change; the SelectedDirectoryEntryInfo setter sets
    ''' the mode through here, so a bound selector follows it.
    ''' </summary>
    Public Property SelectedFilterType As DEFilterTypes
        Get
            Return m_SelectedFilterType
        End Get
        Set(value As DEFilterTypes)
            If value = m_SelectedFilterType Then Return
            m_SelectedFilterType = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedFilterType"))

        End Set
    End Property

    ''' <summary>
    ''' Built lazily on the first read and cached, adding only while empty so repeated reads don't
    ''' duplicate entries; the add order is the order a UI lists them.
    ''' </summary>
    Public ReadOnly Property FilterTypes As ObservableCollection(Of DirectoryEntryFilter)
        Get
            If m_FilterTypes.Count = 0 Then
                Dim DEF As New DirectoryEntryFilter With {.DisplayText = SPI_Msg(6508), .FilterType = DEFilterTypes.NoFilter}
                m_FilterTypes.Add(DEF)
                DEF = New DirectoryEntryFilter With {.DisplayText = SPI_Msg(6509), .FilterType = DEFilterTypes.StartsWith}
                m_FilterTypes.Add(DEF)
                DEF = New DirectoryEntryFilter With {.DisplayText = SPI_Msg(6510), .FilterType = DEFilterTypes.ExactMatch}
                m_FilterTypes.Add(DEF)
                DEF = New DirectoryEntryFilter With {.DisplayText = "Add name", .FilterType = DEFilterTypes.AddEntry}
                m_FilterTypes.Add(DEF)
            End If

            Return m_FilterTypes
        End Get
    End Property
    ''' <summary>
    ''' Set by worker tasks to show progress and cleared to an empty string when idle; raises a
    ''' change on every set, even when the value is unchanged.
    ''' </summary>
    Public Property BusyMessage As String
        Get
            Return m_BusyMessage
        End Get
        Set(value As String)
            m_BusyMessage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
        End Set
    End Property

    ''' <summary>
    ''' The setter trims before comparing, so "  abc " after "abc" raises nothing, and the searches
    ''' read the trimmed m_FilterText. The comparison is case-sensitive, so "ABC" replacing "abc"
    ''' does raise a change.
    ''' </summary>
    Public Property FilterText As String
        Get
            Return m_FilterText
        End Get
        Set(ByVal value As String)
            Dim curValue As String = value.Trim
            If String.Compare(curValue, m_FilterText) = 0 Then Return
            m_FilterText = curValue
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FilterText"))
        End Set
    End Property

    ''' <summary>
    ''' Tree roots: the local computer and the Domains placeholder, under which domain children are
    ''' added on demand.
    ''' </summary>
    Public ReadOnly Property DirectoryEntries As ObservableCollection(Of DirectoryEntryInfo)
        Get
            Return m_DirectoryEntries
        End Get
    End Property
    ''' <summary>
    ''' Search results: cleared on a selection change and at the start of each non-AddEntry search,
    ''' then appended to by the searches, AddWellKnownAccountInfo and AddGroupToList.
    ''' </summary>
    Public ReadOnly Property FilteredUsersAndGroups As ObservableCollection(Of DirectoryEntryInfo)
        Get
            Return m_FilteredUsersAndGroups
        End Get
    End Property

    ''' <summary>
    ''' Returns a new list of the checked results, so a caller can change the list without touching
    ''' the bound collection.
    ''' </summary>
    Public ReadOnly Property SelectedGroups As List(Of DirectoryEntryInfo)
        Get
            Dim lst As New List(Of DirectoryEntryInfo)
            For Each de In (From fn In m_FilteredUsersAndGroups
                Where fn.IsChecked = True)
                lst.Add(de)

            Next
            Return lst
        End Get
    End Property

    ''' <summary>
    ''' Selecting resets the mode, the results and the LDAP flag; a reference-equal value is
    ''' ignored.
    ''' </summary>
    Public Property SelectedDirectoryEntryInfo As DirectoryEntryInfo
        Get
            Return m_SelectedDirectoryEntryInfo
        End Get
        Set(ByVal value As DirectoryEntryInfo)
            If value Is m_SelectedDirectoryEntryInfo Then Return
            ' Nothing or the Domains placeholder selects AddEntry, because there is nothing to
            ' search; a real computer or domain defaults to StartsWith.
            If value Is Nothing OrElse value.SchemaType = DirectoryEntryInfo.DeschemaType.dummy Then
                SelectedFilterType = DEFilterTypes.AddEntry
            Else
                SelectedFilterType = DEFilterTypes.StartsWith
            End If
            m_SelectedDirectoryEntryInfo = value
            ' Results of the previous entry are dropped before the change notifications go out.
            m_FilteredUsersAndGroups.Clear()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedDirectoryEntryInfo"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EmptyContentMessage"))
            ' No probe runs for Nothing or the placeholder, so m_CanUseLDAP keeps whatever value
            ' it already had.
            If m_SelectedDirectoryEntryInfo Is Nothing OrElse
                m_SelectedDirectoryEntryInfo.SchemaType = DirectoryEntryInfo.DeschemaType.dummy Then Return
            m_CanUseLDAP = False
            ' The task's Finally clears this once the bind attempt ends, whether it succeeded or
            ' threw.
            BusyMessage = SPI_Msg(6512) & SPI_Msg(3729)
            Dim tsk As Task = Task.Factory.StartNew(
               Sub()
                   ' Reading Name forces the LDAP bind, which a bare constructor does not do.
                   ' Success sets m_CanUseLDAP so GetGroupsAndUsers queries by LDAP; any failure
                   ' leaves it False, and the WinNT provider is used instead. The flag is reset
                   ' before the probe starts, so a search started before it finishes uses the
                   ' WinNT provider.
                   Dim m_de As New System.DirectoryServices.DirectoryEntry("LDAP://" & m_SelectedDirectoryEntryInfo.Name)
                   Try
                       Dim prop As String = m_de.Name
                       m_CanUseLDAP = True
                   Catch ex As Exception
                       m_CanUseLDAP = False
                   Finally
                       BusyMessage = ""
                   End Try

               End Sub)
        End Set
    End Property

    ''' <summary>
    ''' The computer root has load-on-demand off because it has no children to fetch. The dummy
    ''' "Domains" root has it on, so expanding that root reaches LoadOnDemandDirectoryEntries. An
    ''' exception goes to DebugNotify and keeps any root already added.
    ''' </summary>
    Private Sub LoadInitialDirectoryEntries()
        Try
            Dim dei As New DirectoryEntryInfo(Me)
            With dei
                .Name = SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
                .SchemaType = DirectoryEntryInfo.DeschemaType.computer
                .SID = ""
                .Description = SPI_Msg(6513)
                .IsLoadOnDemandEnabled = False
            End With
            m_DirectoryEntries.Add(dei)

            dei = New DirectoryEntryInfo(Me)
            With dei
                .Name = "Domains"
                .SchemaType = DirectoryEntryInfo.DeschemaType.dummy
                .SID = ""
                .Description = SPI_Msg(6514)
                .IsLoadOnDemandEnabled = True
            End With
            m_DirectoryEntries.Add(dei)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only the dummy placeholder has children to load; for any other node, load-on-demand is
    ''' switched off and nothing is fetched. The load runs on a task and this method returns at
    ''' once, so the trace exit in Finally marks the start of the load, not its end.
    ''' </summary>
    Public Sub LoadOnDemandDirectoryEntries(ParentDirectoryEntryInfo As DirectoryEntryInfo)

        Dim aphStackMark As Integer
        Try
            aphStackMark = cSPI.MELRADEXEnter(ModuleName & ".LoadOnDemandDirectoryEntries", MELRADEXBase.EnterExitTraceLevels.Normal)
            If Not ParentDirectoryEntryInfo.SchemaType = DirectoryEntryInfo.DeschemaType.dummy Then
                ParentDirectoryEntryInfo.IsLoadOnDemandEnabled = False
                Return
            End If

            Dim tsk = Task.Factory.StartNew(
                Sub()

                    ' LoadDomains catches its own exceptions, so the reset below is reached after
                    ' every load.
                    BusyMessage = SPI_Msg(6515)
                    LoadDomains(ParentDirectoryEntryInfo)
                    BusyMessage = ""

                End Sub)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            cSPI.MELRADEXExit(aphStackMark)

        End Try
    End Sub

    ''' <summary>
    ''' The WinNT provider is used only when LoadDomainsFromForest returns False. If the forest loop
    ''' throws after adding some domains, those stay, and the WinNT results are added after them.
    ''' </summary>
    Private Sub LoadDomains(ParentDEI As DirectoryEntryInfo)
        Dim aphStackMark As Integer
        Try

            aphStackMark = cSPI.MELRADEXEnter(ModuleName & ".LoadDomains", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' first try and load domains from the forest
            If LoadDomainsFromForest(ParentDEI) = False Then LoadDomainsWithNTProvider(ParentDEI)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(aphStackMark)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the current forest was obtained and all its domains were added. An
    ''' exception from GetCurrentForest or from the loop is reported and yields False.
    ''' </summary>
    Public Function LoadDomainsFromForest(ParentDEI As DirectoryEntryInfo) As Boolean
        Dim Result As Boolean = False
        Dim aphStackMark As Integer
        Try
            aphStackMark = cSPI.MELRADEXEnter(ModuleName & ".LoadDomainsFromForest", MELRADEXBase.EnterExitTraceLevels.Normal)

            Dim f As DirectoryServices.ActiveDirectory.Forest = ActiveDirectory.Forest.GetCurrentForest
            If f IsNot Nothing Then
                For Each d As ActiveDirectory.Domain In (From IDX In f.Domains Select CType(IDX, ActiveDirectory.Domain))
                    Dim childDE As DirectoryEntryInfo
                    childDE = New DirectoryEntryInfo(Me)
                    With childDE
                        ' Reduces a DNS name to its first label: for "emea.corp.local",
                        ' IndexOf(".") is 4, so Name becomes "EMEA". A name without a dot is kept
                        ' as it is and is not upper-cased.
                        Dim nPos As Integer = d.Name.IndexOf(".")
                        If nPos > -1 Then
                            .Name = d.Name.Substring(0, nPos).ToUpperInvariant
                        Else
                            .Name = d.Name
                        End If

                        .SchemaType = DirectoryEntryInfo.DeschemaType.domain
                        .SID = ""
                        .Description = ""
                        .DomainName = .Name
                    End With
                    ' A UI-bound ObservableCollection must change on the dispatcher thread. The
                    ' add runs inline there, and otherwise Invoke blocks until the add completes,
                    ' which keeps children in enumeration order.
                    If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                        ParentDEI.Children.Add(childDE)
                    Else
                        Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                                                              Sub()
                                                                  ParentDEI.Children.Add(childDE)
                                                              End Sub)

                    End If

                Next
                Result = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.MELRADEXExit(aphStackMark)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Enumerates the WinNT namespace root, with the schema filter keeping only Domain-class
    ''' children. An exception is reported, and domains added before it remain.
    ''' </summary>
    Public Sub LoadDomainsWithNTProvider(ParentDEI As DirectoryEntryInfo)
        Dim aphStackMark As Integer
        Try


            aphStackMark = cSPI.MELRADEXEnter(ModuleName & ".LoadDomainsWithNTProvider", MELRADEXBase.EnterExitTraceLevels.Normal)

            Dim deParent As New DirectoryEntry("WinNT:")

            deParent.Children.SchemaFilter.Add("Domain")
            For Each de As DirectoryEntry In deParent.Children
                Dim childDE As DirectoryEntryInfo

                childDE = New DirectoryEntryInfo(Me)
                With childDE
                    .Name = de.Name
                    .SchemaType = DirectoryEntryInfo.DeschemaType.domain
                    .SID = ""
                    .Description = ""
                    ' Each domain is a leaf here, so expanding it requests no further children.
                    .IsLoadOnDemandEnabled = False
                    .DomainName = .Name

                End With
                If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                    ParentDEI.Children.Add(childDE)
                Else
                    Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                                                      Sub()
                                                          ParentDEI.Children.Add(childDE)
                                                      End Sub)

                End If
            Next


        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            cSPI.MELRADEXExit(aphStackMark)
        End Try
    End Sub


    ''' <summary>
    ''' Returns at once while the search runs on a task; the Finally clears BusyMessage even when
    ''' the search throws. Callers get no completion signal and see results only through the
    ''' collection's change notifications.
    ''' </summary>
    Public Sub LoadGroupsAndUser()
        'now compute the relevant groups
        Dim tsk = Task.Factory.StartNew(
                Sub()
                    Try
                        BusyMessage = SPI_Msg(6516)
                        GetGroupsAndUsers()

                    Catch ex As Exception
                        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                    Finally
                        BusyMessage = ""
                    End Try

                End Sub)
    End Sub

    ''' <summary>
    ''' Once FilterText is cleared at the end, the next search starts with no filter unless new text
    ''' is typed.
    ''' </summary>
    Private Sub GetGroupsAndUsers()
        Dim aphStartmark As Integer
        Try


            aphStartmark = cSPI.MELRADEXEnter(ModuleName & ".GetGrousAndUsers", MELRADEXBase.EnterExitTraceLevels.Normal)
            ' This check comes before the Nothing check, so an account can be added with no entry
            ' selected.
            If SelectedFilterType = DEFilterTypes.AddEntry Then
                AddGroupToList()
                Return
            End If
            If m_SelectedDirectoryEntryInfo Is Nothing Then Exit Sub
            Dim searchString As String = ""

            cSPI.cMELRADEXLog.InsertMsg(String.Format("Search text is {0}", m_FilterText), True, True)


            ' Invoke waits for the clear to finish, so no old result is left when the new results
            ' start arriving.
            If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                m_FilteredUsersAndGroups.Clear()
            Else
                Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                                                      Sub()
                                                          m_FilteredUsersAndGroups.Clear()
                                                      End Sub)
            End If

            If m_CanUseLDAP Then
                Dim deParent As New System.DirectoryServices.DirectoryEntry("LDAP://" & m_SelectedDirectoryEntryInfo.Name)

                Dim ds As DirectoryServices.DirectorySearcher = New System.DirectoryServices.DirectorySearcher(deParent)

                ' With "ad" in StartsWith mode, this builds
                ' (&(|(objectCategory=group)(objectCategory=person))(|(cn=ad*)(samAccountName=ad*))).
                ' ExactMatch drops both asterisks. Empty text leaves only the category clause
                ' inside (&...).
                searchString = "(&(|(objectCategory=group)(objectCategory=person))"
                If Not String.IsNullOrEmpty(m_FilterText) Then
                    ' Escaping makes typed parentheses and backslashes match literally instead of
                    ' changing the filter's structure.
                    Dim filterValue As String = EscapeLdapFilterValue(m_FilterText)
                    searchString &= "(|(cn=" & filterValue
                    If m_SelectedFilterType = DEFilterTypes.StartsWith Then
                        searchString &= "*)(samAccountName=" & filterValue & "*))"
                    Else
                        searchString &= ")(samAccountName=" & filterValue & "))"
                    End If
                End If
                searchString &= ")"

                ds.Filter = searchString
                Dim src As DirectoryServices.SearchResultCollection = ds.FindAll

                For Each srIDX As System.DirectoryServices.SearchResult In src
                    Dim DirEntry As System.DirectoryServices.DirectoryEntry
                    DirEntry = srIDX.GetDirectoryEntry()

                    If DirEntry IsNot Nothing Then
                        Dim deChild As DirectoryEntryInfo
                        deChild = New DirectoryEntryInfo(Me)
                        With deChild
                            ' samAccountName is preferred for Name; when it is absent, Name falls
                            ' back to the object's Name property, copied into FullName just below.
                            If (DirEntry.Properties.Contains("samAccountName")) Then
                                .Name = DirEntry.Properties("samAccountName").Value.ToString
                            End If
                            ' Holds the SID text, or "" when the entry has no objectSid.
                            .SID = SIDToString(DirEntry)

                            .FullName = DirEntry.Properties("Name").Value.ToString
                            If String.IsNullOrEmpty(.Name) Then .Name = .FullName
                            .Description = ""
                            If (DirEntry.Properties.Contains("Description")) Then

                                .Description = DirEntry.Properties("Description").Value.ToString
                            End If
                            .DomainName = m_SelectedDirectoryEntryInfo.Name
                        End With
                        If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                            m_FilteredUsersAndGroups.Add(deChild)
                        Else
                            Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                                                                  Sub()
                                                                      m_FilteredUsersAndGroups.Add(deChild)
                                                                  End Sub)

                        End If
                        ' Each entry is disposed once its data is copied into the
                        ' DirectoryEntryInfo; the result collection, searcher and root are
                        ' disposed after the loop.
                        DirEntry.Dispose()
                    End If

                Next
                src.Dispose()
                ds.Dispose()
                deParent.Dispose()
                ' Well-known accounts are appended after the directory results, and
                ' AddWellKnownAccountInfo skips any name already listed.
                AddWellKnownGroups()

            Else
                ' DirectorySearcher does not work with the WinNT provider, so this path enumerates
                ' every user and group of the computer or domain and filters by name in the loop.
                Dim deParent As New System.DirectoryServices.DirectoryEntry("WinNT://" & m_SelectedDirectoryEntryInfo.Name)
                deParent.Children.SchemaFilter.Add("User")
                deParent.Children.SchemaFilter.Add("Group")
                For Each deChild As System.DirectoryServices.DirectoryEntry In deParent.Children
                    Dim NameFound As Boolean = False
                    ' Uses the same modes as the LDAP filter but matches only Name,
                    ' case-insensitively. Any mode other than StartsWith, such as ExactMatch,
                    ' compares the whole name.
                    If Not String.IsNullOrEmpty(m_FilterText) Then
                        If m_SelectedFilterType = DEFilterTypes.StartsWith Then
                            If deChild.Name.StartsWith(m_FilterText, StringComparison.OrdinalIgnoreCase) Then
                                NameFound = True
                            End If
                        Else
                            If String.Compare(deChild.Name, m_FilterText, True) = 0 Then
                                NameFound = True
                            End If
                        End If
                    Else
                        NameFound = True
                    End If
                    If NameFound Then
                        Dim deChildInfo As DirectoryEntryInfo
                        deChildInfo = New DirectoryEntryInfo(Me)
                        With deChildInfo
                            .Name = deChild.Name
                            .FullName = ""
                            ' FullName is read only for users; groups keep "".
                            If deChild.SchemaClassName = "User" Then
                                .FullName = deChild.Properties("FullName").Value.ToString
                            End If
                            .SID = SIDToString(deChild)
                            .Description = deChild.Properties("Description").Value.ToString
                            .DomainName = m_SelectedDirectoryEntryInfo.Name
                        End With
                        If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                            m_FilteredUsersAndGroups.Add(deChildInfo)
                        Else
                            Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                                                                  Sub()
                                                                      m_FilteredUsersAndGroups.Add(deChildInfo)

                                                                  End Sub)

                        End If
                    End If

                Next
                AddWellKnownGroups()


            End If
            ' Clears the typed text after each search, and the setter's change notification
            ' empties a bound text box.
            FilterText = ""
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            cSPI.MELRADEXExit(aphStartmark)
        End Try


    End Sub

    ''' <summary>
    ''' Replaces backslash, parentheses and NUL with a backslash plus two hex digits, so "a(b)"
    ''' becomes "a\28b\29". An asterisk is left unchanged, so a typed * still acts as a wildcard.
    ''' Null or empty input is returned as it is.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "\"c : sb.Append("\5c")
                Case "("c : sb.Append("\28")
                Case ")"c : sb.Append("\29")
                Case ChrW(0) : sb.Append("\00")
                Case Else : sb.Append(ch)
            End Select
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Splits the typed text at the first backslash, or else the first forward slash, so
    ''' "DOM\svc_backup" gives domain "DOM" and account "svc_backup". Without a separator, the
    ''' selected entry's name becomes the domain. The account is then resolved and added as an
    ''' "other" entry.
    ''' </summary>
    Private Sub AddGroupToList()
        Dim aphStackmark As Integer
        Try
            aphStackmark = cSPI.MELRADEXEnter(ModuleName & ".AddGroupToList", MELRADEXBase.EnterExitTraceLevels.Normal)
            BusyMessage = SPI_Msg(6517)
            ' Empty text shows an alert and adds nothing; the Finally still clears BusyMessage.
            If String.IsNullOrEmpty(FilterText) Then
                g_WPFThemes.DisplayAlert(SPI_Msg(3919), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Return
            End If

            Dim EnteredAccountName As String = m_FilterText
            Dim sDomainName As String = ""
            Dim sAccountName As String = ""
            Dim nPos As Integer = EnteredAccountName.IndexOf("\")
            If nPos = -1 Then nPos = EnteredAccountName.IndexOf("/")
            If nPos <> -1 Then
                sDomainName = EnteredAccountName.Substring(0, nPos)
                sAccountName = EnteredAccountName.Substring(nPos + 1)

            Else
                sAccountName = EnteredAccountName
                If m_SelectedDirectoryEntryInfo IsNot Nothing Then sDomainName = m_SelectedDirectoryEntryInfo.Name
            End If
            Dim oAct As New System.Security.Principal.NTAccount(sDomainName, sAccountName)
            Dim IsValid As Boolean = False
            Try
                ' Translating to a SID checks that the name resolves. On failure the user is asked
                ' whether to add it anyway, and that answer becomes IsValid.
                Dim sideNT As System.Security.Principal.SecurityIdentifier = DirectCast(oAct.Translate(GetType(System.Security.Principal.SecurityIdentifier)), System.Security.Principal.SecurityIdentifier)
                IsValid = True

                ' With an empty domain, the entered name is replaced by the qualified form the SID
                ' translates back to.
                If sDomainName.Length = 0 Then EnteredAccountName = sideNT.Translate(GetType(System.Security.Principal.NTAccount)).Value

            Catch ex As Exception
                IsValid = g_WPFThemes.DisplayConfirm(SPI_Msg(3858) & vbNewLine & SPI_Msg(6116), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True)
            End Try

            If IsValid Then

                Dim deNew As DirectoryEntryInfo
                deNew = New DirectoryEntryInfo(Me)
                With deNew
                    .Name = EnteredAccountName
                    .Description = ""
                    .SchemaType = DirectoryEntryInfo.DeschemaType.other
                    .DomainName = sDomainName
                End With
                If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                    m_FilteredUsersAndGroups.Add(deNew)

                Else
                    Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                                                                         Sub()
                                                                             m_FilteredUsersAndGroups.Add(deNew)

                                                                         End Sub)

                End If

            End If
            ' Cleared whether or not the account was added; the empty-text Return above skips
            ' this.
            FilterText = ""

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")

        Finally
            BusyMessage = ""
            cSPI.MELRADEXExit(aphStackmark)
        End Try
    End Sub

    ''' <summary>
    ''' The selected entry's name is the domain, except that the local computer (compared
    ''' case-insensitively) maps to "", so local accounts resolve without a domain. Accounts appear
    ''' in the order of the four calls below.
    ''' </summary>
    Private Sub AddWellKnownGroups()
        Dim aphStackMark As Integer = cSPI.MELRADEXEnter(ModuleName & ".AddWellKnownGroups", MELRADEXBase.EnterExitTraceLevels.Normal)
        Try

            Dim sDomain As String = m_SelectedDirectoryEntryInfo.Name
            If sDomain Is Nothing OrElse String.Compare(sDomain, SPIStdBaseWLib.MachineName.LocalMachine.ComputerName, True) = 0 Then sDomain = ""

            Call AddWellKnownAccountInfo(ElvaVo.WinAPIs.WELL_KNOWN_SID_TYPE.WinBuiltinAdministratorsSid, sDomain)
            Call AddWellKnownAccountInfo(ElvaVo.WinAPIs.WELL_KNOWN_SID_TYPE.WinAccountDomainAdminsSid, sDomain)
            Call AddWellKnownAccountInfo(ElvaVo.WinAPIs.WELL_KNOWN_SID_TYPE.WinAuthenticatedUserSid, sDomain)
            Call AddWellKnownAccountInfo(ElvaVo.WinAPIs.WELL_KNOWN_SID_TYPE.WinWorldSid, sDomain)

        Catch ex As Exception
            ' A rethrow from AddWellKnownAccountInfo lands here, which skips the remaining
            ' lookups; it is attached and not passed on, so the caller's search continues.
            SPI_AssertErrAttach(ex, "", "")

        Finally
            cSPI.MELRADEXExit(aphStackMark)
        End Try

    End Sub

    ''' <summary>
    ''' An empty SIDString means the lookup found nothing, so nothing is added. With filter text,
    ''' only StartsWith and ExactMatch can match, so NoFilter with text adds no well-known account.
    ''' </summary>
    Private Sub AddWellKnownAccountInfo(WellKnownTypeID As ElvaVo.WinAPIs.WELL_KNOWN_SID_TYPE, DomainName As String)
        Try


            Dim oso As New SyncObjSecurityLib.SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
            Dim sidInfo As ElvaVo.WinAPIs.WellKnownSidInfo = oso.GetAccountBySIDType(WellKnownTypeID, DomainName)
            If Not String.IsNullOrEmpty(sidInfo.SIDString) Then
                Dim bAddAccount As Boolean = False
                If Not String.IsNullOrEmpty(m_FilterText) Then
                    If m_SelectedFilterType = DEFilterTypes.StartsWith Then

                        If (sidInfo.UserName.StartsWith(m_FilterText, StringComparison.OrdinalIgnoreCase)) Then bAddAccount = True
                    ElseIf m_SelectedFilterType = DEFilterTypes.ExactMatch Then
                        If String.Compare(sidInfo.UserName, m_FilterText, True) = 0 Then bAddAccount = True
                    End If
                Else
                    bAddAccount = True
                End If
                If bAddAccount Then
                    ' Compares lower-cased names, so an "Administrators" already returned by the
                    ' search is not added a second time, whatever its domain.
                    Dim d = (From fn In m_FilteredUsersAndGroups
                                   Where fn.Name.ToLower = sidInfo.UserName.ToLower).Count
                    If d = 0 Then

                        Dim deChildInfo As DirectoryEntryInfo
                        deChildInfo = New DirectoryEntryInfo(Me)
                        With deChildInfo
                            .Name = sidInfo.UserName
                            .SID = sidInfo.SIDString
                            .SchemaType = DirectoryEntryInfo.DeschemaType.other
                            .DomainName = DomainName
                        End With
                        If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
                            m_FilteredUsersAndGroups.Add(deChildInfo)
                        Else
                            Application.Current.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal,
                                                                  Sub()
                                                                      m_FilteredUsersAndGroups.Add(deChildInfo)
                                                                  End Sub)

                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are attached and swallowed, except one whose message starts with
            ' "NetGetDcName", which is rethrown to AddWellKnownGroups.
            SPI_AssertErrAttach(ex, "Error from GetAccountBySIDType. ", "")
            If ex.Message.StartsWith("NetGetDcName") Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' Converts the binary objectSid, read from offset 0, to its string form; returns "" when the
    ''' property is missing or the conversion throws.
    ''' </summary>
    Private Function SIDToString(ByRef ade As System.DirectoryServices.DirectoryEntry) As String
        Dim sid As String = ""
        Try
            If ade.Properties.Contains("objectSid") Then
                sid = New System.Security.Principal.SecurityIdentifier(CType(ade.Properties("objectSid").Value, Byte()), 0).Value
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
        Return sid

    End Function

    Private m_DirectoryEntries As New ObservableCollection(Of DirectoryEntryInfo)
    Private m_SelectedDirectoryEntryInfo As DirectoryEntryInfo = Nothing

    Private m_FilterTypes As New ObservableCollection(Of DirectoryEntryFilter)
    ''' <summary>
    ''' AddEntry is the default because it matches the setter's rule for the state with nothing
    ''' selected.
    ''' </summary>
    Private m_SelectedFilterType As DEFilterTypes = DEFilterTypes.AddEntry
    Private m_FilterText As String = ""
    ''' <summary>
    ''' Written only by the probe task in the SelectedDirectoryEntryInfo setter; GetGroupsAndUsers
    ''' reads it to choose LDAP or WinNT.
    ''' </summary>
    Private m_CanUseLDAP As Boolean = False
    Private m_FilteredUsersAndGroups As New ObservableCollection(Of DirectoryEntryInfo)
    Private m_BusyMessage As String = ""

    ''' <summary>
    ''' Called by a DirectoryEntryInfo of this helper when its check mark changes.
    ''' </summary>
    Friend Sub CheckedChanged()
        ' Tells bindings to re-read SelectedUserGroupCount, which has no backing field whose
        ' change would notify them.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedUserGroupCount"))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class


End Namespace
