' Defines two data types: ContextMenuItem describes one context-menu entry with its text, an icon
' looked up by resource key, a routed command and child entries kept under string keys.
' TreeViewTag holds the page types, ids, name and tab of one item. Its Key property writes all of
' these as one comma-separated string, and the Key setter parses that string back field by field
' in the same order, so the two must change together. Tags sort by comparing Key strings, which is
' why some layouts zero-pad their numbers.
Imports System.ComponentModel
Imports GalbeTec.WPFScreen
Imports System.Windows.Input
Imports System.Windows
Imports ElvaVo

Namespace SyncDesktop

    Public Class ContextMenuItem
        Dim m_Visibility As Visibility = Windows.Visibility.Visible
        ''' <summary>
        ''' Created with the item, so SubItems is never Nothing and callers can add children
        ''' straight into it.
        ''' </summary>
        Dim m_SubItems As Dictionary(Of String, ContextMenuItem) = New Dictionary(Of String, ContextMenuItem)

        Public Sub New(ByVal Key As String, ByVal Text As String, ByVal ImageResourceName As String, ByVal IsSeparator As Boolean, ByVal Visiblity As Windows.Visibility, ByVal Command As Windows.Input.RoutedUICommand)
            Me.Key = Key
            Me.Text = Text
            Me.ImageResourceName = ImageResourceName
            Me.IsSeparator = IsSeparator
            Visibility = Visiblity
            IsEnabled = True
            Me.Command = Command
        End Sub

        Public Property Key As String
        Public Property Text As String
        Public Property ImageResourceName As String

        Public Property IsSeparator As Boolean

        Public Property Visibility As Visibility
            Get
                Return m_Visibility
            End Get
            Set(value As Visibility)
                m_Visibility = value
                ' Collapsing an item also disables it, but setting it back to Visible does not
                ' re-enable it, so IsEnabled must be set again explicitly.
                If m_Visibility = Windows.Visibility.Collapsed Then
                    IsEnabled = False
                End If
            End Set
        End Property
        Public Property IsEnabled As Boolean


        Public ReadOnly Property Icon As Object
            Get

                ' Looked up in the application resources on every read rather than cached; a key
                ' with no matching resource yields Nothing.
                Return Application.Current.Resources(ImageResourceName)
            End Get
        End Property


        Public Property Command As RoutedUICommand

        Public ReadOnly Property SubItems As Dictionary(Of String, ContextMenuItem)
            Get
                Return m_SubItems
            End Get
        End Property

        Public ReadOnly Property GetSubItems As IList(Of ContextMenuItem)
            Get
                ' Each read builds a new list of the children in the dictionary's enumeration
                ' order; adding to or removing from that list does not change SubItems.
                Return m_SubItems.Values.ToList()
            End Get
        End Property
    End Class
    Public Class TreeViewTag
        Implements ICloneable, IComparable
#Region "Members"

        Public Property PropPageType As MELRADEXEnums.PropertyPageTypes
        Public Property SysPropPageType As MELRADEXEnums.PropertyPageTypes
        Public Property DesktopFolderId As Integer
        Public Property JobId As Integer
        Public Property ScheduleId As Integer
        Public Property StepNumber As Integer
        Public Property RuleNumber As Integer
        Public Property Permissions As MELRADEXEnums.PermissionGrantedFlags
        Public Property Name As String
        Public Property PropTab As String
        Public Property PropFlags As ZendaTec.ObjectChange.ObjChangeFlags
        Public Property VerifyBusy As Boolean ' used in token to get to a verified busy dialog message
        Public Property VerifyBusySubnodes As Boolean

