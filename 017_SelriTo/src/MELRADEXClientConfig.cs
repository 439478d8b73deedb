/*
 * Stores the process-wide collaborators in ClientConfigGlobals and then offers three services:
 * refreshing the shared server list and showing the connection dialog, queuing tray balloon tips,
 * and setting window icons. DisplayBalloonTip adds or refreshes entries in m_BalloonTips and
 * enables a one-second timer. m_Timer_Elapsed prunes expired entries, merges up to two of the
 * soonest-expiring texts into one balloon shown on the dispatcher thread, and re-enables itself
 * while entries remain. Both sides lock the list and share m_BalloonTipsChanged, so a balloon is
 * only re-shown after a change. The constructor must run first, since the other members read the
 * globals and the timer it sets.
 */
#nullable disable warnings
#nullable restore annotations

using ValriRiaLib;
using SPIComServiceSetLib;
using LandaRia;
using ElvaVo;
using GalbeTec;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Timers;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Media;
using System.Windows.Threading;
using static ElvaVo.MFTEnums;
using Timer = System.Timers.Timer;
using Application = System.Windows.Application;

namespace SelriTo
{
    public class MELRADEXClientConfig : IDisposable
    {
        private const string ModuleName = "MELRADEXClientConfig";

        #region Private Non-Static Properties
        /// <summary>
        /// Backing store for ClientAppIcon, which ConfigureConnections assigns to the server edit
        /// dialog.
        /// </summary>
        private ImageSource m_ClientAppIcon;
        /// <summary>
        /// Tray icon that merged balloon tips are shown on; when it is null, tips are still queued
        /// and expired but never shown.
        /// </summary>
        private NotifyIcon m_NotifyIcon;
        /// <summary>
        /// Dispatcher of the UI thread. Balloon display and LoadServersList are marshalled through
        /// it, because System.Timers.Timer raises Elapsed on a thread-pool thread.
        /// </summary>
        private Dispatcher m_Dispatcher;

        private List<ComServiceItem> m_AgentsAdded = new List<ComServiceItem>();

        /// <summary>
        /// Pending balloon tips. The list is also the lock object shared by DisplayBalloonTip, the
        /// timer handler and its finally block.
        /// </summary>
        private List<BalloonTip> m_BalloonTips = new List<BalloonTip>();
        /// <summary>
        /// Set whenever a tip is added, refreshed or removed. The timer handler clears it on each
        /// check and only shows a balloon when it was set.
        /// </summary>
        private bool m_BalloonTipsChanged;

        /// <summary>
        /// Cache for HelpNameSpace; null until the first read.
        /// </summary>
        private string _HelpNameSpace = null;
        #endregion Private Non-Static Properties

        #region Constructor, Public New(), and HelpNameSpace

        /// <summary>
        /// The globals and fields are assigned before the try, so they hold even if tracing or
        /// timer creation fails. The timer is created disabled, and only DisplayBalloonTip first
        /// enables it. Assigning m_Timer goes through its property setter, which hooks Elapsed.
        /// </summary>
        public MELRADEXClientConfig(MELRADEXBase clMELRADEX, ComServiceSet clServiceSet, WPFTheme clWPFThemes,
            System.Collections.ObjectModel.ObservableCollection<SchedulerServiceItem> colServers,
            NotifyIcon NotifyIcon, Dispatcher Dispatcher, ImageSource ClientAppIcon)
        {
            MELRADEXBaseSource.cMELRADEX = clMELRADEX;
            ClientConfigGlobals.ServiceSet = clServiceSet;
            ClientConfigGlobals.g_WPFThemes = clWPFThemes;
            ClientConfigGlobals.g_Servers = colServers;
            ClientConfigGlobals.g_ClientConfig = this;
            m_NotifyIcon = NotifyIcon;
            m_Dispatcher = Dispatcher;
            this.ClientAppIcon = ClientAppIcon;

            // Starts at 0 so the finally block has a defined value to pass to MELRADEXExit even
            // when MELRADEXEnter throws.
            var EnterTraceLevel = 0;

            try
            {
                EnterTraceLevel = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.New", MELRADEXBase.EnterExitTraceLevels.Full);
                MELRADEXBaseSource.cMELRADEX.TraceDLLVersion();

                m_Timer = new Timer(1000.0);
                m_Timer.Enabled = false;
            }
            catch (Exception ex)
            {
                // Errors are reported and swallowed here, so the constructor still returns
                // normally.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
            }


        }

