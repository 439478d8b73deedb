// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System.Collections.ObjectModel;

namespace Telerik.Windows.Data
{
    /// <summary>
    /// An observable list of items (011 SyncLog's level-of-detail lists); it raises the collection's change events.
    /// </summary>
    public class ObservableItemCollection<T> : ObservableCollection<T>
    {
    }
}
