/*
 * Routes service-bus calls and subscription callbacks to handlers that the hosting process
 * registers in static delegate properties, and watches Windows power and session events.
 * MELRADEXJrnlBus and MELRADEXStatusBus each expose one shared instance that implements a callback
 * interface. Their static methods forward outgoing requests, and their instance methods forward
 * incoming callbacks. Most forwarders clone the message, pass the copy to the matching ptr
 * delegate, and then put back the shared LogTaskId the handler may have changed.
 * SystemEventsHandlers records wake and sleep times on ServiceBus.cServiceBus and re-raises
 * selected events through its own one-argument events.
 */
using System;
using System.Collections.Generic;
using ZendaTec;
using LandaRia;

namespace RalveTec {
    // Callback interface for Journal subscription
    #region MELRADEXJrnlBus

    /// <summary>
    /// A class that provides an interface to the MELRADEX Jrnl service bus.
    /// </summary>
    public class MELRADEXJrnlBus : ZendaTec.ISPIFileJrnlCallback {
        /// <summary>
        /// Returns the single instance created when the type is initialised, so every caller
        /// receives the same callback object.
        /// </summary>
        public static MELRADEXJrnlBus CallbackJrnl {
            get { return _CallbackJrnl; }
        }
        /// <summary>
        /// Created once by the static initializer and never reassigned here.
        /// </summary>
        private static MELRADEXJrnlBus _CallbackJrnl = new MELRADEXJrnlBus();


        // Delegates for static pointers to static functions followed by their static pointers
        public delegate void ExchangeLockListsDelegate(LockList LockList);
        /// <summary>
        /// Each ptr property starts as null and must be assigned by the host before its forwarding
        /// method runs, because the forwarders invoke it directly without a null check.
        /// </summary>
        public static ExchangeLockListsDelegate ptrExchangeLockLists { get; set; } = null;

        /// <summary>
        /// Both ExecuteRequest and CallbackExecuteRequest dispatch through this delegate, so one
        /// registration serves outgoing and incoming paths alike.
        /// </summary>
        public delegate MELRADEXExceptionData ExecuteRequestDelegate(RequestTrace Request);
        public static ExecuteRequestDelegate ptrExecuteRequest { get; set; } = null;

        /// <summary>
        /// The status returned by the registered handler is passed back to the caller unchanged.
        /// </summary>
        public delegate ZendaTec.JrnlServiceStatus GetServiceStatusDelegate(Guid JobId, int ProgramType, string RequestorMachine, string ClientVersionString, int ClientFlags);
        public static GetServiceStatusDelegate ptrGetServiceStatus { get; set; } = null;

        /// <summary>
        /// Both QueueRequest and CallbackQueueRequest use this delegate, but only QueueRequest sets
        /// ViaServiceBus on the copy.
        /// </summary>
        public delegate MELRADEXExceptionData QueueRequestDelegate(RequestMonitor Request);
        public static QueueRequestDelegate ptrQueueRequest { get; set; } = null;


        /// <summary>
        /// Shared by the static LockList method and the instance CallbackLockList, so both reach
        /// the same handler.
        /// </summary>
        public delegate void CallbackLockListDelegate(LockList LockList);
        public static CallbackLockListDelegate ptrCallbackLockList { get; set; } = null;

        /// <summary>
        /// The handler's bool result becomes the return value of MonitorEvents and
        /// CallbackMonitorEvents.
        /// </summary>
        public delegate bool CallbackMonitorEventsDelegate(ResponseMonitorEvents ResponseMon);
        public static CallbackMonitorEventsDelegate ptrCallbackMonitorEvents { get; set; } = null;

        public delegate void CallbackQueryJournalDelegate(ResponseQueryJournal ResponseQuery);
        public static CallbackQueryJournalDelegate ptrCallbackQueryJournal { get; set; } = null;

        public delegate void CallbackResponseDelegate(ResponseToRequest ResponseReq);
        public static CallbackResponseDelegate ptrCallbackResponse { get; set; } = null;