        /// <summary>
        /// Resolves the help file path once and caches it. It first tries a per-language subfolder;
        /// for example, with UI culture fr-FR and product name Prod this gives AppPath +
        /// "fr\Prod.fr.chm". If that file does not exist, it falls back to AppPath + "Prod.chm",
        /// and that fallback is not checked for existence.
        /// </summary>
        public string HelpNameSpace
        {
            get
            {
                if (_HelpNameSpace is null)
                {
                    string uiLanguageName = Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower();
                    _HelpNameSpace = MELRADEXBaseSource.AppPath + uiLanguageName + @"\" + MELRADEXBaseSource.cMELRADEX.ProductName + "." + uiLanguageName + ".chm";

                    if (!File.Exists(_HelpNameSpace))
                        _HelpNameSpace = MELRADEXBaseSource.AppPath + MELRADEXBaseSource.cMELRADEX.ProductName + ".chm";
                }

                return _HelpNameSpace;
            }
        }
        #endregion Constructor, Public New(), and HelpNameSpace

        #region Form Control Methods

        public ImageSource ClientAppIcon
        {
            get => m_ClientAppIcon;
            set => m_ClientAppIcon = value;
        }

        /// <summary>
        /// Gather all the servers, populate servers list with them, then show the server edit page.
        /// </summary>
        /// <exception cref="MELRADEXException"></exception>
        public void ConfigureConnections()
        {
            int EnterTraceLevel = 0;

            try
            {
                EnterTraceLevel = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.ConfigureConnections", MELRADEXBase.EnterExitTraceLevels.Full);

                // Refreshes g_Servers before the dialog is built so that the dialog opens on the
                // current list.
                LoadServersList();

                // The dialog is reachable through the global only while ShowDialog runs. The
                // finally block resets it to null whether the dialog closes normally or an error
                // occurs.
                ClientConfigGlobals.g_frmServerEdit = new ServerEdit();
                ClientConfigGlobals.g_frmServerEdit.Owner = Application.Current.MainWindow;
                ClientConfigGlobals.g_frmServerEdit.Icon = ClientAppIcon;
                ClientConfigGlobals.g_frmServerEdit.tbCustomizable.Text = CustomTextBlockContent();
                // For the two hub product ids the scheduler checkbox is hidden. This matches
                // LoadServersList, which for those products lists only hub-only service configs.
                if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SSHubx64 ||
                    ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SSHubx86)
                {
                    ClientConfigGlobals.g_frmServerEdit.chkScheduler.Visibility =
                        Visibility.Collapsed;
                }

                // Blocks until the user closes the dialog.
                ClientConfigGlobals.g_frmServerEdit.ShowDialog();
            }
            catch (MELRADEXException ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                // MELRADEXException propagates to the caller; any other exception is only reported
                // and swallowed.
                throw;
            }

            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }

