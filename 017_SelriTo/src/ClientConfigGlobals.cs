using System.Collections.ObjectModel;

namespace SelriTo
{
    /// <summary>
    /// A collection of global variables that don't really fit anywhere else.
    /// </summary>
    internal static class ClientConfigGlobals
    {
        /// <summary>
        /// Process-wide state shared by the client configuration classes; the MELRADEXClientConfig
        /// constructor sets every field except g_frmServerEdit.
        /// </summary>
        private const string ModuleName = "ClientConfigGlobals";

        internal static GalbeTec.WPFTheme g_WPFThemes;
        internal static SPIComServiceSetLib.ComServiceSet ServiceSet;
        internal static MELRADEXClientConfig g_ClientConfig;
        internal static ServerEdit g_frmServerEdit;
        internal static ObservableCollection<SchedulerServiceItem> g_Servers;
    }
}
