// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
// The two Telerik XAML namespaces map onto the CLR namespaces of this stand-in that hold types. (The markup compiler
// writes a using/Imports line for every mapped namespace into the generated code, and C# rejects a namespace with no
// types, so namespaces the code imports but that hold nothing here, such as .Navigation or .RibbonView, stay unmapped.)
using System.Windows.Markup;

[assembly: XmlnsPrefix("http://schemas.telerik.com/2008/xaml/presentation", "telerik")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Data")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.GridView")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.Data")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.Data.PropertyGrid")]
[assembly: XmlnsPrefix("http://schemas.telerik.com/wpf", "telerik")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/wpf", "Telerik.Windows")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/wpf", "Telerik.Windows.Data")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/wpf", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/wpf", "Telerik.Windows.Controls.GridView")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/wpf", "Telerik.Windows.Controls.Data")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/wpf", "Telerik.Windows.Controls.Data.PropertyGrid")]
[assembly: XmlnsDefinition("http://schemas.microsoft.com/winfx/2006/xaml/presentation", "Telerik.Windows.Controls.VisualStates")]
