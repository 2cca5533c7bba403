using System.Collections.ObjectModel;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// This is created for Symbol Gallery Fix
    /// </summary>
    public class SymbolInstanceItemCollection : ObservableCollection<SymbolInstanceBrowserItemContext>
    {
    }
}