        /// <summary>
        /// This is the only Journal delegate whose forwarder checks for null first, so leaving it
        /// unset is allowed.
        /// </summary>
        public delegate System.ServiceModel.OperationContext GetServiceOperationContextDelegate(string MachineName);
        public static GetServiceOperationContextDelegate ptrGetJournalOperationContext {
            get; set;
        } = null;

        /// <summary>
        /// The property comes before its delegate type, which C# permits because member order
        /// inside a class does not matter.
        /// </summary>
        public static ReleaseDestinationFileLockDelegate ptrReleaseDestinationFileLock { get; set; } = null;
        public delegate void ReleaseDestinationFileLockDelegate(string FullPathUpper);

        // These are static methods and call the corresponding static function via the saved Ptr delegate.
        // These pointer values are only valid on the local machine that has this DLL loaded, i.e., in the memory of the local services or programs.
        public static void ExchangeLockLists(LockList LockList) {
            // LogTaskId lives on the shared MELRADEXBaseSource.cMELRADEX object, so it is saved
            // here and written back after the handler returns. This keeps the caller's value if
            // the handler changes it.
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // The caller's RequestId is read before cloning and written onto the copy. This way
            // the forwarded copy carries the caller's id whatever Clone does with that field.
            var SaveId = LockList.RequestId;
            LockList ClonedList = LockList.Clone();
            ClonedList.RequestId = SaveId;
            ClonedList.ViaServiceBus = true;                // Set this flag so we'll create our unique request Id on the ServiceBus, not the client.
            // The handler receives only the clone, so changes it makes never reach the caller's
            // LockList.
            ptrExchangeLockLists(ClonedList);
            // There is no try/finally, so if the handler throws, the exception propagates and
            // LogTaskId stays as the handler left it.
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Same steps as ExchangeLockLists, but without setting ViaServiceBus. The handler's
        /// MELRADEXExceptionData is returned as is.
        /// </summary>
        public static MELRADEXExceptionData ExecuteRequest(RequestTrace Request) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = Request.RequestId;
            RequestTrace ClonedRequest = Request.Clone();
            ClonedRequest.RequestId = SaveId;
            MELRADEXExceptionData ExcReply = ptrExecuteRequest(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// Nothing is cloned because every argument is a Guid, an int or an immutable string, so
        /// the handler cannot change the caller's data.
        /// </summary>
        public static ZendaTec.JrnlServiceStatus GetServiceStatus(Guid JobId, int ProgramType, string RequestorMachine, string ClientVersionString, int ClientFlags) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ZendaTec.JrnlServiceStatus ServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ServiceStatus;
        }

        /// <summary>
        /// Unlike ExecuteRequest, this method does not save and restore RequestId, so the copy
        /// carries whatever Clone produced.
        /// </summary>
        public static MELRADEXExceptionData QueueRequest(RequestMonitor Request) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            RequestMonitor ClonedRequest = Request.Clone();
            ClonedRequest.ViaServiceBus = true;     // We set this so the Journal service when receiving the request knows not to generate the output filename.  We don't want the client specifying that.
            MELRADEXExceptionData ExcReply = ptrQueueRequest(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// A direct pass-through with no clone and no LogTaskId save. The path is handed over
        /// exactly as given, with no case conversion here.
        /// </summary>
        public static void ReleaseDestinationFileLock(string FullPathUpper) {
            ptrReleaseDestinationFileLock(FullPathUpper);
        }

        /// <summary>
        /// This is an outgoing static method, yet it dispatches to the callback delegate
        /// ptrCallbackQueryJournal, the same one CallbackQueryJournal uses.
        /// </summary>
        public static void QueryMonitor(ResponseQueryJournal response) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ResponseQueryJournal ClonedQuery = response.Clone();
            ptrCallbackQueryJournal(ClonedQuery);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Forwards a clone to ptrCallbackResponse without restoring RequestId, like QueryMonitor.
        /// </summary>
        public static void Response(ResponseToRequest response) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ResponseToRequest ClonedResponse = response.Clone();
            ptrCallbackResponse(ClonedResponse);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Returns whatever the monitor-events handler returns; the bool is not interpreted here.
        /// </summary>
        public static bool MonitorEvents(ResponseMonitorEvents Events) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = Events.RequestId;
            ResponseMonitorEvents ClonedEvents = Events.Clone();
            ClonedEvents.RequestId = SaveId;
            bool ReplyBool = ptrCallbackMonitorEvents(ClonedEvents);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ReplyBool;
        }

        /// <summary>
        /// The method shares its name with the LockList type, so inside the class the parameter
        /// type resolves by context. It does the same work as CallbackLockList.
        /// </summary>
        public static void LockList(LockList List) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = List.RequestId;
            LockList ClonedList = List.Clone();
            ClonedList.RequestId = SaveId;
            ptrCallbackLockList(ClonedList);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Interface callback. Clones the list, keeps its RequestId and hands it to
        /// ptrCallbackLockList, keeping the caller's LogTaskId.
        /// </summary>
        public void CallbackLockList(LockList LockList) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = LockList.RequestId;
            LockList ClonedList = LockList.Clone();
            ClonedList.RequestId = SaveId;
            ptrCallbackLockList(ClonedList);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Interface counterpart of MonitorEvents, with identical cloning and the same bool
        /// pass-through.
        /// </summary>
        public bool CallbackMonitorEvents(ResponseMonitorEvents ResponseMon) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = ResponseMon.RequestId;
            ResponseMonitorEvents ClonedEvents = ResponseMon.Clone();
            ClonedEvents.RequestId = SaveId;
            bool ReplyBool = ptrCallbackMonitorEvents(ClonedEvents);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ReplyBool;
        }

