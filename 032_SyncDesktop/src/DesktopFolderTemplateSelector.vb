Imports System.Windows
Imports System.Windows.Controls

Namespace SyncDesktop
Public Class DesktopFolderTemplateSelector
    Inherits DataTemplateSelector
    ''' <summary>
    ''' Only relation and schedule rows get a template. Anything else returns Nothing, so WPF uses
    ''' its default template.
    ''' </summary>
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Dim retval As DataTemplate
        If item IsNot Nothing AndAlso TypeOf item Is System.Data.DataRowView Then
            Dim oRowView As System.Data.DataRowView = CType(item, System.Data.DataRowView)
            If TypeOf oRowView.Row Is SyncDBLib.DBTables.RelationRootsRow Then
                ' FindResource throws if the key cannot be found from the container upward.
                retval = TryCast(CType(container, FrameworkElement).FindResource("RelationObjectTemplate"), DataTemplate)
                Return retval
            ElseIf TypeOf oRowView.Row Is SyncDBLib.DBTables.SchedulesRow Then
                retval = TryCast(CType(container, FrameworkElement).FindResource("ScheduleObjectTemplate"), DataTemplate)
                Return retval
            End If
        End If
        retval = Nothing
        Return retval
    End Function
End Class
End Namespace