#End Region

        Public Function Clone() As Object Implements System.ICloneable.Clone

            Try
                ' MemberwiseClone gives a shallow copy that carries every property, including both
                ' VerifyBusy flags, and shares string instances; on failure the error is reported
                ' and Nothing is returned.
                Return MemberwiseClone()
            Catch ex As Exception
                Clone = Nothing
                Call g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try

        End Function

        ''' <summary>
        ''' Copies the identifying fields into an existing instance instead of creating one, and
        ''' unlike Clone leaves the target's VerifyBusy and VerifyBusySubnodes unchanged. A Nothing
        ''' target raises an exception that is reported, not rethrown.
        ''' </summary>
        Public Sub Copy(ByRef NewClass As TreeViewTag)

            Try

                With NewClass
                    .DesktopFolderId = DesktopFolderId
                    .Name = Name
                    .Permissions = Permissions
                    .PropFlags = PropFlags
                    .PropPageType = PropPageType
                    .PropTab = PropTab
                    .JobId = JobId
                    .RuleNumber = RuleNumber
                    .ScheduleId = ScheduleId
                    .StepNumber = StepNumber
                    .SysPropPageType = SysPropPageType
                End With

            Catch ex As Exception
                Call g_WPFThemes.DebugNotify(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Writes nine comma-separated fields: two-digit PropPageType and SysPropPageType, then
        ''' step, rule and a quoted name in an order that depends on the page type, then the folder,
        ''' schedule and job ids and the quoted PropTab.
        ''' </summary>
        Public Property Key As String
            Get
                If (PropPageType = MELRADEXEnums.PropertyPageTypes.Rule) Then
                    ' Rule pages put five-digit step and rule numbers before a generated name, so
                    ' keys sort numerically by step and then rule. For example, StepNumber 2,
                    ' RuleNumber 7, folder 10, schedule 0, job 0 and PropTab General give
                    ' 00002,00007,"Rule #7",10,0,0,"General" after the two type fields. Without
                    ' the padding, "10" would sort before "2".
                    Return String.Format("{0:00},{1:00},{2:00000},{3:00000},""{4}"",{5},{6},{7},""{8}""", CInt(PropPageType), CInt(SysPropPageType), StepNumber, RuleNumber,
                                         "Rule #" & RuleNumber, DesktopFolderId, ScheduleId, JobId, PropTab)
                ElseIf (SysPropPageType = MELRADEXEnums.PropertyPageTypes.RuleConnection AndAlso (PropPageType = MELRADEXEnums.PropertyPageTypes.Directory OrElse PropPageType = MELRADEXEnums.PropertyPageTypes.DirectoryPermissions)) Then
                    ' Directory and directory-permission pages under a rule connection use the
                    ' same padded layout but keep the real Name, with each double quote doubled so
                    ' the value stays inside its quoted field.
                    Return String.Format("{0:00},{1:00},{2:00000},{3:00000},""{4}"",{5},{6},{7},""{8}""", CInt(PropPageType), CInt(SysPropPageType), StepNumber, RuleNumber,
                                         Replace(Name, Chr(34), Chr(34) & Chr(34)), DesktopFolderId, ScheduleId, JobId, PropTab)
                Else

                    ' All other pages put the escaped Name third, so these keys sort by name
                    ' first; step and rule are not padded in this layout.
                    Return String.Format("{0:00},{1:00},""{2}"",{3},{4},{5},{6},{7},""{8}""", CInt(PropPageType), CInt(SysPropPageType), Replace(Name, Chr(34), Chr(34) & Chr(34)),
                                         StepNumber, RuleNumber, DesktopFolderId, ScheduleId, JobId, PropTab)
                End If
            End Get
            Set(value As String)
                Dim strTemp As String
                Dim strTemp2 As String
                strTemp = value
                'get the property page type
                strTemp2 = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                If Not IsNumeric(strTemp2) Then
                    ' A non-numeric value in any numeric field throws ArgumentException, while
                    ' properties already assigned from earlier fields keep their new values.
                    Throw New ArgumentException(SPI_Msg(SPIMSG.Msg2935))
                Else
                    PropPageType = CType(CInt(strTemp2), MELRADEXEnums.PropertyPageTypes)
                End If

                'get the system property page type
                strTemp2 = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                If Not IsNumeric(strTemp2) Then
                    Throw New ArgumentException(SPI_Msg(SPIMSG.Msg2935))
                Else
                    SysPropPageType = CType(CInt(strTemp2), MELRADEXEnums.PropertyPageTypes)
                End If

                ' This test is the exact negation of the one further down, so Name is read only
                ' once: here as the third field in the general layout, or after RuleNumber in the
                ' rule and rule-connection directory layouts.
                If (PropPageType <> MELRADEXEnums.PropertyPageTypes.Rule AndAlso
                    (SysPropPageType <> MELRADEXEnums.PropertyPageTypes.RuleConnection OrElse (PropPageType <> MELRADEXEnums.PropertyPageTypes.Directory AndAlso Not PropPageType = MELRADEXEnums.PropertyPageTypes.DirectoryPermissions))) Then
                    Name = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                End If

                strTemp2 = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                If Not IsNumeric(strTemp2) Then
                    Throw New ArgumentException(SPI_Msg(SPIMSG.Msg2935))
                Else
                    StepNumber = CInt(strTemp2)
                End If

                strTemp2 = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                If Not IsNumeric(strTemp2) Then
                    Throw New ArgumentException(SPI_Msg(SPIMSG.Msg2935))
                Else
                    RuleNumber = CInt(strTemp2)
                End If

                If (PropPageType = MELRADEXEnums.PropertyPageTypes.Rule OrElse (SysPropPageType = MELRADEXEnums.PropertyPageTypes.RuleConnection AndAlso (PropPageType = MELRADEXEnums.PropertyPageTypes.Directory OrElse PropPageType = MELRADEXEnums.PropertyPageTypes.DirectoryPermissions))) Then
                    ' For rule pages this stores the generated rule label from the key as Name.
                    Name = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                End If

                strTemp2 = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                If Not IsNumeric(strTemp2) Then
                    Throw New ArgumentException(SPI_Msg(SPIMSG.Msg2935))
                Else
                    DesktopFolderId = CInt(strTemp2)
                End If

                strTemp2 = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                If Not IsNumeric(strTemp2) Then
                    Throw New ArgumentException(SPI_Msg(SPIMSG.Msg2935))
                Else
                    ScheduleId = CInt(strTemp2)
                End If

                strTemp2 = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
                If Not IsNumeric(strTemp2) Then
                    Throw New ArgumentException(SPI_Msg(SPIMSG.Msg2935))
                Else
                    JobId = CInt(strTemp2)
                End If

                ' PropTab is the last field and is taken without a numeric check.
                PropTab = Trim(cSPI.MELRADEX_ParseDelimitedString(strTemp, ","))
            End Set
        End Property

        Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
            ' Orders tags by their Key strings using String.CompareTo, which is culture-sensitive.
            ' The cast throws if obj is not a TreeViewTag, and a Nothing argument fails on the Key
            ' access.
            CompareTo = Key.CompareTo(CType(obj, TreeViewTag).Key)
        End Function

        Public Overrides Function ToString() As String
            ' Formatted with g_enUS as the format provider; JobId is printed under the RelationId
            ' label.
            Return String.Format(g_enUS, "TreeViewTag Name={0}, PropTab={1}, PropPageType={2}, SysPropPageType={3}, DesktopFolderId={4}, ScheduleId={5}, StepNumber={6}, RelationId={7}, RuleNumber={8}",
                                 Name, PropTab, PropPageType.ToString, SysPropPageType.ToString, DesktopFolderId, ScheduleId, StepNumber, JobId, RuleNumber)
        End Function
    End Class
End Namespace