            finally
            {
                ClientConfigGlobals.g_frmServerEdit = null;
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
            }
        }

        /// <summary>
        /// Builds the explanatory text for the dialog from the program id. SyncRpt64 and SyncView
        /// get message 5710 or 5712 plus a sentence chosen by IsMFT. SyncServ64 gets message 6718
        /// for hub products, and otherwise 5713 followed by 5711. Errors are rethrown, so in
        /// ConfigureConnections they reach the caller only if they are MELRADEXException.
        /// </summary>
        private string CustomTextBlockContent()
        {
            string CustomText = null;
            var EnterTraceLevel = 0;

            // Set to empty so that program ids with no case return "" rather than null.
            CustomText = "";

            try
            {
                EnterTraceLevel = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.CustomTextBlockContent", MELRADEXBase.EnterExitTraceLevels.Full);

                switch (MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId)
                {
                    case MELRADEXBase.MELRADEXProgramIds.SyncRpt64:
                        {
                            CustomText = MELRADEXBaseSource.MELRADEX_Msg(5710);
                            if (MELRADEXBaseSource.cMELRADEX.IsMFT)
                                CustomText += "These machines must be running a MFT Hub service. ";
                            else
                                CustomText += "These machines must be running a BravaDor SureSync Scheduler. ";

                            break;
                        }

                    case MELRADEXBase.MELRADEXProgramIds.SyncView:
                        {
                            CustomText = MELRADEXBaseSource.MELRADEX_Msg(5712);
                            if (MELRADEXBaseSource.cMELRADEX.IsMFT)
                                CustomText += "These machines must be running a MFT Hub service. ";
                            else
                                CustomText += "These machines must be running a BravaDor SureSync Scheduler. ";

                            break;
                        }

                    case MELRADEXBase.MELRADEXProgramIds.SyncServ64:
                        {
                            if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SSHubx64 ||
                                ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SSHubx86)
                            {
                                // Returns from inside the try block; the finally block still
                                // records the trace exit.
                                return MELRADEXBaseSource.MELRADEX_Msg(6718);
                            }

                            else

                            {
                                CustomText = MELRADEXBaseSource.MELRADEX_Msg(5713) +
                                             MELRADEXBaseSource.MELRADEX_Msg(5711);
                            }

                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
            }

            return CustomText;
        }

        /// <summary>
        /// Queues a tip rather than showing it; the timer handler does the display. AffectedFile is
        /// upper-cased, so file matching ignores case. A null AffectedFile throws at
        /// ToUpperInvariant, and the catch block only logs it.
        /// </summary>
        public void DisplayBalloonTip(string TipText, int DisplayDuration = 0, string TipTitle = "",
                                      ToolTipIcon TipIcon = ToolTipIcon.None,
                                      BalloonTip.TipTypes TipType = BalloonTip.TipTypes.Info, string AffectedFile = "")

        {
            var EnterTraceLevel = 0;

            try
            {
                EnterTraceLevel = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.DisplayBalloonTip", MELRADEXBase.EnterExitTraceLevels.Full);

                var t1 = new BalloonTip();
                t1.TipType = TipType;
                t1.AffectedFile = AffectedFile.ToUpperInvariant();
                t1.DisplayDuration = DisplayDuration;

                // A duration of 0 means the default of 4 seconds. Negative values are kept as
                // given.
                if (t1.DisplayDuration == 0)
                {
                    t1.DisplayDuration = 4;
                }

                // The expiry is the duration plus one second from now, in UTC. For example, the
                // default of 4 gives now + 5 s.
                t1.TipExpires = DateTime.UtcNow.AddSeconds(t1.DisplayDuration + 1);

                t1.TipIcon = TipIcon;
                t1.TipText = TipText;
                t1.TipTitle = TipTitle;

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(
                        $"DisplayDuration={t1.DisplayDuration}, TipText={TipText}, AffectedFile={AffectedFile}");
                }

                lock (m_BalloonTips)
                {
                    var IsNew = true;
                    // Scans from newest to oldest, and the first match wins. The existing entry
                    // decides the rule: if it has a file, a matching file overwrites its expiry,
                    // icon, text, title and type. If it has no file, an identical TipText only
                    // extends its expiry.
                    for (int i1 = m_BalloonTips.Count - 1; i1 >= 0; i1 += -1)
                    {
                        if ((m_BalloonTips[i1].AffectedFile ?? "") != "")
                        {
                            // check if this item matches AffectedFile.
                            if (m_BalloonTips[i1].AffectedFile == t1.AffectedFile)
                            {
                                // existing file updated. 
                                m_BalloonTips[i1].TipExpires = t1.TipExpires;
                                m_BalloonTips[i1].TipIcon = t1.TipIcon;
                                m_BalloonTips[i1].TipText = t1.TipText;
                                m_BalloonTips[i1].TipTitle = t1.TipTitle;
                                m_BalloonTips[i1].TipType = t1.TipType;
                                IsNew = false;
                                break;
                            }
                        }
                        else
                        {
                            if (m_BalloonTips[i1].TipText == t1.TipText)
                            {
                                m_BalloonTips[i1].TipExpires = t1.TipExpires;
                                IsNew = false;
                                break;
                            }
                        }
                    }

                    if (IsNew)
                    {
                        m_BalloonTips.Add(t1);
                    }

                    // The timer is enabled and the flag set inside the lock, so the next tick sees
                    // the new or refreshed entry.
                    m_Timer.Enabled = true;
                    m_BalloonTipsChanged = true;
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false,
                                                 MELRADEXBase.EventSeverity.ssEvSevAll,
                                                 MELRADEXBase.EventCategory.ssEvCatAll, ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
            }
        }

        private bool disposedValue;

        /// <summary>
        /// disposedValue is set even when disposing is false. Setting m_Timer to null goes through
        /// the setter, which unhooks Elapsed from the disposed timer.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            var EnterTraceLevel = 0;

            if (!disposedValue)
            {
                if (disposing)
                {
                    try
                    {
                        EnterTraceLevel = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.Dispose", MELRADEXBase.EnterExitTraceLevels.Full);

                        if (m_Timer is not null)
                        {
                            m_Timer.Enabled = false;
                            m_Timer.Dispose();
                            m_Timer = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                    }
                    finally
                    {
                        MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
                    }
                }
            }

            disposedValue = true;
        }

        public void Dispose()

        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }


        /// <summary>
        /// Backing field for m_Timer; assign through the property so the Elapsed hookup stays
        /// correct.
        /// </summary>
        private Timer _m_Timer;

        /// <summary>
        /// The setter unhooks the old timer's Elapsed and hooks the new one, so only the current
        /// timer drives m_Timer_Elapsed. MethodImplOptions.Synchronized makes the swap lock on this
        /// instance.
        /// </summary>
        private Timer m_Timer
        {
            [DebuggerNonUserCode()]
            get { return _m_Timer; }
            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_m_Timer is not null)
                {
                    _m_Timer.Elapsed -= m_Timer_Elapsed;
                }

                _m_Timer = value;
                if (value is not null)
                {
                    _m_Timer.Elapsed += m_Timer_Elapsed;
                }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread. It disables the timer first so that no further ticks fire
        /// while it works. The finally block turns the timer back on whenever tips remain,
        /// including after the early returns and after errors.
        /// </summary>
        private void m_Timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            var EnterTraceLevel = 0;
            DateTime MaxExpiration;
            DateTime Now;
            string DisplayTitle = "";
            int DisplayCount = 0;
            StringBuilder DisplayText = new StringBuilder(1024);
            ToolTipIcon DisplayIcon = ToolTipIcon.None;
            // Balloon timeout in milliseconds, used when the shown tips have already expired.
            int TipDuration = 1000;
            NotifyIcon LocalNotifyIcon;

            try
            {
                EnterTraceLevel = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.m_Timer_Elapsed", MELRADEXBase.EnterExitTraceLevels.Full);
                m_Timer.Enabled = false;

                if (MELRADEXBaseSource.cMELRADEX.MELRADEX_TerminateProgram)
                {
                    return;
                }

                // DBDateZero marks that no expiry has been taken from a shown tip; if it is still
                // unchanged after the merge, nothing is displayed.
                MaxExpiration = MELRADEXBase.DBDateZero;
                Now = DateTime.UtcNow;

                lock (m_BalloonTips)
                {
                    // Iterates backwards so that RemoveAt does not shift entries that are still to
                    // be visited.
                    for (int i1 = m_BalloonTips.Count - 1; i1 >= 0; i1 += -1)
                    {
                        if (m_BalloonTips[i1].TipExpires < Now)
                        {
                            if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(
                                    $"Removing expired TipText={m_BalloonTips[i1].TipText}");
                            }

                            m_BalloonTips.RemoveAt(i1);
                            m_BalloonTipsChanged = true;
                        }
                    }

                    // Skips display when nothing is pending or nothing changed since the last
                    // balloon, so an unchanged balloon is not re-shown every second.
                    if (m_BalloonTips.Count == 0 || !m_BalloonTipsChanged)
                    {
                        m_BalloonTipsChanged = false;
                        return;
                    }

                    m_BalloonTipsChanged = false;
                    // The list is copied in order of expiry, soonest first, so the tips that
                    // expire first are the ones shown.
                    var Sorted = m_BalloonTips.OrderBy(t => t.TipExpires).ToList();

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        var wb = new StringBuilder(4096);
                        wb.AppendFormat("BalloonTips.Count={0:n0}", Sorted.Count);
                        foreach (var tt in Sorted)
                        {
                            wb.Append(Environment.NewLine);
                            wb.AppendFormat("BalloonTip TipText={0}", tt.TipText);
                            wb.Append(Environment.NewLine);
                            wb.AppendFormat("    DisplayDuration={0:n1}secs", tt.DisplayDuration);
                            wb.AppendFormat(", TipExpires.ToLocalTime={0:HH:mm:ss}", tt.TipExpires.ToLocalTime());
                            wb.AppendFormat(", AffectedFile={0}", tt.AffectedFile);

                            wb.Append(Environment.NewLine);
                            wb.AppendFormat("    TipType={0}", tt.TipType);
                            wb.AppendFormat(", TipTitle={0}", tt.TipTitle);
                        }

                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(wb.ToString());
                    }

                    DisplayCount = 0;
                    // The merge takes at most two tips, joined with CRLF. A second tip is dropped
                    // if the running length plus its text exceeds 253; for example, 200 + 60 = 260
                    // stops the merge. The icon is the highest ToolTipIcon value seen (None < Info
                    // < Warning < Error). The title is the first tip's title, replaced only by a
                    // later non-empty title with a higher icon, or when the title so far is empty.
                    foreach (var tt in Sorted)
                    {
                        if (DisplayCount >= 2)
                        {
                            break;
                        }

                        if (DisplayText.Length > 0)
                        {
                            if (DisplayText.Length + tt.TipText.Length > 253)
                            {
                                break;
                            }

                            DisplayText.Append("\r\n");
                        }

                        DisplayText.Append(tt.TipText);
                        DisplayCount += 1;

                        if (tt.TipIcon > DisplayIcon && tt.TipTitle.Length > 0 ||
                            (DisplayTitle ?? "") == "")
                        {
                            DisplayTitle = tt.TipTitle;
                        }

                        if (tt.TipIcon > DisplayIcon)
                        {
                            DisplayIcon = tt.TipIcon;
                        }

                        if (tt.TipExpires > MaxExpiration)
                        {
                            MaxExpiration = tt.TipExpires;
                        }
                    }
                }

                if (MaxExpiration == MELRADEXBase.DBDateZero)
                {
                    return;
                }

                // The length check above only applies from the second tip on, so a single long tip
                // can exceed 255 characters and is truncated here.
                if (DisplayText.Length > 255)
                {
                    DisplayText.Length = 255;
                }

                TipDuration = 1000;

                // The timeout runs until the latest of the shown tips expires. For example, an
                // expiry 4.2 s away gives 4200 ms; otherwise the default of 1000 stays.
                if (MaxExpiration > Now)
                {
                    TipDuration = Convert.ToInt32((MaxExpiration - Now).TotalMilliseconds);
                }

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
                        "ShowBalloonTip tipIcon={0}, timeout={1}, tipTitle={2}\r\nDisplayText={3}",
                        DisplayIcon.ToString(), TipDuration, DisplayTitle, DisplayText.ToString()));
                }

                // The icon reference is copied to a local for the lambda. Invoke runs the call
                // synchronously on the UI thread, so this handler waits until the balloon call
                // returns.
                if (null != m_NotifyIcon)
                {
                    LocalNotifyIcon = m_NotifyIcon;
                    m_Dispatcher.Invoke(new Action(() =>
                    {
                        LocalNotifyIcon.ShowBalloonTip(TipDuration, DisplayTitle, DisplayText.ToString(),
                                                       DisplayIcon);
                    }));
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
            }
            finally
            {
                // Takes the same lock that DisplayBalloonTip uses, so a tip added during this tick
                // is not missed when deciding whether to keep ticking.
                lock (m_BalloonTips)
                {
                    if (m_BalloonTips.Count > 0)
                    {
                        m_Timer.Enabled = true;
                    }
                }

                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
            }
        }

        /// <summary>
        /// Applies the icon only to windows that are open at the time of the call; windows opened
        /// later keep their own icon. Errors are logged and not rethrown.
        /// </summary>
        public void SetFormsIcons(ImageSource FormIcon)
        {
            var EnterTraceLevel = 0;

            try
            {
                EnterTraceLevel = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.SetFormsIcons", MELRADEXBase.EnterExitTraceLevels.Full);

                foreach (Window oWindow in Application.Current.Windows)
                {
                    oWindow.Icon = FormIcon;
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false,
                                                 MELRADEXBase.EventSeverity.ssEvSevAll,
                                                 MELRADEXBase.EventCategory.ssEvCatAll, ex);
            }

            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
            }
        }
        #endregion Form Control Methods

        public void LoadServersList()
        {
            // When called off the UI thread, the method queues itself through BeginInvoke and
            // returns at once, so g_Servers is not yet updated when the call returns.
            if (!this.m_Dispatcher.CheckAccess())
            {
                this.m_Dispatcher.BeginInvoke(new Action(() => { LoadServersList(); }));
                return;
            }

            var EnterTraceLevel = 0;

            try
            {
                EnterTraceLevel =
                    MELRADEXBaseSource.cMELRADEX.MELRADEXEnter($"{ModuleName}.LoadServersList", MELRADEXBase.EnterExitTraceLevels.Full);

                // Works on a copy of the current list. Existing entries are kept even if they no
                // longer appear in the service configs, and only new computers are added.
                var OriginalList = new List<SchedulerServiceItem>(ClientConfigGlobals.g_Servers);

                foreach (ServiceConfig ConfigItem in ClientConfigGlobals.ServiceSet.clsValriRia.ServiceConfigList())
                {
                    // This reduces to: include a config if it has scfHubOnly, or if the product is
                    // not a hub and the config has scfScheduler. For a hub product, a config with
                    // only scfScheduler is excluded, because the two scheduler tests then
                    // contradict each other.
                    if (((ClientConfigGlobals.ServiceSet.clsValriRia.ProductId != MELRADEXBase.ProductIds.SSHubx64 &&
                          ClientConfigGlobals.ServiceSet.clsValriRia.ProductId != MELRADEXBase.ProductIds.SSHubx86) ||
                         ((int)ConfigItem.Flags & (int)Server_ServiceConfigsFlags.scfScheduler) == 0) &&
                        ((int)ConfigItem.Flags & (int)Server_ServiceConfigsFlags.scfScheduler) != 0 ||
                        ((int)ConfigItem.Flags & (int)Server_ServiceConfigsFlags.scfHubOnly) != 0)
                    {
                        // Select yields true for each match, and FirstOrDefault gives false when
                        // there is none, so this means no listed server already has this
                        // upper-cased computer name. OriginalList grows inside the loop, so a name
                        // repeated in the configs is added only once.
                        if (OriginalList.Where(a => a.ComService.MachineName.ComputerNameUpper ==
                                                    ConfigItem.ComputerName.ToUpperInvariant()).Select(
                                a => true).FirstOrDefault() == false)
                        {
                            // Obtains the agent item for this computer from the service set,
                            // flagged as just created, and pairs it with the config in a new list
                            // entry.
                            var newAgentItem = ClientConfigGlobals.ServiceSet.FindOrCreateServiceItem(
                                ConfigItem.ComputerName, Server_ServiceConfigsFlags.scfJustCreated, "",
                                AgentConfig_Flags.acfJob_Remote);

                            OriginalList.Add(new SchedulerServiceItem(ConfigItem, newAgentItem));
                        }
                    }
                }

                // The order comes from SchedulerServiceItem's own comparison.
                OriginalList.Sort();

                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(
                        $"Clearing g_Servers of {ClientConfigGlobals.g_Servers.Count:n0} items. ");
                }

                // Clearing and refilling keeps the same ObservableCollection instance that the
                // constructor stored, so views bound to it see a Reset followed by one Add per
                // item instead of losing their source.
                ClientConfigGlobals.g_Servers.Clear();
                foreach (var serviceItem in OriginalList)
                {
                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Adding to g_Servers: " + serviceItem);
                    }

                    ClientConfigGlobals.g_Servers.Add(serviceItem);
                }
            }
            catch (Exception ex)
            {
                // Errors are reported and rethrown. When this runs inside ConfigureConnections, a
                // non-MELRADEXException is then swallowed there and the dialog is not shown.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EnterTraceLevel);
            }
        }
    }
}
