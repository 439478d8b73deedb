/*
 * Chooses an icon DataTemplate for each rendered item by reading the status icon name from a
 * JobStatusItem and mapping it to one of eighteen template properties. The templates are assigned
 * from outside through the public setters and are only read back inside SelectTemplate, which WPF
 * calls for each item it renders. Names that match no case fall back to the schedule held
 * template, and items of any other type get null.
 */
using System.Windows;
using System.Windows.Controls;
using Microsoft.VisualBasic;

namespace SyncStatus
{
    /// <summary>
    /// Derives from DataTemplateSelector so that WPF controls accepting a template selector can
    /// call SelectTemplate on it.
    /// </summary>
    public class IconCellTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Each backing field stays null until its property setter runs. A null template returned
        /// from SelectTemplate means the matching item gets no icon template from this selector.
        /// </summary>
        private DataTemplate _ScheduleRunningIcon;

        private DataTemplate _ScheduleHeldIcon;

        private DataTemplate _ScheduleDoneIcon;

        private DataTemplate _ScheduleWaitingIcon;

        private DataTemplate _SQLRunningIcon;

        private DataTemplate _SQLHeldIcon;

        private DataTemplate _SQLCompleteIcon;

        private DataTemplate _SQLIcon;

        private DataTemplate _MonitorRunningIcon;

        private DataTemplate _MonitorHeldIcon;

        private DataTemplate _MonitorEndpointIcon;

        private DataTemplate _MonitorEndpointDisabledIcon;

        private DataTemplate _MonitorWaitingIcon;

        private DataTemplate _RelationRunningIcon;

        private DataTemplate _RelationDoneIcon;

        private DataTemplate _LogReceiverHeldIcon;

        private DataTemplate _LogReceiverIcon;

        private DataTemplate _LogReceiverBusyIcon;

        /// <summary>
        /// The container argument is not read; the choice depends only on the item.
        /// </summary>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Items that are not a JobStatusItem, including a null item, skip the lookup and go to
            // the else branch.
            if (item is ObleRen.JobStatusItem)
            {
                string statusString = ((ObleRen.JobStatusItem)item).StatusIconName;
                // Each case uses a var pattern with a when guard, so matching is plain string
                // equality: exact, case-sensitive and ordinal. For example, "SQLIcon" returns
                // SQLIcon, while "sqlicon" or "SQLIcon " with a trailing space matches no case and
                // falls to the default.
                switch (statusString)
                {
                    // The var pattern also matches a null StatusIconName, but every guard compares
                    // false against null, so a null name reaches the default branch.
                    case var @case when @case == "ScheduleRunningIcon":
                        {
                            return ScheduleRunningIcon;
                        }

                    case var case1 when case1 == "ScheduleHeldIcon":
                        {
                            return ScheduleHeldIcon;
                        }

                    case var case2 when case2 == "ScheduleDoneIcon":
                        {
                            return ScheduleDoneIcon;
                        }

                    case var case3 when case3 == "ScheduleWaitingIcon":
                        {
                            return ScheduleWaitingIcon;
                        }

                    case var case4 when case4 == "SQLRunningIcon":
                        {
                            return SQLRunningIcon;
                        }

                    case var case5 when case5 == "SQLHeldIcon":
                        {
                            return SQLHeldIcon;
                        }

                    case var case6 when case6 == "SQLCompleteIcon":
                        {
                            return SQLCompleteIcon;
                        }

                    case var case7 when case7 == "SQLIcon":
                        {
                            return SQLIcon;
                        }

                    case var case8 when case8 == "MonitorRunningIcon":
                        {
                            return MonitorRunningIcon;
                        }

                    case var case9 when case9 == "MonitorHeldIcon":
                        {
                            return MonitorHeldIcon;
                        }

                    // The monitor waiting case comes before the endpoint cases here, unlike the
                    // field order. Each guard tests a different literal, so case order does not
                    // change the result.
                    case var case10 when case10 == "MonitorWaitingIcon":
                        {
                            return MonitorWaitingIcon;
                        }

                    case var case11 when case11 == "MonitorEndpointIcon":
                        {
                            return MonitorEndpointIcon;
                        }

                    case var case12 when case12 == "MonitorEndpointDisabledIcon":
                        {
                            return MonitorEndpointDisabledIcon;
                        }

                    case var case13 when case13 == "RelationRunningIcon":
                        {
                            return RelationRunningIcon;
                        }

                    case var case14 when case14 == "RelationDoneIcon":
                        {
                            return RelationDoneIcon;
                        }

                    case var case15 when case15 == "LogReceiverHeldIcon":
                        {
                            return LogReceiverHeldIcon;
                        }

                    case var case16 when case16 == "LogReceiverIcon":
                        {
                            return LogReceiverIcon;
                        }

                    case var case17 when case17 == "LogReceiverBusyIcon":
                        {
                            return LogReceiverBusyIcon;
                        }

                    // Any unmatched name, including null, shows the schedule held template; if
                    // that property was never set, this returns null.
                    default:
                        {
                            return ScheduleHeldIcon;
                        }
                }
            }    // item is ObleRen.JobStatusItem

