Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace SyncDesktop
''' <summary>
''' An empty spacer between the controls of a panel, narrow or wide.
''' </summary>
Public Class ToolbarSpace
    Inherits FrameworkElement

    Public Enum Spacing
        Narrow
        Wide
    End Enum

    Public Shared ReadOnly toolbarSpacingProperty As DependencyProperty =
        DependencyProperty.Register("toolbarSpacing", GetType(Spacing), GetType(ToolbarSpace),
                                    New FrameworkPropertyMetadata(Spacing.Narrow, AddressOf OnSpacingChanged))

    Public Sub New()
        SetSize(Spacing.Narrow)
    End Sub

    Public Property toolbarSpacing As Spacing
        Get
            Return CType(GetValue(toolbarSpacingProperty), Spacing)
        End Get
        Set(value As Spacing)
            SetValue(toolbarSpacingProperty, value)
        End Set
    End Property

    Private Shared Sub OnSpacingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ToolbarSpace).SetSize(CType(e.NewValue, Spacing))
    End Sub

    Private Sub SetSize(Value As Spacing)
        Dim Size As Double = If(Value = Spacing.Wide, 10, 4)
        Width = Size
        Height = Size
    End Sub
End Class

''' <summary>
''' A bordered group with a header: a GroupBox whose header sits in HeaderPadding and HeaderMargin.
''' </summary>
Public Class GroupBorder
    Inherits GroupBox

    Public Shared ReadOnly HeaderPaddingProperty As DependencyProperty =
        DependencyProperty.Register("HeaderPadding", GetType(Thickness), GetType(GroupBorder), New FrameworkPropertyMetadata(New Thickness(0)))
    Public Shared ReadOnly HeaderMarginProperty As DependencyProperty =
        DependencyProperty.Register("HeaderMargin", GetType(Thickness), GetType(GroupBorder), New FrameworkPropertyMetadata(New Thickness(0)))

    Public Sub New()
        ' The header is shown in a border that takes this group's HeaderPadding and HeaderMargin.
        Dim HeaderBorder As New FrameworkElementFactory(GetType(Border))
        HeaderBorder.SetBinding(Border.PaddingProperty, New Binding("HeaderPadding") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(GroupBorder), 1)})
        HeaderBorder.SetBinding(Border.MarginProperty, New Binding("HeaderMargin") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(GroupBorder), 1)})
        Dim HeaderText As New FrameworkElementFactory(GetType(ContentPresenter))
        HeaderText.SetBinding(ContentPresenter.ContentProperty, New Binding())
        HeaderBorder.AppendChild(HeaderText)
        HeaderTemplate = New DataTemplate With {.VisualTree = HeaderBorder}
    End Sub

    Public Property HeaderPadding As Thickness
        Get
            Return CType(GetValue(HeaderPaddingProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(HeaderPaddingProperty, value)
        End Set
    End Property

    Public Property HeaderMargin As Thickness
        Get
            Return CType(GetValue(HeaderMarginProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(HeaderMarginProperty, value)
        End Set
    End Property
End Class
End Namespace
