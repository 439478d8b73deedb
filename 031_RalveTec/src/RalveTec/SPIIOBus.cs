/*
 * Forwards file-I/O, browse, connection-status, copy-progress, service-status and credential calls
 * to handlers that the host assigns to the static ptr* delegate properties. The static methods
 * forward to the service-side delegates. The instance methods implement IFileIOCallback and mostly
 * forward to the callback-side delegates; one shared instance is exposed through CallbackFileIO.
 * Before forwarding, many relays set ViaServiceBus on the request, and some first pass it through
 * Clone or CloneExact and forward that result. Each relay calls its delegate directly, so the host
 * must assign every delegate it needs before the matching relay is first called.
 */
using System;
using ZendaTec;
using LandaRia;

// ReSharper disable once CheckNamespace
namespace RalveTec {
    /// <summary>
    /// Static relays for file-I/O calls and callback-contract methods that forward to delegates set
    /// by the hosting components. Most of them put the caller's LogTaskId back after the delegate
    /// returns, because the handler may change it on the shared MELRADEXBase.
    /// </summary>
    public class SPIIOBus : IFileIOCallback {

        // ReSharper disable InconsistentNaming

        public delegate void BrowseDelegate(BrowseRequest BrowseRequest);

        public delegate void BrowseResponseDelegate(BrowseRequest BrowseRequest);

        public delegate void CallbackConnectionStatusDelegate(ConnectionStatus ConnectionStatus);

        public delegate void CallbackPingCopyBlockTaskDelegate(Guid TaskId);

        public delegate FileIOConnectData ConnectToServiceDelegate(int Type, string AccessName, Guid JobId,
           string JobDisplayId, FileIOConnectData ClientData);

        public delegate MELRADEXException ConnectToUNCShareForJobIdDelegate(Guid JobId, string ShareNameUpper);

        public delegate void DisconnectFromServiceDelegate(Guid JobId);

        public delegate MELRADEXExceptionData ExecuteRequestDelegate(RequestTrace Request);

        public delegate void FileIORequestDelegate(FileTaskRequest Request);

        public delegate void FileIORequestViaCallbackDelegate(FileTaskRequest Request);

        public delegate void FileIOResponseDelegate(FileTaskRequest Request);

        public delegate void FileIOResponseViaServiceDelegate(FileTaskRequest Request);

        public delegate FileActionStatus[] GetCopyProgressDelegate(CopyProgressRequest CopyProgressRequest);

        public delegate IOServiceStatus GetServiceStatusDelegate(Guid JobId, int ProgramType, string RequestorMachine);

        public delegate void PingCopyBlockTaskDelegate(Guid TaskId);

        public delegate void ReleaseUNCThreadConnectionsForJobIdDelegate(Guid JobId);

        public delegate void SendConnectionStatusDelegate(ConnectionStatus ConnectionStatus);

        public delegate MELRADEXExceptionData SetCredentialsDelegate(MELRADEXCredentials Credentials);

        public delegate void UpdateServerDelegate(string ComputerName);

        /// <summary>
        /// The single instance created when the type is initialized, for code that needs an
        /// IFileIOCallback object rather than the static relays.
        /// </summary>
        public static SPIIOBus CallbackFileIO {
            get {
                return _CallbackFileIO;
            }
        }
        /// <summary>
        /// Assigned once in the field initializer and never reassigned, so every read of
        /// CallbackFileIO returns the same object.
        /// </summary>
        private static SPIIOBus _CallbackFileIO = new SPIIOBus();

        /// <summary>
        /// Service-side handler slots, read by the static relays and by the Callback* instance
        /// methods that share them. Each slot stays null until the host sets it, and it can be
        /// replaced at any time.
        /// </summary>
        public static BrowseDelegate ptrBrowse { get; set; }
        public static ConnectToServiceDelegate ptrConnectToService { get; set; }
        public static ConnectToUNCShareForJobIdDelegate ptrConnectToUNCShareForJobId { get; set; }
        public static ReleaseUNCThreadConnectionsForJobIdDelegate ptrReleaseUNCThreadConnectionsForJobId { get; set; }
        public static DisconnectFromServiceDelegate ptrDisconnectFromService { get; set; }
        public static ExecuteRequestDelegate ptrExecuteRequest { get; set; }
        public static FileIORequestDelegate ptrFileIORequest { get; set; }
        public static FileIOResponseViaServiceDelegate ptrFileIOResponseViaService { get; set; }
        public static GetCopyProgressDelegate ptrGetCopyProgress { get; set; }
        public static GetServiceStatusDelegate ptrGetServiceStatus { get; set; }
        public static PingCopyBlockTaskDelegate ptrPingCopyBlockTask { get; set; }
        public static SendConnectionStatusDelegate ptrSendConnectionStatus { get; set; }
        public static SetCredentialsDelegate ptrSetCredentials { get; set; }

