' Picks the WPF template for each item shown in the desktop tree. Data rows of the two typed
' tables get templates looked up by key from the container's resources. Tree objects get a
' hierarchical template built in code once and shared. That template hands each child to a new
' selector, so rows and tree objects can nest at any depth.
Imports System.Windows
Imports System.Windows.Controls

Namespace SyncDesktop
Public Class DesktopFolderTemplateSelector
    Inherits DataTemplateSelector
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Dim retval As DataTemplate
        ' Rows bound through a DataView arrive wrapped in a DataRowView, so the template is chosen
        ' by the typed class of the underlying row. TryCast gives Nothing if the found resource is
        ' not a DataTemplate.
        If item IsNot Nothing AndAlso TypeOf item Is System.Data.DataRowView Then
            Dim oRowView As System.Data.DataRowView = CType(item, System.Data.DataRowView)
            If TypeOf oRowView.Row Is SyncDBLib.DBTables.RelationRootsRow Then
                retval = TryCast(CType(container, FrameworkElement).FindResource("RelationObjectTemplate"), DataTemplate)
                Return retval
            ElseIf TypeOf oRowView.Row Is SyncDBLib.DBTables.SchedulesRow Then
                retval = TryCast(CType(container, FrameworkElement).FindResource("ScheduleObjectTemplate"), DataTemplate)
                Return retval
            End If
        End If
        ' The desktop tree's own objects: a folder, job, schedule and so on shows its type image and
        ' name, and its FolderObjects below it.
        If TypeOf item Is TreeObjectItem Then
            Return TreeObjectTemplate
        End If
        ' Returning Nothing lets WPF fall back to its default presentation of the item.
        retval = Nothing
        Return retval
    End Function

    ''' <summary>
    ''' Cache shared by every selector instance, built on the first request for a tree object.
    ''' </summary>
    Private Shared m_TreeObjectTemplate As HierarchicalDataTemplate = Nothing

    Private Shared ReadOnly Property TreeObjectTemplate As HierarchicalDataTemplate
        Get
            If m_TreeObjectTemplate Is Nothing Then
                ' Builds a horizontal row with the type image, then a 4-unit right margin, then
                ' the object name.
                Dim Row As New FrameworkElementFactory(GetType(StackPanel))
                Row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
                Dim Image As New FrameworkElementFactory(GetType(ContentPresenter))
                Image.SetBinding(ContentPresenter.ContentProperty, New Data.Binding("PropTypeImage"))
                Image.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 0, 4, 0))
                Row.AppendChild(Image)
                Dim Name As New FrameworkElementFactory(GetType(TextBlock))
                Name.SetBinding(TextBlock.TextProperty, New Data.Binding("ObjectName"))
                Row.AppendChild(Name)
                ' Children come from FolderObjects, and the new selector applies these same rules
                ' to each of them.
                m_TreeObjectTemplate = New HierarchicalDataTemplate(GetType(TreeObjectItem)) With {
                    .ItemsSource = New Data.Binding("FolderObjects"), .ItemTemplateSelector = New DesktopFolderTemplateSelector, .VisualTree = Row}
                ' Sealing makes the template read-only, so the one cached instance can be reused
                ' everywhere.
                m_TreeObjectTemplate.Seal()
            End If
            Return m_TreeObjectTemplate
        End Get
    End Property
End Class
End Namespace