        /// <summary>
        /// Clones the query response and forwards it. RequestId is not carried over explicitly.
        /// </summary>
        public void CallbackQueryJournal(ResponseQueryJournal ResponseQuery) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ResponseQueryJournal ClonedQuery = ResponseQuery.Clone();
            ptrCallbackQueryJournal(ClonedQuery);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Clones the response and forwards it, with the same LogTaskId save and restore as the
        /// other callbacks.
        /// </summary>
        public void CallbackResponse(ResponseToRequest ResponseReq) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ResponseToRequest ClonedResponse = ResponseReq.Clone();
            ptrCallbackResponse(ClonedResponse);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }


        /// <summary>
        /// The WithReply variants run the plain callback and return null, so a caller must not read
        /// meaning into the returned string.
        /// </summary>
        public string CallbackLockListWithReply(LockList LockList) {
            CallbackLockList(LockList);
            return null;
        }

        public string CallbackQueryJournalWithReply(ResponseQueryJournal ResponseQuery) {
            CallbackQueryJournal(ResponseQuery);
            return null;
        }

        public string CallbackResponseWithReply(ResponseToRequest ResponseReq) {
            CallbackResponse(ResponseReq);
            return null;
        }

        /// <summary>
        /// Returns null when no handler is registered, rather than failing, so callers must handle
        /// a null context.
        /// </summary>
        public static System.ServiceModel.OperationContext GetJournalOperationContext(string MachineName) {
            if(ptrGetJournalOperationContext != null) {
                return ptrGetJournalOperationContext(MachineName);
            }
            return null;
        }

        /// <summary>
        /// Unlike the static QueueRequest, this leaves ViaServiceBus as Clone produced it before
        /// forwarding.
        /// </summary>
        public MELRADEXExceptionData CallbackQueueRequest(RequestMonitor Request) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            RequestMonitor ClonedRequest = Request.Clone();
            MELRADEXExceptionData ExcReply = ptrQueueRequest(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// Interface counterpart of ExchangeLockLists. It keeps RequestId but does not set
        /// ViaServiceBus on the copy.
        /// </summary>
        public void CallbackExchangeLockLists(LockList LockList) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = LockList.RequestId;
            LockList ClonedList = LockList.Clone();
            ClonedList.RequestId = SaveId;
            ptrExchangeLockLists(ClonedList);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Returns an empty string rather than null, unlike the other WithReply methods in this
        /// class.
        /// </summary>
        public string CallbackExchangeLockListsWithReply(LockList LockList) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = LockList.RequestId;
            LockList ClonedList = LockList.Clone();
            ClonedList.RequestId = SaveId;
            ptrExchangeLockLists(ClonedList);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return "";
        }

