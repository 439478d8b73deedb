/*
 * Declares the duplex WCF contract of the file I/O service, IFileIOService, together with its
 * callback contract IFileIOCallback. A client opens with ConnectToService, then sends file task,
 * browse, copy progress, status and credential requests; DisconnectFromService needs only the
 * JobId. Responses can come back through the callback's FileIOResponse and BrowseResponse
 * operations. The callback's second region repeats the connect, copy progress, browse, execute,
 * status and credential operations under a Callback prefix, so they can be invoked over the
 * callback channel too.
 */
using static SPILicenseLib.SPILicense;
using ZendaTec.MELRADEXCommonLib4;
using SPILicenseLib;
using System;
using System.Dynamic;
using System.ServiceModel;
using System.Windows.Automation;
using LandaRia;

namespace ZendaTec
{
    /// <summary>
    /// Has no ServiceContract attribute; it becomes a contract through CallbackContract on
    /// IFileIOService, and only its OperationContract members are sent.
    /// </summary>
    public interface IFileIOCallback
    {
        #region Service to Callback Operations

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void FileIOResponse(FileTaskRequest Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        FileTaskRequestReply FileIOResponseWithReply(FileTaskRequest Request);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void FileIORequestViaCallback(FileTaskRequest Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        FileTaskRequestReply FileIORequestViaCallbackWithReply(FileTaskRequest Request);

        /// <summary>
        /// No browse operation in this file has ProtoBehavior, so BrowseRequest is always carried
        /// by the default data contract serializer.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void BrowseResponse(BrowseRequest BrowseRequest);

        [OperationContract]
        FileTaskRequestReply BrowseResponseWithReply(BrowseRequest BrowseRequest);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackConnectionStatus(ConnectionStatus ConnectionStatus);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        ConnectionStatus CallbackConnectionStatusWithReply(ConnectionStatus ConnectionStatus);

        /// <summary>
        /// One-way and takes only the task's Guid. The WithReply twin returns a String, while the
        /// service-side PingCopyBlockTask is two-way void.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void CallbackPingCopyBlockTask(Guid TaskId);

        [OperationContract]
        String CallbackPingCopyBlockTaskWithReply(Guid TaskId);

        [OperationContract(IsOneWay = true)]
        void CallbackMELRADEXSerialized(MELRADEXSerialized MELRADEXSerialized);

        [OperationContract(IsOneWay = false)]
        MELRADEXSerialized CallbackMELRADEXSerializedWithReply(MELRADEXSerialized MELRADEXSerialized);

        #endregion

        #region Callback to Service Operations

        /// <summary>
        /// Same parameters as ConnectToService; int here and Int32 there are the same type in C#.
        /// FileIOConnectData passes in both directions.
        /// </summary>
        [OperationContract(IsOneWay = false)]
        FileIOConnectData CallbackConnectToService(
            int Type,
            String AccessName,
            Guid JobId,
            String JobDisplayId,
            FileIOConnectData ClientData);

        /// <summary>
        /// Get current ProgressedFilePath() status for a block copy task.
        /// </summary>
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        FileActionStatus[] CallbackGetCopyProgress(CopyProgressRequest CopyProgressRequest);

        [OperationContract]
        FileTaskRequestReply CallbackBrowse(BrowseRequest BrowseRequest);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData CallbackExecuteRequest(RequestTrace Request);

        /// <summary>
        /// Takes three parameters, fewer than the five-parameter GetServiceStatus of the journal
        /// and status contracts, and returns IOServiceStatus.
        /// </summary>
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        IOServiceStatus CallbackGetServiceStatus(
            Guid JobId,
            Int32 ProgramType,
            String RequestorMachine);

        [OperationContract]
        MELRADEXExceptionData CallbackSetCredentials(MELRADEXCredentials Credentials);
        #endregion

    }

    /// <summary>
    /// Known types declared on the contract apply to every one of its operations.
    /// </summary>
    [ServiceContract(
        CallbackContract = typeof(IFileIOCallback),
        Namespace = "http://BravaDor.com/FileIOService")]
    [ServiceKnownType(typeof(ShellObject))]
    [ServiceKnownType(typeof(SPISQLServer))]
    [ServiceKnownType(typeof(MELRADEXSqlBackupFile))]
    [ServiceKnownType(typeof(MELRADEXSqlDatabase))]
    [ServiceKnownType(typeof(SqlFileItem))]
    [ServiceKnownType(typeof(CloudObject))]
    public interface IFileIOService
    {
        #region Clinet to Service Operations

        /// <summary>
        /// Two-way, so the caller blocks until the service returns its FileIOConnectData or faults.
        /// </summary>
        [OperationContract]
        FileIOConnectData ConnectToService(
            Int32 Type,
            String AccessName,
            Guid JobId,
            String JobDisplayId,
            FileIOConnectData ClientData);

        /// <summary>
        /// Two-way void: the caller waits until the service has handled the disconnect for that
        /// JobId.
        /// </summary>
        [OperationContract]
        void DisconnectFromService(
            Guid JobId);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void FileIOResponseViaService(FileTaskRequest Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        FileTaskRequestReply FileIOResponseViaServiceWithReply(FileTaskRequest Request);

        /// <summary>
        /// FileIORequest is one-way, while FileIORequestWithReply returns a FileTaskRequestReply;
        /// the callback's FileIORequestViaCallback pair has the same shape.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void FileIORequest(FileTaskRequest Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        FileTaskRequestReply FileIORequestWithReply(FileTaskRequest Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData ExecuteRequest(RequestTrace Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        IOServiceStatus GetServiceStatus(
            Guid JobId,
            Int32 ProgramType,
            String RequestorMachine
             );

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        FileActionStatus[] GetCopyProgress(CopyProgressRequest CopyProgressRequest);

        [OperationContract(IsOneWay = true)]
        void Browse(BrowseRequest BrowseRequest);

        [OperationContract]
        FileTaskRequestReply BrowseWithReply(BrowseRequest BrowseRequest);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void SendConnectionStatus(ConnectionStatus ConnectionStatus);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        ConnectionStatus SendConnectionStatusWithReply(ConnectionStatus ConnectionStatus);

        /// <summary>
        /// Two-way although it returns nothing, so the caller waits for the service to handle the
        /// ping for TaskId.
        /// </summary>
        [OperationContract]
        void PingCopyBlockTask(Guid TaskId);

        [OperationContract]
        MELRADEXExceptionData SetCredentials(
            MELRADEXCredentials Credentials
            );

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData TestOutboundConnection(
            Guid RequestId,
            String JobDisplayId,
            String DestComputerName,
            Guid DestConfigId,
            Int32 Options
            );

        [OperationContract(IsOneWay = true)]
        void SendSPISerialized(MELRADEXSerialized MELRADEXSerialized);

        [OperationContract(IsOneWay = false)]
        MELRADEXSerialized SendSPISerializedWithReply(MELRADEXSerialized MELRADEXSerialized);

        /// <summary>
        /// A two-way browse entry returning FileTaskRequestReply, alongside the one-way Browse and
        /// BrowseWithReply.
        /// </summary>
        [OperationContract]
        FileTaskRequestReply BrowseResponseDirect(BrowseRequest BrowseRequest);

        #endregion
    }

}
