/*
 * Holds the application's theme state for WPF and Telerik controls, and routes status text,
 * alerts, confirmations and prompts through themed dialogs. The constructor fills the static theme
 * list and calls InitializeResourceDictionary. That method takes the theme name from its argument
 * or the per-user registry Options key, loads brushes from a XAML resource dictionary (with fixed
 * fallback colours), lets SetApplicationTheme adjust them for the theme, and merges the dictionary
 * into the Application's resources. The theme name and brushes are static and shared across
 * instances, while the resource dictionary, the status-bar stack and the last dialog answer belong
 * to each instance. The Set...ToTheme methods read the current theme and brushes to style single
 * controls, SaveThemeChange stores a new name and reapplies it, and the Display... methods resolve
 * an owner with FindOwnerWindow, move onto the application dispatcher when needed and fall back to
 * plain message boxes on failure.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using System.Windows;
using System.Security.Permissions;
using System.Reflection;
using Telerik.Windows.Controls;
using Microsoft.Win32;
using LandaRia;
using SPIStdBaseWLib;
using Convert = System.Convert;

namespace GalbeTec
{
    // The WPFTheme class which is a default, and alternative theme, implementation.
    public class WPFTheme
    {
        /// <summary>
        /// Used only as the prefix of the constructor's trace name; the other methods pass literal
        /// "WPFTheme.&lt;method&gt;" strings to MELRADEXEnter.
        /// </summary>
        private const string ModuleName = "WPFTheme";

        /// <summary>
        /// UpdateStatusBar switches on these values. MELRADEXStatusBarInit has no case in that
        /// switch, so a call with it runs only the common steps: lazy allocation of the stack,
        /// registration of a status control and the display refresh. It then returns the current
        /// top index.
        /// </summary>
        public enum StatusBarActions
        {
            MELRADEXStatusBarAdd = 0,    //Add a new item. StatusItems(NumStatusItems) = StatusMsg and increment NumStatusItems.  Also save cursor in StatusMouse if it is supplied
            MELRADEXStatusBarRemove = 1, //Remove specified item. Restore cursor if StatusMouse(Index)<>Nothing. If Index=0, we search for a msg in StatusMsg
            MELRADEXStatusBarInit = 2,   //Initialize class globals
            MELRADEXStatusBarReplace = 3, //Replace specified item with NewStatusMsg, then force a removal of any items beyond Index.
        }

        // Get name of default theme
        private static string DefaultTheme
        {
            // Computed once and cached in _DefaultTheme: "Office_Blue", or "Windows8" when the
            // shared MELRADEX object is initialized and reports Windows 8. If this is first read
            // before that object is initialized, "Office_Blue" is cached and kept for the rest of
            // the process, even after initialization.
            get
            {
                if ((_DefaultTheme??string.Empty).Length == 0)
                {
                    _DefaultTheme = "Office_Blue";
                    if (MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.IsWin8())
                    {
                        _DefaultTheme = "Windows8";
                    }
                }
                return _DefaultTheme;
            }
        }
        /// <summary>
        /// Backing cache for DefaultTheme; it is static, so one value serves every instance.
        /// </summary>
        private static string _DefaultTheme;

        // Declare globals
        private static Brush m_MELRADEXBackgroundBrush;
        /// <summary>
        /// The MELRADEX* brushes are what the public properties and the Set...ToTheme methods hand
        /// out. The HighContrast* brushes are held only so SetApplicationTheme can swap them in for
        /// expression_dark. All are static and stay null until InitializeResourceDictionary runs
        /// with a non-null Application.
        /// </summary>
        private static Brush m_HighContrastBackgroundBrush = null;
        /// <summary>
        /// Null unless expression_dark is applied or a caller passes a foreground to
        /// SetControlToTheme. SetControlToTheme, SetPanelToTheme and SetNonRadControlToTheme treat
        /// null as "leave the control's own foreground alone".
        /// </summary>
        private static Brush m_MELRADEXForegroundBrush;
        private static Brush m_MELRADEXHorizontalDottedLineBrush;
        private static Brush m_HighContrastHorizontalDottedLineBrush;
        private static Brush m_MELRADEXVerticalSplitterBrush;
        private static Brush m_HighContrastVerticalSplitterBrush;
        private static Brush m_MELRADEXHorizontalSplitterBrush;
        private static Brush m_HighContrastHorizontalSplitterBrush;
        private static Brush m_MELRADEXBorderBrush;
        private static Brush m_HighContrastBorderBrush;
        private static Brush m_MELRADEXWarningBrush;
        private static Brush m_MELRADEXExceptionBrush;

        /// <summary>
        /// Status-bar stack. Slot 0 holds the base message, and slots 1..NumStatusItems hold the
        /// pushed messages. Each pushed slot also records the override cursor that was active
        /// before it was pushed and the parent's IsEnabled at that time. The three arrays are kept
        /// index-aligned and belong to each instance.
        /// </summary>
        private string[] UpdateStatusBar_StatusItems;
        private System.Windows.Input.Cursor[] UpdateStatusBar_StatusMouse;
        private bool[] UpdateStatusBar_StatusEnabled;
        /// <summary>
        /// Index of the top item rather than a count of slots; 0 means only the base message is
        /// showing.
        /// </summary>
        private int UpdateStatusBar_NumStatusItems;
        /// <summary>
        /// Set by the first call that passes a StatusMsgControl and replaced by any later call that
        /// passes one; the parent window is replaced along with it.
        /// </summary>
        private TextBlock UpdateStatusBar_m_StatusMsgControl;
        private ContentControl UpdateStatusBar_m_ParentWindow;

        /// <summary>
        /// Per-instance dictionary loaded from MELRADEXDynamicResources.xaml, extended with the
        /// resolved theme brushes and merged into the Application's resources. SetControlToTheme
        /// rewrites entries in it so that DynamicResource lookups pick up new brushes.
        /// </summary>
        private ResourceDictionary m_DynRsrcDictionary = new ResourceDictionary();

        private static string _ThemeName;
        /// <summary>
        /// Keys are lower-case theme names compared ordinally without case, so "Office_Blue" and
        /// "office_blue" are the same key. The empty key stands for the default theme, and the
        /// values are display names.
        /// </summary>
        private static SortedDictionary<string, string> m_Themes = new SortedDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Filled only by OnPromptClosed and read by both DisplayConfirmInternal and
        /// DisplayPromptInternal; neither method resets it before showing a dialog.
        /// </summary>
        private bool? m_DialogResult;
        private string m_DialogReply;

        // Initialization code
        public WPFTheme(MELRADEXBase clsMELRADEX, Application app, string ThemeName = "")
        {
            // The process-wide MELRADEX object is set first, because every member of this class,
            // including the trace call just below, reaches it through
            // MELRADEXBaseSource.cMELRADEX.
            MELRADEXBaseSource.cMELRADEX = clsMELRADEX;
            int LogIndent = 0;
            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name);
                MELRADEXBaseSource.cMELRADEX.TraceDLLVersion();
                // This palette change applies to all Windows8-themed Telerik controls and is made
                // whichever theme is chosen.
                Telerik.Windows.Controls.Windows8Palette.Palette.StrongColor = Colors.Black;
                // m_Themes is static, so it is cleared first; otherwise Add would throw on
                // duplicate keys when a second instance is constructed.
                m_Themes.Clear();
                m_Themes.Add("", MELRADEXBaseSource.MELRADEX_Msg(4840));  // Default
                m_Themes.Add("expression_dark", MELRADEXBaseSource.MELRADEX_Msg(4842));
                m_Themes.Add("office_black", MELRADEXBaseSource.MELRADEX_Msg(4844));
                m_Themes.Add("office_blue", MELRADEXBaseSource.MELRADEX_Msg(4846));
                m_Themes.Add("office_silver", MELRADEXBaseSource.MELRADEX_Msg(4848));
                m_Themes.Add("summer", MELRADEXBaseSource.MELRADEX_Msg(5685));
                m_Themes.Add("transparent", MELRADEXBaseSource.MELRADEX_Msg(5686));
                // The last four display names are fixed strings rather than message-table text.
                m_Themes.Add("vista", "Vista");
                m_Themes.Add("windows7", "Windows 7");
                m_Themes.Add("windows8", "Windows 8");
                m_Themes.Add("windows8touch", "Windows 8 Touch");
                // Runs after m_Themes is filled; it sets the theme name and, given an Application,
                // applies the theme through SetApplicationTheme.
                InitializeResourceDictionary(app, ThemeName);
            }
            catch (Exception ex)
            {
                // Failures are attached to the MELRADEX error state and rethrown, so the caller
                // sees construction fail; the finally block still balances the trace indent.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        [SecurityPermissionAttribute(SecurityAction.Demand, Flags = SecurityPermissionFlag.UnmanagedCode)]
        public static void DoEvents()
        {
            // Pushes a nested message loop and queues ExitFrame at Background priority. Background
            // ranks below input, loaded and render work, so the frame keeps pumping until the
            // higher-priority work already queued has run. ExitFrame then stops it and PushFrame
            // returns. The method needs a thread with a running dispatcher.
            DispatcherFrame frame = new DispatcherFrame();
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
                new DispatcherOperationCallback(ExitFrame), frame);
            Dispatcher.PushFrame(frame);
        }
        /// <summary>
        /// Setting Continue to false makes the PushFrame call in DoEvents return once this callback
        /// finishes.
        /// </summary>
        private static object ExitFrame(object f)
        {
            ((DispatcherFrame)f).Continue = false;
            return null;
        }

        #region Properties
        //******* Properties *******
        public static SortedDictionary<string, string> Themes
        {
            get
            {
                // Returns the static instance itself, not a copy, so any change a caller makes
                // also changes what SaveThemeChange accepts.
                return m_Themes;
            }
        }

        public static bool IsDefaultTheme
        {
            get
            {
                // The comparison ignores case, so a stored "office_blue" counts as the default
                // "Office_Blue". An empty stored name also counts, because ThemeName substitutes
                // the default for it.
                return ThemeName.Equals(DefaultTheme, StringComparison.InvariantCultureIgnoreCase);
            }
        }

        public static string ThemeName
        {
            get
            {
                // An empty or null stored name resolves to DefaultTheme, and that value is written
                // back into _ThemeName. Later reads return it directly until
                // InitializeResourceDictionary or SaveThemeChange changes it.
                if ((_ThemeName??string.Empty).Length == 0)
                {
                    _ThemeName = DefaultTheme;
                }
                return _ThemeName;
            }
        }

        public static Brush MELRADEXBackgroundBrush
        {
            get
            {
                // Null until InitializeResourceDictionary has run with an Application. After that
                // it holds the theme-adjusted brush, or whatever SetControlToTheme last stored.
                return m_MELRADEXBackgroundBrush;
            }
        }

        public static Brush MELRADEXForegroundBrush
        {
            get
            {
                return m_MELRADEXForegroundBrush;
            }
        }

        public static Brush MELRADEXWarningBrush
        {
            get
            {
                return m_MELRADEXWarningBrush;
            }
        }

        public static Brush MELRADEXExceptionBrush
        {
            get
            {
                return m_MELRADEXExceptionBrush;
            }
        }

        public static Brush MELRADEXHorizontalDottedLineBrush
        {
            get
            {
                return m_MELRADEXHorizontalDottedLineBrush;
            }
        }

        public static Brush MELRADEXSplitterBrush
        {
            get
            {
                // Exposes the vertical splitter brush; the horizontal one has its own property
                // below.
                return m_MELRADEXVerticalSplitterBrush;
            }
        }

        public static Brush MELRADEXHorizontalSplitterBrush
        {
            get
            {
                return m_MELRADEXHorizontalSplitterBrush;
            }
        }

        public static Brush MELRADEXBorderBrush
        {
            get
            {
                return m_MELRADEXBorderBrush;
            }
        }
        #endregion

        // Initialize dynamic resources for this session
        private void InitializeResourceDictionary(Application app, string ThemeName = "")
        {
            // The order of steps matters: the theme name first, then the resource files and base
            // brushes, then the high-contrast override and SetApplicationTheme. Only after that
            // are the resulting brushes published into the dictionary that is merged into the
            // Application. Errors anywhere are logged and swallowed, so construction goes on with
            // whatever state was reached.
            int LogIndent=0;

            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.InitializeResourceDictionary");
                // Get default theme name from registry if we were not provided a theme name
                if ((ThemeName ?? string.Empty).Length > 0)
                {
                    _ThemeName = ThemeName;
                }
                else
                {
                    // When the Options key exists, its Theme value replaces _ThemeName. GetValue
                    // with a default of "" yields "" when the value is missing, and ThemeName
                    // turns that into the default. When the key itself is absent, _ThemeName keeps
                    // its previous value.
                    RegistryKey rk = Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options");
                    if (rk != null)
                    {
                        _ThemeName = rk.GetValue("Theme", "") == null ? null : Convert.ToString(rk.GetValue("Theme", ""));
                        rk.Close();
                        rk = null;
                    }
                }

                // If no Application object, we need to defer until later to set resource Dictionaries, then just set brushes
                if (app == null)
                {
                    // Without an Application, the theme name is recorded but no brushes are
                    // loaded, SetApplicationTheme is not called and nothing is merged. The brush
                    // properties therefore keep their previous values, which are null on a first
                    // run.
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring setting brushes since we cannot access resource dictionaries because App=Nothing. ");
                    return;
                }

                // Define resource dictionaries
                m_DynRsrcDictionary.Source = new Uri(@"pack://application:,,,/GalbeTec;component/MELRADEXDynamicResources.xaml", UriKind.RelativeOrAbsolute);

                // Copy static stuff over into the application and build dynamic static list for this theme
                if (app.Resources.MergedDictionaries.Count == 0)    // Prevents an infinite loop situation where each time we enter we have two static dictionaries and vanish with resource not found
                {
                    // Only an application with no merged dictionaries yet gets the static
                    // dictionary. A later instance finds at least one merged dictionary and skips
                    // this step, so copies do not pile up.
                    ResourceDictionary rdStatic = new ResourceDictionary();
                    rdStatic.Source = new Uri(@"pack://application:,,,/GalbeTec;component/MELRADEXStaticResources.xaml");
                    app.Resources.MergedDictionaries.Add(rdStatic);
                }
                // Extract dynamic resource objects from desired theme
                try
                {
                    // Several base brushes come from keys with other names than the ones they are
                    // later published under, such as the blue background, the dark dotted line and
                    // the default border.
                    m_MELRADEXBackgroundBrush = (Brush)m_DynRsrcDictionary["MELRADEXBlueBackgroundBrush"];
                    m_HighContrastBackgroundBrush = (Brush)m_DynRsrcDictionary["MELRADEXHighContrastBackground"];
                    m_MELRADEXHorizontalDottedLineBrush = (Brush)m_DynRsrcDictionary["MELRADEXHorizontalDottedLineDarkBrush"];
                    m_HighContrastHorizontalDottedLineBrush = (Brush)m_DynRsrcDictionary["MELRADEXHorizontalDottedLineLightBrush"];
                    m_MELRADEXVerticalSplitterBrush = (Brush)m_DynRsrcDictionary["MELRADEXVerticalSplitterDarkBrush"];
                    m_HighContrastVerticalSplitterBrush = (Brush)m_DynRsrcDictionary["MELRADEXVerticalSplitterLightBrush"];
                    m_MELRADEXHorizontalSplitterBrush = (Brush)m_DynRsrcDictionary["MELRADEXHorizontalSplitterDarkBrush"];
                    m_HighContrastHorizontalSplitterBrush = (Brush)m_DynRsrcDictionary["MELRADEXHorizontalSplitterLightBrush"];
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderDfltBrush"];
                    m_HighContrastBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderDarkBrush"];
                    m_MELRADEXWarningBrush = (Brush)m_DynRsrcDictionary["MELRADEXWarningBrush"];
                    m_MELRADEXExceptionBrush = (Brush)m_DynRsrcDictionary["MELRADEXExceptionBrush"];
                }
                catch (Exception ex)
                {
                    // If any lookup or cast throws, every brush falls back to a fixed solid
                    // colour. The normal set gets a grey-blue background and black lines, and the
                    // high-contrast set gets a near-black background and white lines.
                    MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                    m_MELRADEXBackgroundBrush = new SolidColorBrush(Color.FromArgb(255, 214, 223, 227));
                    m_HighContrastBackgroundBrush = new SolidColorBrush(Color.FromArgb(255, 30, 30, 30));
                    m_MELRADEXHorizontalDottedLineBrush = new SolidColorBrush(Colors.Black);
                    m_HighContrastHorizontalDottedLineBrush = new SolidColorBrush(Colors.White);
                    m_MELRADEXVerticalSplitterBrush = new SolidColorBrush(Colors.Black);
                    m_HighContrastVerticalSplitterBrush = new SolidColorBrush(Colors.White);
                    m_MELRADEXHorizontalSplitterBrush = new SolidColorBrush(Colors.Black);
                    m_HighContrastHorizontalSplitterBrush = new SolidColorBrush(Colors.White);
                    m_MELRADEXBorderBrush = new SolidColorBrush(Colors.Black);
                    m_HighContrastBorderBrush = new SolidColorBrush(Colors.White);
                    m_MELRADEXWarningBrush = new SolidColorBrush(Colors.LightPink);
                    m_MELRADEXExceptionBrush = new SolidColorBrush(Color.FromRgb(254, 245, 147));
                }
                // The foreground starts null for every theme; only the expression_dark case in
                // SetApplicationTheme, or a caller of SetControlToTheme, gives it a value.
                m_MELRADEXForegroundBrush = null;

                // Adjust for Windows High Contrast Mode
                if (SystemParameters.HighContrast)
                {
                    // Windows high-contrast mode overrides both the argument and the registry
                    // value, but only in memory; the registry is not written.
                    _ThemeName = "Expression_Dark";
                }

                // Runs before the Add calls below so that the published resources carry the
                // theme-specific brushes, for example the Office border brush for office_blue or
                // the high-contrast set for expression_dark.
                SetApplicationTheme();
                // Publishes the resolved brushes under generic key names for DynamicResource
                // references, whichever theme supplied them.
                m_DynRsrcDictionary.Add("MELRADEXBackgroundBrush", m_MELRADEXBackgroundBrush);
                // Clone gives a modifiable copy even when the source brush is frozen, and it keeps
                // the Opacity change off the shared background brush.
                Brush newBrush = m_MELRADEXBackgroundBrush.Clone();
                newBrush.Opacity = 56;
                m_DynRsrcDictionary.Add("MELRADEXBusyBackgroundBrush", newBrush);
                m_DynRsrcDictionary.Add("MELRADEXForegroundBrush", m_MELRADEXForegroundBrush);
                m_DynRsrcDictionary.Add("MELRADEXHorizontalDottedLineBrush", m_MELRADEXHorizontalDottedLineBrush);
                m_DynRsrcDictionary.Add("MELRADEXVerticalSplitterBrush", m_MELRADEXVerticalSplitterBrush);
                m_DynRsrcDictionary.Add("MELRADEXHorizontalSplitterBrush", m_MELRADEXHorizontalSplitterBrush);
                m_DynRsrcDictionary.Add("MELRADEXBorderBrush", m_MELRADEXBorderBrush);
                m_DynRsrcDictionary.Add("MELRADEXWarningBrush", m_MELRADEXWarningBrush);
                m_DynRsrcDictionary.Add("MELRADEXExceptionBrush", m_MELRADEXExceptionBrush);
                // Merged after the static dictionary, so for any key present in both, lookups
                // through the Application resolve to this dictionary's value.
                app.Resources.MergedDictionaries.Add(m_DynRsrcDictionary);
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        private void SetApplicationTheme()
        {
            // Matches the lower-cased ThemeName against the same keys as m_Themes, sets the
            // Telerik application-wide theme and reassigns only the brushes its case names. All
            // other brushes keep what they held, including changes from an earlier call, and a
            // name with no case changes nothing. Example: "Windows8" becomes "windows8", which
            // selects Windows8Theme and the Win7 border brush. Only the static fields are written,
            // not the entries already placed in m_DynRsrcDictionary.
            switch (ThemeName.ToLower())
            {
                case "expression_dark":
                    // Expression_dark is also the high-contrast theme. It swaps every background,
                    // line, splitter and border brush for its HighContrast variant, sets a light
                    // grey foreground (221,221,221) and takes dark warning and exception brushes
                    // from the resources.
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new Expression_DarkTheme();
                    m_MELRADEXBackgroundBrush = m_HighContrastBackgroundBrush;
                    m_MELRADEXForegroundBrush = new SolidColorBrush(Color.FromArgb(255, 221, 221, 221));
                    m_MELRADEXHorizontalDottedLineBrush = m_HighContrastHorizontalDottedLineBrush;
                    m_MELRADEXVerticalSplitterBrush = m_HighContrastVerticalSplitterBrush;
                    m_MELRADEXHorizontalSplitterBrush = m_HighContrastHorizontalSplitterBrush;
                    m_MELRADEXBorderBrush = m_HighContrastBorderBrush;
                    m_MELRADEXWarningBrush = (Brush)m_DynRsrcDictionary["MELRADEXWarningDarkBrush"];
                    m_MELRADEXExceptionBrush = (Brush)m_DynRsrcDictionary["MELRADEXExceptionDarkBrush"];
                    break;
                // The Office, Summer and Transparent cases leave the lines and splitters as
                // loaded. Office and Summer change only the border, and Transparent changes only
                // the background.
                case "office_black":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new Office_BlackTheme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderOfficeBrush"];
                    break;
                case "office_blue":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new Office_BlueTheme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderOfficeBrush"];
                    break;
                case "office_silver":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new Office_SilverTheme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderOfficeBrush"];
                    break;
                case "summer":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new SummerTheme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderOfficeBrush"];
                    break;
                case "transparent":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new TransparentTheme();
                    m_MELRADEXBackgroundBrush = (Brush)m_DynRsrcDictionary["MELRADEXTransBackgroundBrush"];
                    break;
                // The vista and Windows cases change only the border; windows7, windows8 and
                // windows8touch share the Win7 border brush.
                case "vista":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new VistaTheme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderVistaBrush"];
                    break;
                case "windows7":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new Windows7Theme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderWin7Brush"];
                    break;
                case "windows8":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new Windows8Theme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderWin7Brush"];
                    break;
                case "windows8touch":
                    Telerik.Windows.Controls.StyleManager.ApplicationTheme = new Windows8TouchTheme();
                    m_MELRADEXBorderBrush = (Brush)m_DynRsrcDictionary["MELRADEXBorderWin7Brush"];
                    break;
            }
        }

        public void SetRadGridviewTheme(RadGridView RadGrid)
        {
            int LogIndent = 0;
            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.SetRadGridviewTheme");
                // Only expression_dark gets an explicit theme on the grid; under any other name
                // the grid follows the application-wide theme set by SetApplicationTheme.
                // Exceptions are logged and rethrown.
                switch (ThemeName.ToLower())
                {
                    case "expression_dark":
                        Telerik.Windows.Controls.StyleManager.SetTheme(RadGrid, new Expression_DarkTheme());
                        break;
                }
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        public void SetNonRadControlToTheme(Control Ctl)
        {
            // Uses whichever foreground is current, so with a null foreground only the Telerik
            // theme is set and Foreground is not touched.
            SetNonRadControlToTheme(Ctl, m_MELRADEXForegroundBrush);
        }

        public void SetNonRadControlToTheme(DependencyObject Element, Brush ForegroundBrush)
        {
            int LogIndent = 0;
            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.SetNonRadControlToTheme");
                // Sets the Telerik theme on this one element using the same name-to-theme mapping
                // SetApplicationTheme uses for the application; an unknown name sets nothing.
                switch (ThemeName.ToLower())
                {
                    case "expression_dark":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new Expression_DarkTheme());
                        break;
                    case "office_black":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new Office_BlackTheme());
                        break;
                    case "office_blue":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new Office_BlueTheme());
                        break;
                    case "office_silver":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new Office_SilverTheme());
                        break;
                    case "summer":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new SummerTheme());
                        break;
                    case "transparent":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new TransparentTheme());
                        break;
                    case "vista":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new VistaTheme());
                        break;
                    case "windows7":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new Windows7Theme());
                        break;
                    case "windows8":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new Windows8Theme());
                        break;
                    case "windows8touch":
                        Telerik.Windows.Controls.StyleManager.SetTheme(Element, new Windows8TouchTheme());
                        break;
                }

                // set class-specific properties.
                if (ForegroundBrush != null)
                {
                    // Foreground is written only for Label and TextBlock. Any other element, such
                    // as a TextBox or ListBox, gets only the theme above, and a null brush leaves
                    // the foreground untouched.
                    if (Element is Label)
                    {
                        ((Label)Element).Foreground = ForegroundBrush;
                    }
                    else if (Element is TextBlock)
                    {
                        ((TextBlock)Element).Foreground = ForegroundBrush;
                    }
                }
            }

            catch (Exception ex)
            {
                // Unlike SetControlToTheme and SetPanelToTheme, this method rethrows after
                // logging. A failure here therefore propagates into those callers, which then
                // swallow it.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        public void SetWindowToTheme(Control Window)
        {
            // Same as SetControlToTheme with no brushes: the control gets the stored background
            // and, if one is set, the stored foreground. Its contents are not walked.
            SetControlToTheme(Window, null, null, null);
        }

        public void SetControlToTheme(Control Ctl)
        {
            SetControlToTheme(Ctl, null, null, null);
        }

        public void SetControlToTheme(Control Ctl, Brush ForegroundBrush, Brush BackgroundBrush, Brush BorderBrush, bool AlterContents = false)
        {
            int LogIndent = 0;
            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.SetControlToTheme");

                // Save passed brushes in class and dynamic resource dictionary so that their values persist
                if (ForegroundBrush != null)
                {
                    // A non-null brush argument becomes the stored brush for the whole class, not
                    // just for this control, and its dynamic resource entry is replaced. Remove
                    // comes first because ResourceDictionary.Add throws on an existing key; Remove
                    // on a missing key does nothing.
                    m_MELRADEXForegroundBrush = ForegroundBrush;
                    m_DynRsrcDictionary.Remove("MELRADEXForegroundBrush");
                    m_DynRsrcDictionary.Add("MELRADEXForegroundBrush", m_MELRADEXForegroundBrush);
                }
                if (BackgroundBrush != null)
                {
                    m_MELRADEXBackgroundBrush = BackgroundBrush;
                    m_DynRsrcDictionary.Remove("MELRADEXBackgroundBrush");
                    m_DynRsrcDictionary.Add("MELRADEXBackgroundBrush", BackgroundBrush);
                }
                if (BorderBrush != null)
                {
                    m_MELRADEXBorderBrush = BorderBrush;
                    m_DynRsrcDictionary.Remove("MELRADEXBorderBrush");
                    m_DynRsrcDictionary.Add("MELRADEXBorderBrush", m_MELRADEXBorderBrush);
                }
                
                // Set Window background
                Ctl.Background = m_MELRADEXBackgroundBrush;

                // Set Window controls
                if (m_MELRADEXForegroundBrush != null)
                {
                    // The background is assigned unconditionally, so a null stored background
                    // clears the control's own background. The foreground and the content walk
                    // happen only when a foreground is stored.
                    Ctl.Foreground = m_MELRADEXForegroundBrush;
                    if (AlterContents)
                    {
                        // ChildrenOfType walks the control's descendants. Each element found gets
                        // the Telerik theme, but of these types only Labels receive the foreground
                        // from SetNonRadControlToTheme. A ListView is also a ListBox, so it is
                        // handled by both of the last two loops.
                        foreach (TextBox Item in Ctl.ChildrenOfType<TextBox>())
                        {
                            SetNonRadControlToTheme(Item);
                        }
                        foreach (PasswordBox Item in Ctl.ChildrenOfType<PasswordBox>())
                        {
                            SetNonRadControlToTheme(Item);
                        }
                        foreach (Label Item in Ctl.ChildrenOfType<Label>())
                        {
                            SetNonRadControlToTheme(Item);
                        }
                        foreach (ListView Item in Ctl.ChildrenOfType<ListView>())
                        {
                            SetNonRadControlToTheme(Item);
                        }
                        foreach (ListBox Item in Ctl.ChildrenOfType<ListBox>())
                        {
                            SetNonRadControlToTheme(Item);
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                // Errors are logged and not rethrown; a loop that was running stops at the element
                // that failed.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        public void SetPanelToTheme(Panel CtlPanel, Brush ForegroundBrush = null, Brush BackgroundBrush = null, Brush BorderBrush = null, bool DoToggleButton = true, bool DoTextBox = true, bool DoPanel = false)
        {
            int LogIndent = 0;
            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.SetPanelToTheme");

                // Set background brush in case it is blank; set foreground
                if (ForegroundBrush == null)
                {
                    // Each null argument falls back to the stored class brush. The resolved
                    // values, not the nulls, are passed down the recursion, so nested panels use
                    // the same set.
                    ForegroundBrush = m_MELRADEXForegroundBrush;
                }
                if (BackgroundBrush == null)
                {
                    BackgroundBrush = m_MELRADEXBackgroundBrush;
                }
                if (BorderBrush == null)
                {
                    BorderBrush = m_MELRADEXBorderBrush;
                }
                // The panel's own background changes only when DoPanel is set, and nested panels
                // receive the same flag.
                if (DoPanel)
                {
                    CtlPanel.Background = BackgroundBrush;
                }

                // Set controls
                if (ForegroundBrush != null)
                {
                    // Nothing is done to the children when no foreground is known. Of the themes,
                    // only expression_dark stores a foreground by itself, so under the others this
                    // needs a brush from the caller or from SetControlToTheme.
                    foreach (UIElement Item in CtlPanel.Children)
                    {
                        // Only direct children are examined. Labels and TextBlocks are always
                        // themed, text and list controls when DoTextBox is set, and toggle buttons
                        // (which include CheckBox and RadioButton) when DoToggleButton is set.
                        // Elements inside a non-Panel container such as a Border are not reached.
                        if (Item is Label || Item is TextBlock || (DoTextBox && Item is TextBox) || (DoTextBox && Item is PasswordBox) || (DoTextBox && Item is ListView) || (DoTextBox && Item is ListBox) || (DoToggleButton && Item is System.Windows.Controls.Primitives.ToggleButton))
                        {
                            SetNonRadControlToTheme(Item, ForegroundBrush);
                        }
                        else if (Item is Panel)
                        {
                            // Recurse within nested panels
                            Panel LPanel = (Panel)Item;
                            // The recursion covers Grid, StackPanel and any other Panel subtype.
                            SetPanelToTheme(LPanel, ForegroundBrush, BackgroundBrush, BorderBrush, DoToggleButton, DoTextBox, DoPanel);
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        public void SaveThemeChange(string NewThemeName)
        {
            int LogIndent = 0;
            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.SaveThemeChange");

                // An empty or null name means the default theme. The method returns early if the
                // current theme already counts as default; otherwise it clears _ThemeName so that
                // ThemeName resolves to DefaultTheme again.
                if ((NewThemeName??string.Empty).Length == 0)
                {
                    // Default theme
                    if (IsDefaultTheme)
                    {
                        return;
                    }
                    _ThemeName = "";
                }
                else
                {
                    // If theme name is not valid or not a change then throw an error
                    if (!m_Themes.ContainsKey(NewThemeName))
                    {
                        // Validation uses m_Themes's case-insensitive comparer, so "Windows8" and
                        // "windows8" are both accepted. An unknown name throws, and the catch
                        // below logs and rethrows it. Choosing the theme already in use returns
                        // without touching the registry.
                        throw new ApplicationException(string.Format("Theme name '{0}' is not recognized. ", NewThemeName));
                    }
                    else if (NewThemeName.Equals(ThemeName, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return;
                    }
                    _ThemeName = NewThemeName;
                }

                // Create writable registry key for this product and save theme in it
                RegistryKey rk = Registry.CurrentUser.OpenSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options", true);
                // If not found, create writable key
                if (rk == null)
                {
                    rk = Registry.CurrentUser.CreateSubKey(MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + @"\Options");
                    if (rk == null)
                    {
                        // If the key can be neither opened nor created, the error is raised
                        // through the MELRADEX error object before SetValue is reached.
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEXBaseSource.MELRADEX_Msg(2872) + MELRADEXBaseSource.cMELRADEX.ProductRegBaseKeyWithVer + "\\Options");
                        MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrRaise();
                    }
                }
                // The name is stored exactly as passed, casing included, or as "" for the default;
                // InitializeResourceDictionary reads it back on the next start.
                rk.SetValue("Theme", NewThemeName);
                rk.Close();
                rk = null;
                // Reapplies the Telerik application theme and the static brushes at once; the
                // values already placed in m_DynRsrcDictionary are not changed here.
                SetApplicationTheme();
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        public int UpdateStatusBar(StatusBarActions Action, string StatusMsg = "", int StatusIndex = -1, Cursor MousePointer = null, TextBlock StatusMsgControl = null, ContentControl ParentWindow = null, bool IgnoreIfOthers=false)
        {
            int rtn = -1;
            int i, LogIndent = 0;
            rtn = -1;

            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.UpdateStatusBar");
                // Allocation happens while the stack is empty and no status control is registered.
                // It creates six slots, with slot 0 holding the base message, no cursor override
                // and an enabled state. Once a control is registered, an empty stack keeps its
                // existing arrays.
                if (UpdateStatusBar_NumStatusItems == 0 && UpdateStatusBar_m_StatusMsgControl == null)
                {
                    UpdateStatusBar_StatusItems = new string[6];
                    UpdateStatusBar_StatusMouse = new Cursor[6];
                    UpdateStatusBar_StatusEnabled = new bool[6];

                    UpdateStatusBar_StatusItems[0] = MELRADEXBaseSource.MELRADEX_Msg(356);
                    UpdateStatusBar_StatusMouse[0] = null; //cancels override
                    UpdateStatusBar_StatusEnabled[0] = true;
                }

                // Save the parent from the first call
                if (StatusMsgControl != null)
                {
                    // The control and its parent are kept for later calls. Passing a control again
                    // replaces both, so a call that passes a control without a parent clears the
                    // stored parent.
                    UpdateStatusBar_m_StatusMsgControl = StatusMsgControl;
                    UpdateStatusBar_m_ParentWindow = ParentWindow;
                }

                // Save the information about the current call parameters
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Action=" + Action.ToString() + ", IgnoreIfOthers=" + IgnoreIfOthers.ToString() + ", StatusIndex=" + StatusIndex + ", StatusMsg=" + StatusMsg);
                    if (MousePointer != null)
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("MousePointer=" + MousePointer.ToString());
                }

                switch (Action)
                {
                    //Add a new item. StatusItems(NumStatusItems) = StatusMsg and increment NumStatusItems.  Also save cursor in StatusMouse if it is supplied
                    case StatusBarActions.MELRADEXStatusBarAdd:
                        // With IgnoreIfOthers, a push is skipped and 0 is returned when any
                        // message is already stacked; the display refresh at the end does not run
                        // in that case.
                        if (IgnoreIfOthers && UpdateStatusBar_NumStatusItems > 0)
                            return 0;
                        // The arrays grow before a slot is needed. With the first six-element
                        // arrays, reaching top index 5 (the upper bound) enlarges the message
                        // array to 11 elements. The cursor and enabled arrays are sized from the
                        // already enlarged message array, so they grow at least as far.
                        if (UpdateStatusBar_NumStatusItems >= UpdateStatusBar_StatusItems.GetUpperBound(0))
                        {
                            Array.Resize<string>(ref UpdateStatusBar_StatusItems, UpdateStatusBar_StatusItems.GetUpperBound(0) + 6); //resize keeping data
                            Array.Resize<Cursor>(ref UpdateStatusBar_StatusMouse, UpdateStatusBar_StatusItems.GetUpperBound(0) + 6); //resize keeping data
                            Array.Resize<bool>(ref UpdateStatusBar_StatusEnabled, UpdateStatusBar_StatusItems.GetUpperBound(0) + 6); //resize keeping data
                        }
                        UpdateStatusBar_NumStatusItems += 1;
                        // The new item takes the next slot and records the override cursor in
                        // effect before this push, so removing the item restores that cursor.
                        UpdateStatusBar_StatusItems[UpdateStatusBar_NumStatusItems] = StatusMsg;
                        UpdateStatusBar_StatusMouse[UpdateStatusBar_NumStatusItems] = Mouse.OverrideCursor;

                        // Set mouse cursor after saving old one
                        if (MousePointer != null)
                        {
                            // A null MousePointer keeps the current override cursor, but the
                            // earlier cursor is still recorded in the slot.
                            Mouse.OverrideCursor = MousePointer;
                        }

                        // Save window enabled status and enable it if there is a mouse pointer
                        if (UpdateStatusBar_m_ParentWindow == null)
                        {
                            // With no parent window, the saved state is simply true.
                            UpdateStatusBar_StatusEnabled[UpdateStatusBar_NumStatusItems] = true; //saves enabled status to be associated with the new top item
                        }
                        else
                        {
                            UpdateStatusBar_StatusEnabled[UpdateStatusBar_NumStatusItems] = UpdateStatusBar_m_ParentWindow.IsEnabled; //saves enabled status to be associated with the new top item
                        }
                        break;
                    //Remove specified item. Restore cursor if StatusMouse(Index)<>Nothing. If Index=0, we search for a msg in StatusMsg
                    case StatusBarActions.MELRADEXStatusBarRemove:
                        // Locate index if not given
                        if (StatusIndex == 0)
                        {
                            // Index 0 with no message returns 0 and changes nothing, so a search
                            // for an empty text never pops any entry.
                            if ((StatusMsg??string.Empty).Length == 0)
                            {
                                rtn = 0;
                                return rtn;
                            }
                        }
                        if (StatusIndex <= 0)
                        {
                            if ((StatusMsg??string.Empty).Length > 0)
                            {
                                // For index 0 or any negative index, a non-empty message is
                                // searched from slot 1 upward, and the first exact, case-sensitive
                                // match wins. If nothing matches, the loop ends at NumStatusItems
                                // + 1, which the range check below rejects, so nothing is removed.
                                for (i = 1; i <= UpdateStatusBar_NumStatusItems; i++)
                                {
                                    if (UpdateStatusBar_StatusItems[i] == StatusMsg)
                                        break;
                                }
                                StatusIndex = i;
                            }
                        }

                        //Remove all items down to and including the string containing StatusMsg.  Do not remove the "Ready" status (the first one), so we check if NumStatusItems>0 first
                        if (StatusIndex == -1)
                        {
                            // Only -1 with no message means "pop the top item"; any other negative
                            // index with no message falls through and removes nothing.
                            StatusIndex = UpdateStatusBar_NumStatusItems;
                        }
                        // Removing index k restores the cursor saved when k was pushed and drops k
                        // and everything above it. Example: the stack holds the base entry,
                        // "Loading" at 1 and "Saving" at 2. Removing "Loading" finds index 1,
                        // restores the cursor from before "Loading" and sets the top index to 0,
                        // so "Saving" goes as well.
                        if (StatusIndex <= UpdateStatusBar_NumStatusItems && StatusIndex > 0)
                        {
                            Mouse.OverrideCursor = UpdateStatusBar_StatusMouse[StatusIndex];
                            UpdateStatusBar_NumStatusItems = StatusIndex - 1;
                        }
                        break;
                    //Replace specified item with NewStatusMsg, then force a removal of any items beyond Index.
                    case StatusBarActions.MELRADEXStatusBarReplace:
                        //Remove all items down to and including the string containing StatusMsg while not removing the "Ready" status, then force a removal of any items beyond Index.
                        if (StatusIndex <= UpdateStatusBar_NumStatusItems && StatusIndex > 0)
                        {
                            Mouse.OverrideCursor = UpdateStatusBar_StatusMouse[StatusIndex];
                            UpdateStatusBar_NumStatusItems = StatusIndex;
                        }
                        UpdateStatusBar_StatusItems[UpdateStatusBar_NumStatusItems] = StatusMsg;
                        if (MousePointer != null)
                        {
                            // When a new pointer is given, the cursor in effect just before it
                            // (the restored one, for a valid index) is saved in the replaced slot,
                            // so a later Remove puts it back.
                            UpdateStatusBar_StatusMouse[UpdateStatusBar_NumStatusItems] = Mouse.OverrideCursor;
                            Mouse.OverrideCursor = MousePointer;
                        }
                        break;
                }

                // Update controls to reflect current status
                if (UpdateStatusBar_m_StatusMsgControl != null)
                {
                    // Set status message
                    if (UpdateStatusBar_NumStatusItems >= 0)
                    {
                        UpdateStatusBar_m_StatusMsgControl.Text = UpdateStatusBar_StatusItems[UpdateStatusBar_NumStatusItems];
                    }

                    // Disable/Enable form if user has passed on controls
                    if (UpdateStatusBar_m_ParentWindow != null)
                    {
                        // The parent is disabled exactly while the override cursor is the wait
                        // cursor and re-enabled otherwise; the IsEnabled values saved in the stack
                        // are not read here.
                        if (Mouse.OverrideCursor != null && Mouse.OverrideCursor.Equals(Cursors.Wait))
                        {
                            if (UpdateStatusBar_m_ParentWindow.IsEnabled)
                                UpdateStatusBar_m_ParentWindow.IsEnabled = false;
                        }
                        else if (!UpdateStatusBar_m_ParentWindow.IsEnabled)
                        {
                            UpdateStatusBar_m_ParentWindow.IsEnabled = true;
                        }
                    }
                }

                // Returns the index of the new top item, which a caller can later pass back as
                // StatusIndex to remove or replace that item.
                rtn = UpdateStatusBar_NumStatusItems;
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("New NumStatusItems=" + UpdateStatusBar_NumStatusItems.ToString() + " (index value returned)");
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }

            return rtn;
        }

        public void DisplayAlert(string Message, ContentControl Owner = null, object IconContent = null, WindowStartupLocation DialogStartupLocation = WindowStartupLocation.CenterOwner, string Header = null, int Width=400)
        {
            try
            {
                // The owner is resolved first so that the thread check below can use the owner's
                // dispatcher.
                Owner = FindOwnerWindow(Owner);

                // With no owner, or when called from another thread, the dialog is built on the
                // application dispatcher through Invoke, which blocks the caller until
                // DisplayAlertInternal returns.
                if (Owner == null || !Owner.Dispatcher.CheckAccess())
                {
                    Application.Current.Dispatcher.Invoke(() => { DisplayAlertInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width); });
                }
                else
                {
                    DisplayAlertInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width);
                }
            }
            catch (Exception ex)  // Fallback when all else fails.
            {
                // Reached mainly when owner lookup or dispatching fails, for example with no
                // Application.Current to dispatch to, because DisplayAlertInternal catches its own
                // errors. The text is then shown in a plain MessageBox, and any further failure is
                // swallowed.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                // Finally default to a WPF messagebox if inner exceptions occur when attempting to display this message.
                // Also, if any error happens with log writing, we tolerate it here, since we are responsible
                // for displaying the additional message well enough as it is.
                try
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("DisplayAlert via MsgBox: " + Message);
                    MessageBox.Show(Message);
                }
                catch (Exception)
                {
                }
            }
        }

        private void DisplayAlertInternal(string Message, ContentControl Owner = null, object IconContent = null, WindowStartupLocation DialogStartupLocation = WindowStartupLocation.CenterOwner, string Header = null, int Width=400)
        {
            int LogIndent = 0;

            try
            {
                // The message is logged before the dialog is built, so it is recorded even when
                // building fails.
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.DisplayAlert", MELRADEXBase.EnterExitTraceLevels.Always);
                
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("DisplayAlert: " + Message);

                // Set header if none is supplied
                if ((Header??string.Empty).Length == 0)
                {
                    // Alerts fall back to the product name for their title.
                    Header = MELRADEXBaseSource.cMELRADEX.ProductName;
                }

                // Look for owner window if not provided
                Owner = FindOwnerWindow(Owner);

                // Construct scrolling text object containing media-sensitive maxheight
                TextBlock oText = new TextBlock();

                // The text sits in a ScrollViewer with only vertical scrolling, so long messages
                // wrap and scroll instead of growing the dialog past the screen.
                ScrollViewer oSW = new ScrollViewer();
                oSW.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled;
                oSW.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
                // AppControl.maxheight has it's height scaled to 120 DPI (or not); oSW needs the same coordinates
                if (Owner != null)
                {
                    // MaxHeight is the working-area height less 100 on the owner's screen, or less
                    // 300 on the primary screen when no owner was found; for example, a 1040-unit
                    // working area with an owner gives 940.
                    oSW.MaxHeight = WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 100; // Height of the screen the window is on
                }
                else
                {
                    oSW.MaxHeight = WPFScreen.Primary.WorkingArea.Height - 300; // Height of the primary screen
                }
                oText.Margin = new Thickness(10);
                oText.TextWrapping = TextWrapping.Wrap;
                oText.Text = Message;
                oText.MaxWidth = 230;  // Rough estimate to get MaxHeight>0
                oSW.Content = oText;

                DialogParameters oParams = new DialogParameters();
                oParams.Content = oSW;
                oParams.DialogStartupLocation = DialogStartupLocation;
                oParams.Header = Header;
                oParams.IconContent = IconContent;
                if (ThemeName.ToLower() != "expression_dark")    // Don't do it for high-contrast themes
                {
                    oParams.ModalBackground = m_MELRADEXBackgroundBrush;
                }
                oParams.Owner = Owner;
                // The default width of 400 is treated as 500, so 400 itself can never be
                // requested. The text then gets 110 less than the width: 500 gives 390, and
                // DebugNotify's 600 gives 490. Only widths over 400 add a style capping the
                // RadAlert's MaxWidth; for example, 300 gives a text width of 190 and no style.
                if (Width == 400)
                {
                    Width = 500;
                }
                oText.MaxWidth = Width - 110;
                if (Width > 400)   // Resize the dialog
                {
                    Style MaxWidthStyle = new Style(typeof(RadAlert));
                    MaxWidthStyle.Setters.Add(new Setter(RadAlert.MaxWidthProperty, (double)Width));
                    oParams.ContentStyle = MaxWidthStyle;
                }
                // Errors from this call are logged and swallowed here, so DisplayAlert's
                // MessageBox fallback does not run for them.
                RadWindow.Alert(oParams);
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        public bool DisplayConfirm(string Message, ContentControl Owner = null, object IconContent = null, WindowStartupLocation DialogStartupLocation = WindowStartupLocation.CenterOwner, string Header = null, int Width = 400, bool UseYesNo = true)
        {
            try
            {
                Owner = FindOwnerWindow(Owner);

                if (Owner == null || !Owner.Dispatcher.CheckAccess())
                {
                    // Invoke returns the delegate's bool boxed as an object, so it is converted
                    // back. The dialog runs on the application dispatcher when there is no owner
                    // or the caller is off the owner's thread.
                    return Convert.ToBoolean(Application.Current.Dispatcher.Invoke(() => { return DisplayConfirmInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, UseYesNo); }));
                }
                else
                {
                    return DisplayConfirmInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, UseYesNo);
                }
            }
            catch (Exception ex)  // Fallback when all else fails.
            {
                // When the themed dialog cannot be reached, a Yes/No MessageBox is used instead.
                // Only Yes gives true, and a failure of that box as well gives false.
                bool rtn = false;

                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                // Finally default to a WPF confirm box if inner exceptions occur when attempting to display this message.
                // Also, if any error happens with log writing, no harm done.  We are responsible
                // for displaying the additional message well enough as it is.
                try
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("DisplayConfirm via MsgBox: " + Message);
                    rtn = MessageBox.Show(Message, string.Empty, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.Yes;
                }
                catch (Exception)
                {
                    rtn = false;
                }
                return rtn;
            }
        }

        private bool DisplayConfirmInternal(string Message, ContentControl Owner = null, object IconContent = null, WindowStartupLocation DialogStartupLocation = WindowStartupLocation.CenterOwner, string Header = null, int Width = 400, bool UseYesNo = true)
        {
            // Returns false unless OnPromptClosed has stored an answer by the time
            // RadWindow.Confirm returns, or when an error occurs.
            bool rtn = false;

            int LogIndent = 0;

            rtn = false;

            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.DisplayConfirm", MELRADEXBase.EnterExitTraceLevels.Always);

                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("DisplayConfirm: " + Message);

                // Look for owner window if not provided
                Owner = FindOwnerWindow(Owner);

                // Construct scrolling text object containing media-sensitive maxheight
                TextBlock oText = new TextBlock();

                ScrollViewer oSW = new ScrollViewer();
                oSW.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled;
                oSW.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
                // AppControl.maxheight has it's height scaled to 120 DPI (or not); oSW needs the same coordinates
                if (Owner != null)
                {
                    oSW.MaxHeight = WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 100; // Height of the screen the window is on
                }
                else
                {
                    oSW.MaxHeight = WPFScreen.Primary.WorkingArea.Height - 300; // Height of the primary screen
                }
                oText.Margin = new Thickness(10);
                oText.TextWrapping = TextWrapping.Wrap;
                oText.Text = Message;
                oText.MaxWidth = 230;  // Rough estimate to get MaxHeight>0
                oSW.Content = oText;

                DialogParameters oParams = new DialogParameters();
                oParams.Content = oSW;
                oParams.DialogStartupLocation = DialogStartupLocation;
                // Unlike the alert and the prompt, the header is passed as given; an empty header
                // is not replaced with the product name.
                oParams.Header = Header;
                oParams.IconContent = IconContent;
                if (ThemeName.ToLower() != "expression_dark")    // Don't do it for high-contrast themes
                {
                    oParams.ModalBackground = m_MELRADEXBackgroundBrush;
                }

                oParams.Owner = Owner;
                // OnPromptClosed is the only source of the answer; it copies the dialog's result
                // into m_DialogResult.
                oParams.Closed += OnPromptClosed;
                // Customize button names if requested
                if (UseYesNo)
                {
                    // With UseYesNo, the OK and Cancel buttons are relabelled; the OK button still
                    // yields a DialogResult of true.
                    oParams.CancelButtonContent = MELRADEXBaseSource.MELRADEX_Msg(4854); // "No";
                    oParams.OkButtonContent = MELRADEXBaseSource.MELRADEX_Msg(4851); // "Yes";
                }
                // Same sizing rule as the alert: 400 becomes 500, the text width is 110 less, and
                // only widths over 400 add a MaxWidth style, here for RadConfirm.
                if (Width == 400)
                {
                    Width = 500;
                }
                oText.MaxWidth = Width - 110;
                if (Width > 400)  // Resize the dialog
                {
                    Style MaxWidthStyle = new Style(typeof(RadConfirm));
                    MaxWidthStyle.Setters.Add(new Setter(RadConfirm.MaxWidthProperty, (double)Width));
                    oParams.ContentStyle = MaxWidthStyle;
                }
                RadWindow.Confirm(oParams);

                // Read right after Confirm returns, so the answer depends on the Closed handler
                // having run by then. After that handler has run, m_DialogResult is never null,
                // because it maps null to false.
                if (m_DialogResult != null)
                {
                    rtn = Convert.ToBoolean(m_DialogResult);
                }
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }

            return rtn;
        }

        public string DisplayPrompt(string Message, ContentControl Owner = null, object IconContent = null, WindowStartupLocation DialogStartupLocation = WindowStartupLocation.CenterOwner, string Header = null, int Width = 400, string DefaultValue="")
        {
            string rtn = null;

            try
            {
                Owner = FindOwnerWindow(Owner);

                if (Owner == null || !Owner.Dispatcher.CheckAccess())
                {
                    // Invoke returns the delegate's string as an object, and Convert.ToString
                    // turns a null object into an empty string.
                    return Convert.ToString(Application.Current.Dispatcher.Invoke(() => { return DisplayPromptInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, DefaultValue); }));
                }
                else
                {
                    return DisplayPromptInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, DefaultValue);
                }
            }
            catch (Exception ex)  // Fallback when all else fails.
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                // Finally default to a WPF prompt if inner exceptions occur when attempting to display this message.
                // Also, if any error happens with log writing, no harm done.  We are responsible
                // for displaying the additional message well enough as it is.
                try
                {
                    // The fallback is the Visual Basic InputBox with no title, an empty default
                    // and -1 for both position coordinates. A failure of that box as well returns
                    // an empty string.
                    rtn = Microsoft.VisualBasic.Interaction.InputBox(Message, "", "", -1, -1);
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("DisplayPrompt via InputBox: " + Message + LandaRia.MELRADEXBase.CRLF + "Reply: " + rtn);
                }
                catch (Exception)
                {
                    rtn = "";
                }
                return rtn;
            }
        }

        public string DisplayPromptInternal(string Message, ContentControl Owner = null, object IconContent = null, WindowStartupLocation DialogStartupLocation = WindowStartupLocation.CenterOwner, string Header = null, int Width = 400, string DefaultValue = "")
        {
            string rtn = null;

            int LogIndent = 0;
            
            // The reply starts empty, so a cancel, a close or an error returns "". This method is
            // public but, unlike DisplayPrompt, does no thread marshalling of its own.
            rtn = "";

            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.DisplayPrompt", MELRADEXBase.EnterExitTraceLevels.Always);

                // Set header if none is supplied
                if ((Header??string.Empty).Length == 0)
                {
                    Header = MELRADEXBaseSource.cMELRADEX.ProductName;
                }
                // Look for owner window if not provided
                Owner = FindOwnerWindow(Owner);

                // Construct scrolling text object containing media-sensitive maxheight
                ScrollViewer oSW = new ScrollViewer();
                TextBlock oText = new TextBlock();
                oSW.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled;
                oSW.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
            // AppControl.maxheight has it's height scaled to 120 DPI (or not); oSW needs the same coordinates
                if (Owner != null)
                {
                    oSW.MaxHeight = WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 100; // Height of the screen the window is on
                }
                else
                {
                    oSW.MaxHeight = WPFScreen.Primary.WorkingArea.Height - 300; // Height of the primary screen
                }
                oText.Margin = new Thickness(10);
                oText.TextWrapping = TextWrapping.Wrap;
                oText.Text = Message;
                oText.MaxWidth = 230;  // Rough estimate to get MaxHeight > 0
                oSW.Content = oText;

                DialogParameters oParams = new DialogParameters();
                oParams.Content = oSW;
                // DefaultPromptResultValue pre-fills the prompt's input box.
                oParams.DefaultPromptResultValue = DefaultValue;
                oParams.DialogStartupLocation = DialogStartupLocation;
                oParams.Header = Header;
                oParams.IconContent = IconContent;
                if (ThemeName.ToLower() != "expression_dark")    // Don't do it for high-contrast themes
                {
                    oParams.ModalBackground = m_MELRADEXBackgroundBrush;
                }
                oParams.Owner = Owner;
                oParams.Closed += OnPromptClosed;

                // The prompt uses a lower threshold than the alert and the confirm. 400 still
                // becomes 500, but any width over 350 sets both Width and MaxWidth, which fixes
                // the dialog's width, and widens the text to width - 110. Example: 360 gives a
                // 250-unit text in a 360-wide prompt, while 300 keeps the 230 estimate and adds no
                // style.
                if (Width == 400)
                {
                    Width = 500;
                }
                if (Width > 350)  // Resize the dialog
                {
                    oText.MaxWidth = Width - 110;
                    Style MaxWidthStyle = new Style(typeof(RadPrompt));
                    MaxWidthStyle.Setters.Add(new Setter(RadPrompt.WidthProperty, (double)Width));
                    MaxWidthStyle.Setters.Add(new Setter(RadPrompt.MaxWidthProperty, (double)Width));
                    oParams.ContentStyle = MaxWidthStyle;
                }
                RadWindow.Prompt(oParams);

                // Only a confirmed prompt returns the reply text. A cancelled or closed prompt
                // gives an empty string, though a stale reply could come through if the Closed
                // handler did not run.
                if (m_DialogResult == true)
                {
                    rtn = m_DialogReply ?? "";
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                // Logged in the finally block, so the reply, or the empty string, is recorded even
                // when building the dialog failed.
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("DisplayPrompt: " + Message + LandaRia.MELRADEXBase.CRLF + "Reply: " + rtn);
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }

            return rtn;
        }

        private void OnPromptClosed(object sender, WindowClosedEventArgs e)
        {
            //---Get the answer to the prompt---
            m_DialogResult = e.DialogResult;
            // A null DialogResult is stored as false, so readers always get a definite answer. The
            // prompt text is stored whatever the result; DisplayPromptInternal uses it only when
            // the result is true.
            if (m_DialogResult == null)
            {
                m_DialogResult = false;
            }
            m_DialogReply = e.PromptResult;
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("OnPromptClosed: DialogResult={0}, DialogReply={1}", m_DialogResult, m_DialogReply));
        }

        /// <summary>
        /// Notify the developer of debug information. Typically called by a catch Exception in a catch/Finally/Return handler with additional description
        /// </summary>
        /// <param name="Exception"></param>
        /// <param name="Owner"></param>
        /// <param name="Desc">(Optional) In case the exception does not have a message, this message will still be shown.</param>
        /// <param name="Suffix">(Optional) Final words that get appended to the exception.</param>
        public void DebugNotify(Exception Exception, ContentControl Owner = null, string Desc = "", string Suffix = "")
        {
            string Msg=null;
            MELRADEXException Ex;

            // A MELRADEXException is added to in place, so its text changes for anyone else
            // holding it. Other exceptions are wrapped as non-critical.
            if (Exception is MELRADEXException)
            {
                // Desc is placed before the existing text and Suffix after it, and the updated
                // exception is written to the MELRADEX log when logging is active.
                Ex = (MELRADEXException)Exception;
                if ((Desc??string.Empty).Length > 0)
                {
                    Ex.AddMessagePrefix(Desc);
                }
                if ((Suffix??string.Empty).Length > 0)
                {
                    Ex.AddMessage(Suffix);
                }
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(Ex.ToString());
            }
            else
            {
                // Other exceptions are wrapped with code 0, Desc, Suffix and ErrorNonCritical
                // severity; when no Desc is given, a generic lead-in line is prefixed instead.
                Ex = new MELRADEXException(MELRADEXBaseSource.cMELRADEX, Exception, 0, Desc, MELRADEXBase.EventSeverity.ErrorNonCritical, MELRADEXBase.EventCategory.General, Suffix);
                if ((Desc??string.Empty).Length == 0)
                {
                    Ex.AddMessagePrefix("An unexpected error has occurred. " + Microsoft.VisualBasic.Constants.vbCrLf);
                }
            }

            // Log this error
            System.Diagnostics.EventLogEntryType Severity = System.Diagnostics.EventLogEntryType.Information;
            // Severity sets the event log type and two counters. Above ErrorNonCritical is an
            // Error that counts toward MELRADEX_ErrorCountMaxCritical. Exactly ErrorNonCritical is
            // a Warning that counts toward MELRADEX_ErrorCountMaxWarnings, and anything lower is
            // logged as Information without counting. Reaching either maximum sets
            // MELRADEX_TerminateProgram, which MessageBoxShow checks to suppress further dialogs.
            if (Ex.EventSeverity > MELRADEXBase.EventSeverity.ErrorNonCritical)
            {
                Severity = System.Diagnostics.EventLogEntryType.Error;
                // checked makes an overflowing counter throw OverflowException instead of wrapping
                // to a negative value that would never reach the maximum.
                checked
                {
                    MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrorCountCritical++;
                }
                if (MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrorCountCritical >= MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrorCountMaxCritical)
                {
                    MELRADEXBaseSource.cMELRADEX.MELRADEX_TerminateProgram = true;
                }
            }
            else if (Ex.EventSeverity == MELRADEXBase.EventSeverity.ErrorNonCritical)
            {
                Severity = System.Diagnostics.EventLogEntryType.Warning;
                checked
                {
                    MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrorCountWarnings++;
                }
                if (MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrorCountWarnings >= MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrorCountMaxWarnings)
                {
                    MELRADEXBaseSource.cMELRADEX.MELRADEX_TerminateProgram = true;
                }
            }
            // SPIBaseW is disposed by the using block right after the entry is written.
            using (var melradexBaseW = new SPIBaseW(MELRADEXBaseSource.cMELRADEX))
            {
                melradexBaseW.SPI_LogEvent(Ex.ToString(), Severity);
            }

            // Display alert message to user
            if (MELRADEXBaseSource.cMELRADEX.NoUserInterface)
            {
                // Without a user interface, the method stops after event logging, so no alert is
                // shown and the log buffers are not flushed here.
                return;
            }
            Msg = ((Exception)Ex).Message;
            // The alert is titled with the program name and version and is 600 wide, which
            // DisplayAlertInternal turns into a 490-unit text column.
            string Title = "Application Error: " + MELRADEXBaseSource.cMELRADEX.MELRADEX_ProgramName + " " + MELRADEXBaseSource.cMELRADEX.ProductVersion;
            DisplayAlert(Msg, Owner, null, WindowStartupLocation.CenterOwner, Title,600);

            // Flush any buffered messages now that we are about to crash
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();

            // Dump wraptrace just in case log file is not open; since we are about to crash this might be our last change to record it.
            if (!MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsOpen())
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DumpWrapTrace(false);
        }

        public void SetRadTabTheme(RadTabControl RadTabControl)
        {
            int LogIndent = 0;
            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.SetRadTabTheme");
                // The tab control's background is hidden under every theme. Only windows7 and
                // windows8 also get the Office_Blue theme on the tab control itself; windows8touch
                // is a different name and is not included.
                RadTabControl.BackgroundVisibility = Visibility.Hidden;
                switch (ThemeName.ToLower())
                {
                    case "windows8":
                    case "windows7":
                        // Set tabs to Office_Blue theme so that they are "flat" and not "book" tabs.
                        Telerik.Windows.Controls.StyleManager.SetTheme(RadTabControl, new Office_BlueTheme());
                        break;
                }
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }
        }

        // Search the owner window from the content in the program if one is not specified.
        public Window FindOwnerWindow(ContentControl ContentControl)
        {
            Window rtn = null;

            // Try to get owner from window if window is given.  Not guaranteed to be visible.
            rtn = null;
            // A given control counts only if it is a Window or sits in one and that window is
            // visible; otherwise the search falls through to the application's windows.
            if (ContentControl != null)
            {
                if (ContentControl is Window)
                    rtn = (Window)ContentControl;
                else
                    rtn = Window.GetWindow(ContentControl);
                if (rtn != null && rtn.IsVisible)
                    return rtn;
                else
                    rtn = null; //try the program to see if we find something better to use.
            }

            // Locate owner window for the messagebox.  Use this as a fallback approach.
            try
            {
                // With no Application or no windows, null is returned and the caller shows its
                // dialog without an owner.
                if (Application.Current == null || Application.Current.Windows.Count == 0)
                {
                    //No owner found; the messagebox owner is the windows desktop.
                }
                else if (Application.Current.Windows.Count == 1 && Application.Current.Windows[0].IsVisible)  // Just one window
                {
                    // With exactly one window and that window visible, the MainWindow property is
                    // returned rather than the Windows[0] entry that was checked. If the single
                    // window is hidden, the loop below runs and finds nothing.
                    return Application.Current.MainWindow;
                }
                else  // Search for first non-activated window
                {
                    // The first visible window is taken and then replaced by any later visible
                    // window that is active. Example: A visible and inactive, B visible and
                    // active, C hidden gives A, then B, so B is returned. With no active window,
                    // the first visible one is kept.
                    foreach (Window Item in Application.Current.Windows)
                    {
                        if (Item.IsVisible)
                        {
                            if (rtn == null || Item.IsActive)
                                rtn = Item;
                        }
                    }
                }
            }
            catch (Exception)
            {
                //not guaranteeed to work.  if not, we're using windows desktop as owner for the messagebox.
            }

            // Also reached after a swallowed error, in which case it returns the window found so
            // far, possibly null.
            return rtn;
        }

        public MessageBoxResult MessageBoxShow(string messageBoxText, string caption="", MessageBoxButton button=MessageBoxButton.OK, MessageBoxImage icon=MessageBoxImage.Warning, MessageBoxResult defaultResult=MessageBoxResult.Cancel, MessageBoxOptions options=MessageBoxOptions.None, Window Owner=null)
        {
            int LogIndent = 0;
            MessageBoxResult rtn = MessageBoxResult.None;
            System.Diagnostics.EventLogEntryType LogType;

            try
            {
                LogIndent = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("WPFTheme.MessageBoxShow");

                // Place a detault caption at the top of the messagebox if none is supplied
                if ((caption??string.Empty).Length == 0)
                    caption = MELRADEXBaseSource.cMELRADEX.ProductName + " " + MELRADEXBaseSource.cMELRADEX.ProductVersion + " - " + MELRADEXBaseSource.cMELRADEX.MELRADEX_ProgramName;

                // Display different forms of custom messageboxes depending on command server or not
                if (MELRADEXBaseSource.cMELRADEX.NoUserInterface || MELRADEXBaseSource.cMELRADEX.MELRADEX_TerminateProgram)
                {
                    // With no user interface, or once MELRADEX_TerminateProgram is set (for
                    // instance by DebugNotify's error counts), nothing is shown and defaultResult
                    // is returned as if the user had chosen it.
                    rtn = defaultResult;  // Just return the preset answer if no user interface
                }
                else if (Owner == null)
                {
                    // Without an owner, the text goes to the themed DisplayAlert instead. Caption,
                    // buttons, icon and options do not reach that dialog, and defaultResult is
                    // returned whatever the user does.
                    DisplayAlert(messageBoxText);
                    rtn = defaultResult;
                }
                else
                {
                    // Only with an owner is a standard MessageBox shown, and only then does the
                    // return value reflect the user's choice.
                    rtn = MessageBox.Show(Owner, messageBoxText, caption, button, icon, defaultResult, options);
                }

                // Write the dialog to the desktop final log and event log
                if (icon == MessageBoxImage.Error)
                {
                    // Error and Warning icons append a stack trace to the text for logging, after
                    // the dialog has already been shown. The marker text comes from MELRADEX_Msg
                    // when messages are enabled and is written literally otherwise, and nothing is
                    // appended if the marker is already present. Warning is the default icon, so a
                    // call with default arguments takes this path.
                    LogType = System.Diagnostics.EventLogEntryType.Error;
                    if (!MELRADEXBaseSource.MELRADEX_MsgEnabled)
                    {
                        // IndexOf returns -1 when the marker is absent, so IndexOf + 1 <= 0 means
                        // it is not in the text yet.
                        if ((messageBoxText??string.Empty).IndexOf("Error StackTrace: ") + 1 <= 0)
                            messageBoxText += Environment.NewLine + Environment.NewLine + "Error StackTrace: " + MELRADEXBase.StackTrace(MELRADEXBaseSource.cMELRADEX.DebugMode, 2);
                    }
                    else if ((messageBoxText??string.Empty).IndexOf(MELRADEXBaseSource.MELRADEX_Msg(3873)) + 1 <= 0)
                        messageBoxText += Environment.NewLine + Environment.NewLine + MELRADEXBaseSource.MELRADEX_Msg(3873) + MELRADEXBase.StackTrace(MELRADEXBaseSource.cMELRADEX.DebugMode, 2);  // '"Error StackTrace: "
                }
                else if (icon == MessageBoxImage.Warning)
                {
                    LogType = System.Diagnostics.EventLogEntryType.Warning;
                    if (!MELRADEXBaseSource.MELRADEX_MsgEnabled)
                    {
                        if ((messageBoxText??string.Empty).IndexOf("Error StackTrace: ") + 1 <= 0)
                            messageBoxText += Environment.NewLine + Environment.NewLine + "Error StackTrace: " + MELRADEXBase.StackTrace(MELRADEXBaseSource.cMELRADEX.DebugMode, 2);
                    }
                    else if ((messageBoxText??string.Empty).IndexOf(MELRADEXBaseSource.MELRADEX_Msg(3873)) + 1 <= 0)
                        messageBoxText += Environment.NewLine + Environment.NewLine + MELRADEXBaseSource.MELRADEX_Msg(3873) + MELRADEXBase.StackTrace(MELRADEXBaseSource.cMELRADEX.DebugMode, 2); // "Error StackTrace: "
                }
                else
                {
                    LogType = System.Diagnostics.EventLogEntryType.Information;
                }
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("MessageBoxShow: " + messageBoxText + Environment.NewLine + "Reply: " + rtn.ToString());
                // Every call is written to the MELRADEX log, but the event log receives only Error
                // and Warning calls, plus every call when there is no user interface.
                if (MELRADEXBaseSource.cMELRADEX.NoUserInterface || LogType != System.Diagnostics.EventLogEntryType.Information)
                {
                    using (var melradexBaseW = new SPIBaseW(MELRADEXBaseSource.cMELRADEX))
                    {
                        melradexBaseW.SPI_LogEvent(messageBoxText, LogType);
                    }
                }
            }

            catch (Exception ex)
            {
                // Errors are attached together with the exception and rethrown to the caller.
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, 0, 0, ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogIndent);
            }

            return rtn;
        }
    }
}
