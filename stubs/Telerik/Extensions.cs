// Stand-in for Telerik UI for WPF (a paid library that no registry serves): only what the project's XAML and code use.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    /// <summary>Finds an element's nearest ancestor of a type (visual tree first, then logical tree).</summary>
    public static class ParentOfTypeExtensions
    {
        public static T ParentOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            DependencyObject current = element == null ? null : GetParent(element);
            while (current != null)
            {
                T found = current as T;
                if (found != null) return found;
                current = GetParent(current);
            }
            return null;
        }

        internal static DependencyObject GetParent(DependencyObject element)
        {
            DependencyObject parent = null;
            if (element is Visual || element is System.Windows.Media.Media3D.Visual3D)
                parent = VisualTreeHelper.GetParent(element);
            if (parent == null)
            {
                FrameworkElement fe = element as FrameworkElement;
                if (fe != null) parent = fe.Parent ?? fe.TemplatedParent;
                else
                {
                    FrameworkContentElement fce = element as FrameworkContentElement;
                    if (fce != null) parent = fce.Parent;
                }
            }
            return parent;
        }
    }

    /// <summary>Finds all descendants of a type in the visual tree.</summary>
    public static class ChildrenOfTypeExtensions
    {
        public static IEnumerable<T> ChildrenOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            List<T> result = new List<T>();
            Collect(element, result);
            return result;
        }

        private static void Collect<T>(DependencyObject element, List<T> result) where T : DependencyObject
        {
            if (!(element is Visual || element is System.Windows.Media.Media3D.Visual3D)) return;
            int count = VisualTreeHelper.GetChildrenCount(element);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(element, i);
                T typed = child as T;
                if (typed != null) result.Add(typed);
                Collect(child, result);
            }
        }

        public static T FindChildByType<T>(this DependencyObject element) where T : DependencyObject
        {
            foreach (T child in ChildrenOfType<T>(element)) return child;
            return null;
        }
    }
}