        /// <summary>
        /// Callback-side handler slots, read only by the instance methods that implement the
        /// callback contract.
        /// </summary>
        public static BrowseResponseDelegate ptrBrowseResponse { get; set; }
        public static CallbackConnectionStatusDelegate ptrCallbackConnectionStatus { get; set; }
        public static FileIORequestViaCallbackDelegate ptrFileIORequestViaCallback { get; set; }
        public static FileIOResponseDelegate ptrFileIOResponse { get; set; }
        public static CallbackPingCopyBlockTaskDelegate ptrCallbackPingCopyBlockTask { get; set; }

        /// <summary>
        /// Read only by UpdateHubServer.
        /// </summary>
        public static UpdateServerDelegate ptrUpdateServer { get; set; }

        /// <summary>
        /// The flag is set on the caller's own BrowseRequest, so the caller sees ViaServiceBus as
        /// true after the call.
        /// </summary>
        public static void Browse(BrowseRequest BrowseRequest) {
            // ReSharper disable once RedundantBoolAssignment
            BrowseRequest.ViaServiceBus = true;
            ptrBrowse(BrowseRequest);
        }

        public static FileIOConnectData ConnectToService(int Type, string AccessName, Guid JobId, string JobDisplayId,
           FileIOConnectData ClientData) {
            // The handler runs against the shared MELRADEXBase and may change LogTaskId. Saving it
            // here and writing it back after the delegate returns keeps the caller's later log
            // lines under its own task id. The same save and restore pair wraps most relays below.
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Unlike FileIORequest, this sets the flag on the caller's ClientData instead of on a
            // clone.
            ClientData.ViaServiceBus = true;
            var xConnectData = ptrConnectToService(Type, AccessName, JobId, JobDisplayId, ClientData);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xConnectData;
        }

        public static void DisconnectFromService(Guid JobId) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ptrDisconnectFromService(JobId);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public static MELRADEXExceptionData ExecuteRequest(RequestTrace Request) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // RequestId is read before Clone and written onto its result, so the forwarded request
            // carries the caller's RequestId whatever Clone does with that field.
            var SavedRequestId = Request.RequestId;
            var Req = Request.Clone();
            Req.RequestId = SavedRequestId;
            var xMELRADEXException = ptrExecuteRequest(Req);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xMELRADEXException;
        }

        public static void FileIORequest(FileTaskRequest Request) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // The flag is set on the CloneExact result, not on Request, so the caller's object
            // keeps its own ViaServiceBus value.
            var Req = Request.CloneExact();
            // ReSharper disable once RedundantBoolAssignment
            Req.ViaServiceBus = true;
            ptrFileIORequest(Req);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public static void FileIOResponseViaService(FileTaskRequest Request) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Same pattern as FileIORequest, but forwarded to ptrFileIOResponseViaService.
            var Req = Request.CloneExact();
            Req.ViaServiceBus = true;
            ptrFileIOResponseViaService(Req);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public static FileActionStatus[] GetCopyProgress(CopyProgressRequest CopyProgressRequest) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // The flag is set on the caller's own CopyProgressRequest. The status array the
            // handler returns is passed back unchanged.
            CopyProgressRequest.ViaServiceBus = true;
            var xFileActionStatus = ptrGetCopyProgress(CopyProgressRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xFileActionStatus;
        }

