// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
// The project's files import Telerik.Windows.Data; this reader (used by the grid's columns) is what the namespace holds.
namespace Telerik.Windows.Data
{
    /// <summary>Reads a dotted property path ("Server.Name") of an item.</summary>
    public static class ItemPropertyReader
    {
        public static object GetValue(object item, string path)
        {
            if (string.IsNullOrEmpty(path)) return item;
            object current = item;
            foreach (string part in path.Split('.'))
            {
                if (current == null) return null;
                System.Reflection.PropertyInfo property = current.GetType().GetProperty(part);
                if (property == null) return null;
                current = property.GetValue(current, null);
            }
            return current;
        }
    }
}
