' Holds one security entry, with a group name, SID, permission bits and flags, keyed by desktop
' folder, schedule, relation and security ids. Clone makes a shallow copy without its two links to
' other SecurityDefn entries. ToString formats the fields on indented lines and shows Permissions
' as names from PermissionGrantedFlags.
Imports System.Text
Imports ElvaVo.MELRADEXEnums

Partial Public Class SecurityDefn
    ' Properties
    Public Property DesktopFolderId As Integer
    Public Property ScheduleId As Integer
    Public Property RelationId As Integer
    Public Property SecurityId As Integer
    Public Property GroupName As String
    Public Property SID As String
    Public Property Permissions As Integer
    Public Property Flags As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String

    ' Relationships
    Public Overridable Property SecurityDefns1 As SecurityDefn
    Public Overridable Property SecurityDefn1 As SecurityDefn
    Public Overridable Property DesktopFolder As DesktopFolder

    Public Function Clone() As SecurityDefn
        ' DesktopFolder is not cleared, so the copy still refers to the same DesktopFolder object
        ' as the original.
        Dim that As SecurityDefn = MyBase.MemberwiseClone
        that.SecurityDefn1 = Nothing
        that.SecurityDefns1 = Nothing
        Return that
    End Function

    Public Overrides Function ToString() As String
        Dim s As New StringBuilder(2048)
        s.AppendFormat("SecurityDefn DesktopFolderId={0:n0}", DesktopFolderId)
        s.AppendFormat(", ScheduleId={0:n0}", ScheduleId)
        s.AppendFormat(", RelationId={0:n0}", RelationId)
        s.AppendFormat(", SecurityId={0:n0}", SecurityId)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("GroupName={0}", GroupName)
        s.AppendFormat(", SID={0}", SID)
        ' Permissions is cast to PermissionGrantedFlags for display, while Flags below prints as a
        ' plain integer.
        s.AppendFormat(", Permissions={0}", CType(Permissions, PermissionGrantedFlags))
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("Flags={0}", Flags)
        s.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        s.AppendFormat(", AlterUser={0}", AlterUser)
        Return s.ToString
    End Function

End Class