        public static IOServiceStatus GetServiceStatus(Guid JobId, int ProgramType, string RequestorMachine) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // The arguments and the handler's result pass through unchanged; only LogTaskId is
            // saved and put back.
            var xIOServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xIOServiceStatus;
        }

        public static void PingCopyBlockTask(Guid TaskId) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ptrPingCopyBlockTask(TaskId);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public static void SendConnectionStatus(ConnectionStatus ConnectionStatus) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // The handler receives the result of Clone rather than the caller's ConnectionStatus
            // object.
            var ConnStatus = ConnectionStatus.Clone();
            ptrSendConnectionStatus(ConnStatus);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public static MELRADEXExceptionData SetCredentials(MELRADEXCredentials Credentials) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // The credentials object is forwarded as given, and the handler's
            // MELRADEXExceptionData is returned unchanged.
            var xMELRADEXException = ptrSetCredentials(Credentials);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xMELRADEXException;
        }

        public void BrowseResponse(BrowseRequest BrowseRequest) {
            // This and the following instance methods serve the callback direction, and each reads
            // a ptr* callback-side slot.
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // ReSharper disable once RedundantBoolAssignment
            BrowseRequest.ViaServiceBus = true;
            ptrBrowseResponse(BrowseRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public void CallbackConnectionStatus(ConnectionStatus ConnectionStatus) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var ConnStatus = ConnectionStatus.Clone();
            // Uses the same Clone step as SendConnectionStatus, but forwards through the
            // callback-side slot.
            ptrCallbackConnectionStatus(ConnStatus);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public void FileIORequestViaCallback(FileTaskRequest Request) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // The flag is set on the CloneExact result, not on the caller's Request; the handler
            // is ptrFileIORequestViaCallback.
            var Req = Request.CloneExact();
            // ReSharper disable once RedundantBoolAssignment
            Req.ViaServiceBus = true;
            ptrFileIORequestViaCallback(Req);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public void FileIOResponse(FileTaskRequest Request) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Same as FileIORequestViaCallback, but the handler is ptrFileIOResponse.
            var Req = Request.CloneExact();
            // ReSharper disable once RedundantBoolAssignment
            Req.ViaServiceBus = true;
            ptrFileIOResponse(Req);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public void CallbackPingCopyBlockTask(Guid TaskId) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Only the id is forwarded; LogTaskId is saved and restored around the call.
            ptrCallbackPingCopyBlockTask(TaskId);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
        }

        public FileTaskRequestReply BrowseResponseWithReply(BrowseRequest BrowseRequest) {
            // Each *WithReply method runs its one-way counterpart above and then returns null, so
            // a caller of these methods gets no reply data.
            BrowseResponse(BrowseRequest);
            return null;
        }

        public ConnectionStatus CallbackConnectionStatusWithReply(ConnectionStatus ConnectionStatus) {
            CallbackConnectionStatus(ConnectionStatus);
            return null;
        }

        public string CallbackPingCopyBlockTaskWithReply(Guid TaskId) {
            CallbackPingCopyBlockTask(TaskId);
            return null;
        }

        public FileTaskRequestReply FileIORequestViaCallbackWithReply(FileTaskRequest Request) {
            FileIORequestViaCallback(Request);
            return null;
        }

        public FileTaskRequestReply FileIOResponseWithReply(FileTaskRequest Request) {
            FileIOResponse(Request);
            return null;
        }

        public static void UpdateHubServer(string ComputerName) {
            // Forwards the computer name to ptrUpdateServer as the only step.
            ptrUpdateServer(ComputerName);
        }

        public void CallbackMELRADEXSerialized(MELRADEXSerialized MELRADEXSerialized) {
            throw new NotImplementedException();
        }

        public MELRADEXSerialized CallbackMELRADEXSerializedWithReply(MELRADEXSerialized MELRADEXSerialized) {
            throw new NotImplementedException();
        }

        public FileIOConnectData CallbackConnectToService(int Type, string AccessName, Guid JobId, string JobDisplayId,
           FileIOConnectData ClientData) {
            // Reaches the same ptrConnectToService handler as the static ConnectToService, with
            // the same flag-setting and LogTaskId handling, so both directions end at one handler.
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            ClientData.ViaServiceBus = true;
            var xConnectData = ptrConnectToService(Type, AccessName, JobId, JobDisplayId, ClientData);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xConnectData;
        }

        public FileActionStatus[] CallbackGetCopyProgress(CopyProgressRequest CopyProgressRequest) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Shares ptrGetCopyProgress with the static GetCopyProgress.
            CopyProgressRequest.ViaServiceBus = true;
            var xFileActionStatus = ptrGetCopyProgress(CopyProgressRequest);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xFileActionStatus;
        }

        public FileTaskRequestReply CallbackBrowse(BrowseRequest BrowseRequest) {
            // ReSharper disable once RedundantBoolAssignment
            BrowseRequest.ViaServiceBus = true;
            ptrBrowse(BrowseRequest);
            return null;
        }

        public MELRADEXExceptionData CallbackExecuteRequest(RequestTrace Request) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Same RequestId-preserving clone as ExecuteRequest, sent to the same
            // ptrExecuteRequest handler.
            var SavedRequestId = Request.RequestId;
            var Req = Request.Clone();
            Req.RequestId = SavedRequestId;
            var xMELRADEXException = ptrExecuteRequest(Req);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xMELRADEXException;
        }

        public IOServiceStatus CallbackGetServiceStatus(Guid JobId, int ProgramType, string RequestorMachine) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Shares ptrGetServiceStatus with the static GetServiceStatus.
            var xIOServiceStatus = ptrGetServiceStatus(JobId, ProgramType, RequestorMachine);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xIOServiceStatus;
        }

        public MELRADEXExceptionData CallbackSetCredentials(MELRADEXCredentials Credentials) {
            var SavedLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            // Shares ptrSetCredentials with the static SetCredentials.
            var xMELRADEXException = ptrSetCredentials(Credentials);
            MELRADEXBaseSource.cMELRADEX.LogTaskId = SavedLogTaskId;
            return xMELRADEXException;
        }

        // ReSharper restore InconsistentNaming
    }
}
