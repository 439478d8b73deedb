/*
 * Declares the status service's duplex WCF contract. Clients publish status, subscribe with a
 * SubscribeRequest, send commands and their completions, and push, read or merge configuration.
 * The service talks back through ISPIStatusCallback, which carries object changes, status
 * packages, commands, license updates and config merges. Most of its operations take a
 * ComServiceId and come in one-way and WithReply pairs. IUdpFileIOService is a separate one-way
 * contract with no callback that shares the file I/O namespace and known types with
 * IFileIOService.
 */
using System;
using System.ServiceModel;
using ZendaTec.MELRADEXCommonLib4;
using SPILicenseLib;
using LandaRia;

namespace ZendaTec
{
    [ServiceContract(CallbackContract = typeof(ISPIStatusCallback), Namespace = "http://BravaDor.com/SPIStatus")]
    public interface ISPIStatus
    {
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData Publish(PublisherInfo PublisherInfo);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData Subscribe(SubscribeRequest Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData SendCommand(CommandRequest CommandRequest);

        /// <summary>
        /// Takes the same CommandRequest type as SendCommand, so a completion is told apart by
        /// which operation is called, not by its parameter type.
        /// </summary>
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData SendCommandCompletion(CommandRequest CommandResponse);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData TraceRequest(RequestTrace Request);

        /// <summary>
        /// Returns StatusServiceStatus, whose Flags can carry ClientMustUpgrade or
        /// ClientUpgradeRecommended. The five parameters match ISPIFileJrnl.GetServiceStatus.
        /// </summary>
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        StatusServiceStatus GetServiceStatus(
            Guid JobId,
            Int32 ProgramType,
            string RequestorMachine,
            string ClientVersionString,
            int ClientFlags);

        /// <summary>
        /// The configuration travels as a single String through the default serializer.
        /// GetConfiguration returns it the same way, selected by an Int32 Options value.
        /// </summary>
        [OperationContract]
        MELRADEXExceptionData SendConfiguration(String Config);

        [OperationContract]
        String GetConfiguration(Int32 Options);

        /// <summary>
        /// A two-way void operation: the caller waits until the service has handled the call or
        /// sent a fault, though no value comes back.
        /// </summary>
        [OperationContract]
        void RestartService(String AuthKey);

        /// <summary>
        /// Options is a plain Int32, so any flags enum is cast to it by the caller and its bits
        /// pass through unchecked.
        /// </summary>
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData MergeConfig(
            String ConnectionDB,
            String JobDisplayId,
            Int32 Options
            );

        [OperationContract(IsOneWay = true)]
        void SendSPISerialized(MELRADEXSerialized MELRADEXSerialized);

        /// <summary>
        /// Unlike the ISPIFileJrnl version, this two-way form returns a MELRADEXSerialized rather
        /// than MELRADEXExceptionData.
        /// </summary>
        [OperationContract(IsOneWay = false)]
        MELRADEXSerialized SendSPISerializedWithReply(MELRADEXSerialized MELRADEXSerialized);

        /// <summary>
        /// The operation context of the client connected from a machine (upper-case name), for the
        /// in-process buses. No operation contract: it is not sent over the wire.
        /// </summary>
        OperationContext GetStatusOperationContext(string MachineNameUpper);
    }

    public interface ISPIStatusCallback
    {
        #region Servive to Callback operations

        /// <summary>
        /// Each one-way callback in this region has a WithReply twin. All of them except the
        /// MELRADEXSerialized pair return a string.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackObjectChanged(ObjectChange ObjectChange, Guid ComServiceId);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string CallbackObjectChangedWithReply(ObjectChange ObjectChange, Guid ComServiceId);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackStatusPublisherRequest(PublisherRequest StatusNeedChangeInfo);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string CallbackStatusPublisherRequestWithReply(PublisherRequest StatusNeedChangeInfo);

        /// <summary>
        /// StatusPackages is an array, so one call can deliver several packages for the given
        /// ComServiceId.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackStatusPackages(StatusPackage[] StatusPackages, Guid ComServiceId);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        String CallbackStatusPackagesWithReply(StatusPackage[] StatusPackages, Guid ComServiceId);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackCommand(CommandRequest CommandRequest, Guid ComServiceId);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string CallbackCommandWithReply(CommandRequest CommandRequest, Guid ComServiceId);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackCommandCompleted(CommandRequest CommandRequest, Guid ComServiceId);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string CallbackCommandCompletedWithReply(CommandRequest CommandRequest, Guid ComServiceId);

        /// <summary>
        /// Two-way: the service sends a LicenseUpdate and waits for the client's LicenseUpdate in
        /// return.
        /// </summary>
        [OperationContract(IsOneWay = false)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        LicenseUpdate CallbackLicenseUpdate(LicenseUpdate ServiceLicenses);

        /// <summary>
        /// Lets the service ask the client for a configuration merge, using the same three
        /// parameters as MergeConfig.
        /// </summary>
        [OperationContract(IsOneWay = false)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData MergeConfigCallback(
            string ConnectionDB,
            string JobDisplayId,
            int Options);

        [OperationContract(IsOneWay = true)]
        void CallbackMELRADEXSerialized(MELRADEXSerialized MELRADEXSerialized);

        [OperationContract(IsOneWay = false)]
        MELRADEXSerialized CallbackMELRADEXSerializedWithReply(MELRADEXSerialized MELRADEXSerialized);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData CallbackTraceRequest(RequestTrace Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        StatusServiceStatus CallbackGetServiceStatus(
            Guid JobId,
            Int32 ProgramType,
            string RequestorMachine,
            string ClientVersionString,
            int ClientFlags);

        [OperationContract]
        void CallbackRestartService(String AuthKey);
        #endregion
    }

    /// <summary>
    /// ServiceKnownType lists the concrete types the default serializer accepts where a member is
    /// declared as a base type or object. The list is the same as the one on IFileIOService.
    /// </summary>
    [ServiceContract(Namespace = "http://BravaDor.com/FileIOService")]
    [ServiceKnownType(typeof(ShellObject))]
    [ServiceKnownType(typeof(SPISQLServer))]
    [ServiceKnownType(typeof(MELRADEXSqlBackupFile))]
    [ServiceKnownType(typeof(MELRADEXSqlDatabase))]
    [ServiceKnownType(typeof(SqlFileItem))]
    [ServiceKnownType(typeof(CloudObject))]
    public interface IUdpFileIOService
    {
        /// <summary>
        /// The contract's only operation is one-way, so the sender gets neither a reply nor a
        /// fault.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void UdpFileIORequest(FileTaskRequest Request);
    }
}