        /// <summary>
        /// Interface counterpart of ExecuteRequest, sharing ptrExecuteRequest and its cloning
        /// steps.
        /// </summary>
        public MELRADEXExceptionData CallbackExecuteRequest(RequestTrace Request) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = Request.RequestId;
            RequestTrace ClonedRequest = Request.Clone();
            ClonedRequest.RequestId = SaveId;
            MELRADEXExceptionData ExcReply = ptrExecuteRequest(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// Interface counterpart of GetServiceStatus. Like it, it forwards value-type and string
        /// arguments without cloning.
        /// </summary>
        public ZendaTec.JrnlServiceStatus CallbackGetServiceStatus(Guid JobId, int ProgramType, string RequestorMachine, string ClientVersionString, int ClientFlags) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ZendaTec.JrnlServiceStatus ServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ServiceStatus;
        }

        public void CallbackMELRADEXSerialized(MELRADEXSerialized MELRADEXSerialized) {
            throw new NotImplementedException();
        }

        public MELRADEXSerialized CallbackMELRADEXSerializedWithReply(MELRADEXSerialized MELRADEXSerialized) {
            throw new NotImplementedException();
        }
    }
    // Callback interface for Journal subscription
    #endregion



    // Callback interface for Status subscription
    #region MELRADEXStatusBus

    /// <summary>
    /// A class that provides an interface to the MELRADEX Status service bus.
    /// </summary>
    public class MELRADEXStatusBus : ZendaTec.ISPIStatusCallback {
        /// <summary>
        /// Returns the single instance built by the static initializer.
        /// </summary>
        public static MELRADEXStatusBus CallbackStatus {
            get { return _CallbackStatus; }
        }
        /// <summary>
        /// Created once when the type is initialised and never replaced here.
        /// </summary>
        private static MELRADEXStatusBus _CallbackStatus = new MELRADEXStatusBus();


        // Delegates for static pointers to static functions followed by their static pointers
        public delegate MELRADEXExceptionData SubscribeDelegate(SubscribeRequest Request);
        /// <summary>
        /// As in the Journal class, these ptr properties default to null and must be set before the
        /// matching forwarder runs.
        /// </summary>
        public static SubscribeDelegate ptrSubscribe { get; set; } = null;

        public delegate MELRADEXExceptionData TraceRequestDelegate(RequestTrace Request);
        public static TraceRequestDelegate ptrTraceRequest { get; set; } = null;

        public delegate MELRADEXExceptionData PublishDelegate(PublisherInfo PublisherInfo);
        public static PublishDelegate ptrPublish { get; set; } = null;

        public delegate MELRADEXExceptionData SendCommandDelegate(CommandRequest CommandRequest);
        public static SendCommandDelegate ptrSendCommand { get; set; } = null;
        /// <summary>
        /// Used by SendCommandCompletion, not by a method named SendCommandResponse.
        /// </summary>
        public delegate MELRADEXExceptionData SendCommandResponseDelegate(CommandRequest CommandRequest);
        public static SendCommandResponseDelegate ptrSendCommandResponse { get; set; } = null;

        public delegate StatusServiceStatus GetServiceStatusDelegate(Guid JobId, int ProgramType, string RequestorMachine, string ClientVersionString, int ClientFlags);
        public static GetServiceStatusDelegate ptrGetServiceStatus { get; set; } = null;

        public delegate string GetConfigurationDelegate(int Options);
        public static GetConfigurationDelegate ptrGetConfiguration { get; set; } = null;

        public delegate void RestartServiceDelegate(string AuthKey);
        public static RestartServiceDelegate ptrRestartService { get; set; } = null;

        /// <summary>
        /// The command handlers take the ComServiceId Guid unchanged alongside the cloned request.
        /// </summary>
        public delegate void CallbackCommandDelegate(CommandRequest CommandRequest, Guid ComServiceId);
        public static CallbackCommandDelegate ptrCallbackCommand { get; set; } = null;

        public delegate void CallbackCommandCompletedDelegate(CommandRequest CommandRequest, Guid ComServiceId);
        public static CallbackCommandCompletedDelegate ptrCallbackCommandCompleted { get; set; } = null;

        public delegate LicenseUpdate CallbackLicenseUpdateDelegate(LicenseUpdate ServiceLicenses);
        public static CallbackLicenseUpdateDelegate ptrCallbackLicenseUpdate { get; set; } = null;

        public delegate void CallbackObjectChangedDelegate(ObjectChange ObjectChange, Guid ComServiceId);
        public static CallbackObjectChangedDelegate ptrCallbackObjectChanged { get; set; } = null;

        public delegate void CallbackStatusPackagesDelegate(StatusPackage[] StatusPackages, Guid ComServiceId);
        public static CallbackStatusPackagesDelegate ptrCallbackStatusPackages { get; set; } = null;

        public delegate void CallbackStatusPublisherRequestDelegate(PublisherRequest StatusNeedChangeInfo);
        public static CallbackStatusPublisherRequestDelegate ptrCallbackStatusPublisherRequest { get; set; } = null;


        /// <summary>
        /// The only Status delegate that is checked for null before use.
        /// </summary>
        public delegate System.ServiceModel.OperationContext GetServiceOperationContextDelegate(string MachineName);
        public static GetServiceOperationContextDelegate ptrGetServiceOperationContext {
            get; set;
        } = null;


        /// <summary>
        /// Called directly by MergeConfigCallback with no cloning and no LogTaskId handling.
        /// </summary>
        public delegate MELRADEXExceptionData MergeConfigCallbackDelegate(string ConnectionDB, string JobDisplayId, int Options);
        public static MergeConfigCallbackDelegate ptrMergeConfigCallback { get; set; } = null;

        // These are static methods and call the corresponding static function via the saved Ptr delegate.
        // These pointer values are only valid on the local machine that has this DLL loaded, i.e., in the memory of the local services or programs.
        public static string GetConfiguration(int Options) {
            // Only an int crosses to the handler, so nothing is cloned. The handler's string is
            // returned unchanged.
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            string Config = ptrGetConfiguration(Options);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return Config;
        }

        /// <summary>
        /// Same pattern as the Journal GetServiceStatus, but it returns the Status bus's
        /// StatusServiceStatus type.
        /// </summary>
        public static StatusServiceStatus GetServiceStatus(Guid JobId, int ProgramType, string RequestorMachine, string ClientVersionString, int ClientFlags) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            StatusServiceStatus ServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ServiceStatus;
        }

        /// <summary>
        /// Keeps RequestId and sets ViaServiceBus on the copy only, so the caller's PublisherInfo
        /// is left unmarked.
        /// </summary>
        public static MELRADEXExceptionData Publish(PublisherInfo PublisherInfo) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = PublisherInfo.RequestId;
            PublisherInfo ClonedPublisher = PublisherInfo.Clone();
            ClonedPublisher.RequestId = SaveId;
            ClonedPublisher.ViaServiceBus = true;
            MELRADEXExceptionData ExcReply = ptrPublish(ClonedPublisher);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// AuthKey is forwarded unchanged; any checking of it happens in the registered handler.
        /// </summary>
        public static void RestartService(string AuthKey) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ptrRestartService(AuthKey);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Marks only the clone with ViaServiceBus. RequestId is not restored, so the copy holds
        /// what Clone produced.
        /// </summary>
        public static MELRADEXExceptionData SendCommand(CommandRequest CommandRequest) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            CommandRequest ClonedRequest = CommandRequest.Clone();
            ClonedRequest.ViaServiceBus = true;
            MELRADEXExceptionData ExcReply = ptrSendCommand(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// Dispatches through ptrSendCommandResponse, with the same clone-and-mark steps as
        /// SendCommand.
        /// </summary>
        public static MELRADEXExceptionData SendCommandCompletion(CommandRequest CommandResponse) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            CommandRequest ClonedResponse = CommandResponse.Clone();
            ClonedResponse.ViaServiceBus = true;
            MELRADEXExceptionData ExcReply = ptrSendCommandResponse(ClonedResponse);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        public static MELRADEXExceptionData SendConfiguration(string Config) {
            throw new NotImplementedException("SendConfiguration is not implemented on the Service Bus.");
        }

        /// <summary>
        /// Restores RequestId and sets ViaServiceBus on the copy before calling ptrSubscribe.
        /// </summary>
        public static MELRADEXExceptionData Subscribe(SubscribeRequest Request) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = Request.RequestId;
            SubscribeRequest ClonedRequest = Request.Clone();
            ClonedRequest.RequestId = SaveId;
            ClonedRequest.ViaServiceBus = true;
            MELRADEXExceptionData ExcReply = ptrSubscribe(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// Keeps RequestId but leaves ViaServiceBus alone, matching the Journal ExecuteRequest
        /// pattern.
        /// </summary>
        public static MELRADEXExceptionData TraceRequest(RequestTrace Request) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = Request.RequestId;
            RequestTrace ClonedRequest = Request.Clone();
            ClonedRequest.RequestId = SaveId;
            MELRADEXExceptionData ExcReply = ptrTraceRequest(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// Incoming command callback. Here the clone is also marked ViaServiceBus before dispatch,
        /// unlike the Journal callbacks.
        /// </summary>
        public void CallbackCommand(CommandRequest CommandRequest, Guid ComServiceId) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            CommandRequest ClonedCommand = CommandRequest.Clone();
            ClonedCommand.ViaServiceBus = true;
            ptrCallbackCommand(ClonedCommand, ComServiceId);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Same steps as CallbackCommand, routed to the completion handler.
        /// </summary>
        public void CallbackCommandCompleted(CommandRequest CommandRequest, Guid ComServiceId) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            CommandRequest ClonedCommand = CommandRequest.Clone();
            ClonedCommand.ViaServiceBus = true;
            ptrCallbackCommandCompleted(ClonedCommand, ComServiceId);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        public LicenseUpdate CallbackLicenseUpdate(LicenseUpdate ServiceLicenses) {
            throw new NotImplementedException("CallbackLicenseUpdate is not implemented on the Service Bus.");
        }

        /// <summary>
        /// The change object is cloned but not marked, and its ComServiceId is passed through
        /// unchanged.
        /// </summary>
        public void CallbackObjectChanged(ObjectChange ObjectChange, Guid ComServiceId) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ObjectChange ClonedChange = ObjectChange.Clone();
            ptrCallbackObjectChanged(ClonedChange, ComServiceId);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        public void CallbackStatusPackages(StatusPackage[] StatusPackages, Guid ComServiceId) {
            throw new NotImplementedException("The Service Bus does not implement CallbackStatusPackages.");
        }

        /// <summary>
        /// Keeps the original RequestId on the cloned publisher request before dispatch.
        /// </summary>
        public void CallbackStatusPublisherRequest(PublisherRequest StatusNeedChangeInfo) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = StatusNeedChangeInfo.RequestId;
            PublisherRequest ClonedStatusNeed = StatusNeedChangeInfo.Clone();
            ClonedStatusNeed.RequestId = SaveId;
            ptrCallbackStatusPublisherRequest(ClonedStatusNeed);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

        /// <summary>
        /// Pure pass-through: no clone, no LogTaskId save, and the handler's result is returned
        /// directly.
        /// </summary>
        public MELRADEXExceptionData MergeConfigCallback(string ConnectionDB, string JobDisplayId, int Options) {
            return ptrMergeConfigCallback(ConnectionDB, JobDisplayId, Options);
        }


        /// <summary>
        /// Each WithReply variant here runs the plain callback and returns null.
        /// </summary>
        public string CallbackCommandCompletedWithReply(CommandRequest CommandRequest, Guid ComServiceId) {
            CallbackCommandCompleted(CommandRequest, ComServiceId);
            return null;
        }

        public string CallbackCommandWithReply(CommandRequest CommandRequest, Guid ComServiceId) {
            CallbackCommand(CommandRequest, ComServiceId);
            return null;
        }

        public string CallbackObjectChangedWithReply(ObjectChange ObjectChange, Guid ComServiceId) {
            CallbackObjectChanged(ObjectChange, ComServiceId);
            return null;
        }

        /// <summary>
        /// Delegates to CallbackStatusPackages, so it throws whatever that method throws before the
        /// return is reached.
        /// </summary>
        public string CallbackStatusPackagesWithReply(StatusPackage[] StatusPackages, Guid ComServiceId) {
            CallbackStatusPackages(StatusPackages, ComServiceId);
            return null;
        }

        public string CallbackStatusPublisherRequestWithReply(PublisherRequest StatusNeedChangeInfo) {
            CallbackStatusPublisherRequest(StatusNeedChangeInfo);
            return null;
        }

        /// <summary>
        /// Returns null when no context handler has been registered.
        /// </summary>
        public static System.ServiceModel.OperationContext GetServiceOperationContext(string MachineName) {
            if(ptrGetServiceOperationContext != null) {
                return ptrGetServiceOperationContext(MachineName);
            }
            return null;
        }

        public void CallbackMELRADEXSerialized(MELRADEXSerialized MELRADEXSerialized) {
            throw new NotImplementedException();
        }

        public MELRADEXSerialized CallbackMELRADEXSerializedWithReply(MELRADEXSerialized MELRADEXSerialized) {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Interface counterpart of the static TraceRequest, sharing its delegate and cloning
        /// steps.
        /// </summary>
        public MELRADEXExceptionData CallbackTraceRequest(RequestTrace Request) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var SaveId = Request.RequestId;
            RequestTrace ClonedRequest = Request.Clone();
            ClonedRequest.RequestId = SaveId;
            MELRADEXExceptionData ExcReply = ptrTraceRequest(ClonedRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ExcReply;
        }

        /// <summary>
        /// Interface counterpart of the static GetServiceStatus.
        /// </summary>
        public StatusServiceStatus CallbackGetServiceStatus(Guid JobId, int ProgramType, string RequestorMachine, string ClientVersionString, int ClientFlags) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            StatusServiceStatus ServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            return ServiceStatus;
        }

        /// <summary>
        /// Interface counterpart of RestartService, forwarding AuthKey unchanged.
        /// </summary>
        public void CallbackRestartService(string AuthKey) {
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ptrRestartService(AuthKey);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
        }

    }
    // Callback interface for Status subscription
    #endregion

    #region System Event Handlers
    public sealed class SystemEventsHandlers : IDisposable {
        /// <summary>
        /// Subscribers receive only the event args; the sender from SystemEvents is dropped.
        /// </summary>
        public delegate void HiddenSessionEndingEventHandler(Microsoft.Win32.SessionEndingEventArgs e);
        public event HiddenSessionEndingEventHandler HiddenSessionEnding;

        public delegate void HiddenPowerModeChangedEventHandler(Microsoft.Win32.PowerModeChangedEventArgs e);
        public event HiddenPowerModeChangedEventHandler HiddenPowerModeChanged;

        /// <summary>
        /// Prefix used to build the trace names passed to MELRADEXEnter.
        /// </summary>
        private const string ModuleName = "SystemEventsHandlers";

        /// <summary>
        /// Subscribes to the static Microsoft.Win32.SystemEvents, so the subscription keeps this
        /// instance reachable until Dispose removes the handlers.
        /// </summary>
        public SystemEventsHandlers() {
            int iEnterCount = 0;
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

            try {
                // The count returned by MELRADEXEnter is passed to MELRADEXExit in finally. It
                // stays 0 if MELRADEXEnter itself throws.
                iEnterCount = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".ctor");
                // If subscribing throws, the catch reports the exception without rethrowing, so
                // construction still completes.
                Microsoft.Win32.SystemEvents.PowerModeChanged += PowerModeChangedEventHandler;
                Microsoft.Win32.SystemEvents.SessionEnding += SessionEndingEventHandler;
            }
            catch(Exception Exc) {
                // Exceptions are handed to MELRADEX_AssertErrAttach and swallowed, so no failure
                // leaves the constructor.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Exc);
            }
            finally {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(iEnterCount);
                MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            }
        }

        /// <summary>
        /// Removes both handlers added by the constructor. Without this, SystemEvents keeps calling
        /// into the instance.
        /// </summary>
        public void Dispose() {
            int iEnterCount = 0;
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

            try {
                // Switches logging to the service's task id for the duration of the call; finally
                // restores the caller's id.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId;
                iEnterCount = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".Dispose");

                // Removing a handler that is not subscribed has no effect, so repeated Dispose
                // calls do not fail here.
                Microsoft.Win32.SystemEvents.PowerModeChanged -= PowerModeChangedEventHandler;
                Microsoft.Win32.SystemEvents.SessionEnding -= SessionEndingEventHandler;
            }
            catch(Exception Exc) {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Exc);
            }
            finally {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(iEnterCount);
                MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            }
        }

        /// <summary>
        /// Runs on the thread SystemEvents uses to raise events, so it switches LogTaskId to the
        /// service's id and restores it in finally.
        /// </summary>
        private void PowerModeChangedEventHandler(object sender, Microsoft.Win32.PowerModeChangedEventArgs e) {
            int iEnterCount = 0;
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

            try {
                MELRADEXBaseSource.cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId;
                // The mode is traced as its integer value, for example Mode=3 for
                // PowerModes.Suspend.
                iEnterCount = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".PowerModeChangedEventHandler Mode=" + ((int)e.Mode).ToString());

                // Only Resume and Suspend do anything. StatusChange, and any other value, is
                // ignored and raises no event.
                switch(e.Mode) {
                    case Microsoft.Win32.PowerModes.Resume:
                        // Stores the wake time in UTC before notifying, so subscribers see the
                        // updated timestamp.
                        ServiceBus.cServiceBus.LastWakeTime = DateTime.UtcNow;
                        HiddenPowerModeChanged?.Invoke(e);
                        break;

                    case Microsoft.Win32.PowerModes.StatusChange:
                        // Status changes, such as a switch of power source, are not recorded or
                        // forwarded.
                        break;

                    case Microsoft.Win32.PowerModes.Suspend:
                        // Stores the sleep time in UTC first, then notifies subscribers with the
                        // same args.
                        ServiceBus.cServiceBus.LastSleepTime = DateTime.UtcNow;
                        HiddenPowerModeChanged?.Invoke(e);
                        break;
                }
            }
            catch(Exception Exc) {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Exc);
            }
            finally {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(iEnterCount);
                MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            }
        }

        /// <summary>
        /// Same logging and error-handling frame as the power handler.
        /// </summary>
        private void SessionEndingEventHandler(object sender, Microsoft.Win32.SessionEndingEventArgs e) {
            int iEnterCount = 0;
            string SaveLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

            try {
                MELRADEXBaseSource.cMELRADEX.LogTaskId = ServiceBus.cServiceBus.ServiceLogTaskId;
                iEnterCount = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".SessionEndingEventHandler Reason=" + ((int)e.Reason).ToString());

                // Only a system shutdown is passed on; a logoff ends here without raising
                // HiddenSessionEnding.
                if(e.Reason == Microsoft.Win32.SessionEndReasons.SystemShutdown) {
                    // The null-conditional invoke does nothing when there are no subscribers.
                    HiddenSessionEnding?.Invoke(e);
                }
            }
            catch(Exception Exc) {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(Exc);
            }
            finally {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(iEnterCount);
                MELRADEXBaseSource.cMELRADEX.LogTaskId = SaveLogTaskId;
            }
        }
    }
    #endregion
}