            else
            {
                // Returning null leaves the item without a template from this selector.
                return null;
            }
        }

        /// <summary>
        /// Each property is a plain get/set over its field with no change notification. Assigning a
        /// new template after items are shown does not by itself re-run SelectTemplate for them.
        /// </summary>
        public DataTemplate ScheduleRunningIcon
        {
            get
            {
                return _ScheduleRunningIcon;
            }
            set
            {
                _ScheduleRunningIcon = value;
            }
        }

        public DataTemplate ScheduleHeldIcon
        {
            get
            {
                return _ScheduleHeldIcon;
            }
            set
            {
                _ScheduleHeldIcon = value;
            }
        }

        public DataTemplate ScheduleDoneIcon
        {
            get
            {
                return _ScheduleDoneIcon;
            }
            set
            {
                _ScheduleDoneIcon = value;
            }
        }

        public DataTemplate ScheduleWaitingIcon
        {
            get
            {
                return _ScheduleWaitingIcon;
            }
            set
            {
                _ScheduleWaitingIcon = value;
            }
        }

        /// <summary>
        /// Property names match, one to one, the status strings they are chosen for. Adding a new
        /// status therefore means adding a field, a property and a case that uses the same literal.
        /// </summary>
        public DataTemplate SQLRunningIcon
        {
            get
            {
                return _SQLRunningIcon;
            }
            set
            {
                _SQLRunningIcon = value;
            }
        }

        public DataTemplate SQLHeldIcon
        {
            get
            {
                return _SQLHeldIcon;
            }
            set
            {
                _SQLHeldIcon = value;
            }
        }

        public DataTemplate SQLCompleteIcon
        {
            get
            {
                return _SQLCompleteIcon;
            }
            set
            {
                _SQLCompleteIcon = value;
            }
        }

        public DataTemplate SQLIcon
        {
            get
            {
                return _SQLIcon;
            }
            set
            {
                _SQLIcon = value;
            }
        }

        public DataTemplate MonitorRunningIcon
        {
            get
            {
                return _MonitorRunningIcon;
            }
            set
            {
                _MonitorRunningIcon = value;
            }
        }

        public DataTemplate MonitorHeldIcon
        {
            get
            {
                return _MonitorHeldIcon;
            }
            set
            {
                _MonitorHeldIcon = value;
            }
        }

        public DataTemplate MonitorEndpointIcon
        {
            get
            {
                return _MonitorEndpointIcon;
            }
            set
            {
                _MonitorEndpointIcon = value;
            }
        }

        /// <summary>
        /// This template is chosen only for the exact string "MonitorEndpointDisabledIcon"; the
        /// match is not a prefix match, so it never overlaps with "MonitorEndpointIcon".
        /// </summary>
        public DataTemplate MonitorEndpointDisabledIcon
        {
            get
            {
                return _MonitorEndpointDisabledIcon;
            }
            set
            {
                _MonitorEndpointDisabledIcon = value;
            }
        }

        public DataTemplate MonitorWaitingIcon
        {
            get
            {
                return _MonitorWaitingIcon;
            }
            set
            {
                _MonitorWaitingIcon = value;
            }
        }

        public DataTemplate RelationRunningIcon
        {
            get
            {
                return _RelationRunningIcon;
            }
            set
            {
                _RelationRunningIcon = value;
            }
        }

        public DataTemplate RelationDoneIcon
        {
            get
            {
                return _RelationDoneIcon;
            }
            set
            {
                _RelationDoneIcon = value;
            }
        }

        public DataTemplate LogReceiverHeldIcon
        {
            get
            {
                return _LogReceiverHeldIcon;
            }
            set
            {
                _LogReceiverHeldIcon = value;
            }
        }

        public DataTemplate LogReceiverIcon
        {
            get
            {
                return _LogReceiverIcon;
            }
            set
            {
                _LogReceiverIcon = value;
            }
        }

        /// <summary>
        /// Read only by the "LogReceiverBusyIcon" case. If this property is left unset, items with
        /// that status get a null template.
        /// </summary>
        public DataTemplate LogReceiverBusyIcon
        {
            get
            {
                return _LogReceiverBusyIcon;
            }
            set
            {
                _LogReceiverBusyIcon = value;
            }
        }
    }
}
