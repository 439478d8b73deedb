/*
 * Registers the given MELRADEXBase as the shared instance and republishes power-mode and
 * session-ending notifications from a SystemEventsHandlers object as this object's own events. The
 * constructor records the current LogTaskId, traces entry and DLL version, and publishes itself
 * through cServiceBus. It creates the handlers object last, so events start flowing only after the
 * rest of construction has succeeded.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.Win32;

// ReSharper disable once CheckNamespace
namespace RalveTec {
    public class ServiceBus {

        public delegate void SessionEndingEventHandler(
           SessionEndingEventArgs e);
        public event SessionEndingEventHandler SessionEnding;

        public delegate void PowerModeChangedEventHandler(
           PowerModeChangedEventArgs e);
        public event PowerModeChangedEventHandler PowerModeChanged;

        public DateTime LastSleepTime = LandaRia.MELRADEXBase.DBDateZero;
        public DateTime LastWakeTime = LandaRia.MELRADEXBase.DBDateZero;
        public string ServiceLogTaskId { get; set; } = null;

        private SystemEventsHandlers _m_SystemEventsHandlers;
        private SystemEventsHandlers m_SystemEventsHandlers {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _m_SystemEventsHandlers; }
            // Synchronized makes each assignment hold this object's lock. The previous handlers
            // object is unhooked and disposed before the new one is stored, so it can no longer
            // raise events into this object. Assigning null only unhooks and disposes.
            [System.Diagnostics.DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                // Unhook event
                if (m_SystemEventsHandlers != null) { /*TRACKINGCODESKIP*/
                    _m_SystemEventsHandlers.HiddenPowerModeChanged -= m_Hidden_HiddenPowerModeChanged;
                    _m_SystemEventsHandlers.HiddenSessionEnding -= m_Hidden_HiddenSessionEnding;
                    _m_SystemEventsHandlers.Dispose();
                }
                _m_SystemEventsHandlers = value;
                if (value != null) { /*TRACKINGCODESKIP*/
                    _m_SystemEventsHandlers.HiddenPowerModeChanged += m_Hidden_HiddenPowerModeChanged;
                    _m_SystemEventsHandlers.HiddenSessionEnding += m_Hidden_HiddenSessionEnding;
                }
            }
        }

        public static int DefaultBufferedLinesMax = 30;
        
        private const string ModuleName = @"ServiceBus";
        
        public ServiceBus(LandaRia.MELRADEXBase clsMELRADEX) { // SubNew
            // Runs before the try. Because the cMELRADEX setter keeps an existing instance and
            // only logs a different one, this object may end up using an earlier MELRADEXBase than
            // clsMELRADEX.
            MELRADEXBaseSource.cMELRADEX = clsMELRADEX;
            var InstCnt = 0;

            try { // with any exceptions, attach extended information and rethrow
                ServiceLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
                InstCnt = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(@"ServiceBus.New", LandaRia.MELRADEXBase.EnterExitTraceLevels.Typical);
                MELRADEXBaseSource.cMELRADEX.TraceDLLVersion();

                // Every construction overwrites this, so cServiceBus returns the most recently
                // constructed instance.
                _cServiceBus = this;

                m_SystemEventsHandlers = new SystemEventsHandlers();
            }
            catch (Exception ex) {
                // The error details are attached first, and then the original exception is
                // rethrown. MELRADEXExit in the finally block always pairs with the Enter, and
                // receives 0 if MELRADEXEnter itself failed.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(InstCnt);
            }
        }

        public static ServiceBus cServiceBus {
            get {
                return _cServiceBus;
            }
        }
        private static ServiceBus _cServiceBus;

        private void m_Hidden_HiddenPowerModeChanged(PowerModeChangedEventArgs e) {
            // The event is read once into a local and raised with ?.; if nothing has subscribed,
            // the notification is dropped.
            var ptrPowerModeChanged = PowerModeChanged;
            ptrPowerModeChanged?.Invoke(e);
        }
        private void m_Hidden_HiddenSessionEnding(SessionEndingEventArgs e) {
            var ptrSessionEnding = SessionEnding;
            ptrSessionEnding?.Invoke(e);
        }
        
    }
}
