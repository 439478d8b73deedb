// Stand-in for Telerik UI for WPF (a paid library that no registry serves): XAML that maps
// clr-namespace:Telerik.Windows.Controls;assembly=Telerik.Windows.Controls.GridView finds the grid types through these forwards.
using System.Runtime.CompilerServices;
using Telerik.Windows.Controls;

[assembly: TypeForwardedTo(typeof(RadGridView))]
[assembly: TypeForwardedTo(typeof(GridViewColumn))]
[assembly: TypeForwardedTo(typeof(GridViewDataColumn))]
[assembly: TypeForwardedTo(typeof(GridViewCheckBoxColumn))]
[assembly: TypeForwardedTo(typeof(GridViewToggleRowDetailsColumn))]
[assembly: TypeForwardedTo(typeof(GridViewColumnCollection))]
[assembly: TypeForwardedTo(typeof(GridViewTableDefinition))]
[assembly: TypeForwardedTo(typeof(GridViewLength))]
