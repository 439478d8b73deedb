/*
 * Defines one shared set of WPF routed commands for job status actions: stopping, starting,
 * details, logs, the scheduler list, tracing, alerts and SQL start. Each command is built once in
 * a static field and exposed through a read-only static property. Menus, buttons and
 * CommandBindings that refer to these properties all get the same command instance, and that
 * shared instance is how WPF links a command source to its handler.
 */
using System.Windows.Input;
using ObleRen;
using Microsoft.VisualBasic;

namespace SyncStatus
{
    public class EntStatusCommands
    {
        /// <summary>
        /// Static initializers run once, before the type is first used, so every read of CmdStop
        /// returns the same object. The third argument sets the owner type. The gesture collection
        /// binds Ctrl+P, so that key press raises the command wherever a CommandBinding for it is
        /// in scope.
        /// </summary>
        private static RoutedUICommand m_CmdStop = new RoutedUICommand("Stop Job...", "StopJob", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.P, ModifierKeys.Control, "Ctrl+P") });
        /// <summary>
        /// Stop-all and start-all each carry a KeyGesture for Key.None with no modifiers rather
        /// than a real key combination.
        /// </summary>
        private static RoutedUICommand m_CmdStopAll = new RoutedUICommand("Stop All Jobs", "StopAllJobs", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.None) });
        private static RoutedUICommand m_CmdStartAll = new RoutedUICommand("Start All Monitors", "StartAllJobs", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.None) });
        private static RoutedUICommand m_CmdStart = new RoutedUICommand("Start Job", "StartJob", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.S, ModifierKeys.Control, "Ctrl+S") });
        /// <summary>
        /// Passing null as the gesture collection gives this command no key binding. The trace
        /// command below uses the three-argument constructor and likewise declares no gesture.
        /// </summary>
        private static RoutedUICommand m_CmdSQLStart = new RoutedUICommand("Start SQL Job", "StartSQLJob", typeof(EntStatusCommands), null);
        private static RoutedUICommand m_CmdDetails = new RoutedUICommand("Show Details", "ShowDetails", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.D, ModifierKeys.Control, "Ctrl+D") });
        private static RoutedUICommand m_CmdJobLog = new RoutedUICommand("Display Log Viewer", "ShowJobLog", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.J, ModifierKeys.Control, "Ctrl+J") });
        private static RoutedUICommand m_CmdSchedulerList = new RoutedUICommand("Configure Scheduler Service List", "SchedList", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.R, ModifierKeys.Control, "Ctrl+R") });
        private static RoutedUICommand m_CmdTraceStart = new RoutedUICommand("Trace Job", "TraceStart", typeof(EntStatusCommands));
        /// <summary>
        /// Show Alerts takes Ctrl+A, so within the scope of its CommandBinding that key press runs
        /// this command.
        /// </summary>
        private static RoutedUICommand m_CmdAlerts = new RoutedUICommand("Show Alerts", "ShowAlerts", typeof(EntStatusCommands), new InputGestureCollection() { new KeyGesture(Key.A, ModifierKeys.Control, "Ctrl+A") });

        /// <summary>
        /// Each property has a getter only, so callers cannot replace a command, and the reference
        /// held by bindings elsewhere stays the same object the handlers are registered against.
        /// </summary>
        public static RoutedUICommand CmdStop
        {
            get
            {
                return m_CmdStop;
            }
        }

        public static RoutedUICommand CmdStopAll
        {
            get
            {
                return m_CmdStopAll;
            }
        }

        public static RoutedUICommand CmdStartAll
        {
            get
            {
                return m_CmdStartAll;
            }
        }

        public static RoutedUICommand CmdStart
        {
            get
            {
                return m_CmdStart;
            }
        }

        public static RoutedUICommand CmdDetails
        {
            get
            {
                return m_CmdDetails;
            }
        }

        public static RoutedUICommand CmdJobLog
        {
            get
            {
                return m_CmdJobLog;
            }
        }

        public static RoutedUICommand CmdSchedulerList
        {
            get
            {
                return m_CmdSchedulerList;
            }
        }

        public static RoutedUICommand CmdTraceStart
        {
            get
            {
                return m_CmdTraceStart;
            }
        }

        public static RoutedUICommand CmdAlerts
        {
            get
            {
                return m_CmdAlerts;
            }
        }

        /// <summary>
        /// The SQL start property is declared last although its field sits among the start
        /// commands; the order of declarations here has no effect on behaviour.
        /// </summary>
        public static RoutedUICommand CmdSQLStart
        {
            get
            {
                return m_CmdSQLStart;
            }
        }
    }
}
