/*
 * Declares the duplex WCF contract of the file journal service. A client calls ISPIFileJrnl
 * operations, and the service calls back on the same session through ISPIFileJrnlCallback. Most
 * operations come in pairs: a one-way form that returns once the message is sent, and a WithReply
 * form that waits for a string or result. The callback interface repeats the service operations
 * under a Callback prefix. Operations marked ProtoBehavior are carried by protobuf-net, while the
 * MELRADEXSerialized operations on each side use WCF's default serializer.
 */
using System;

using System.ServiceModel;

using LandaRia;
using VelvaTec;

namespace ZendaTec
{
    /// <summary>
    /// CallbackContract makes the contract duplex, so it needs a binding that supports callbacks.
    /// The namespace becomes part of the default action names, so client and service must use the
    /// same value.
    /// </summary>
    [ServiceContract(CallbackContract = typeof(ISPIFileJrnlCallback), Namespace = "http://BravaDor.com/SPIFileJrnl")]
    public interface ISPIFileJrnl
    {
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData QueueRequest(RequestMonitor Request);

        /// <summary>
        /// IsOneWay means the caller gets no reply and no fault back. The
        /// ExchangeLockListsWithReply twin below returns a String for callers that need an answer.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void ExchangeLockLists(LockList LockList);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        String ExchangeLockListsWithReply(LockList LockList);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData ExecuteRequest(RequestTrace Request);

        /// <summary>
        /// Takes five parameters, two more than IFileIOService.GetServiceStatus.
        /// CallbackGetServiceStatus has the same signature, so either side can ask the other.
        /// </summary>
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        JrnlServiceStatus GetServiceStatus(
            Guid JobId,
            Int32 ProgramType,
            string RequestorMachine,
            string ClientVersionString,
            int ClientFlags);

        /// <summary>
        /// IsOneWay = false is the default, written out here; the caller blocks until the bool
        /// comes back.
        /// </summary>
        [OperationContract(IsOneWay = false)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        bool MonitorEvents(ResponseMonitorEvents ResponseMon);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void QueryJournal(ResponseQueryJournal ResponseQuery);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string QueryJournalWithReply(ResponseQueryJournal ResponseQuery);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void Response(ResponseToRequest ResponseReq);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        String ResponseWithReply(ResponseToRequest ResponseReq);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void LockList(LockList LockList);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        String LockListWithReply(LockList LockList);

        /// <summary>
        /// Without ProtoBehavior, this operation and its WithReply twin carry MELRADEXSerialized
        /// through the default data contract serializer.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void SendSPISerialized(MELRADEXSerialized MELRADEXSerialized);

        /// <summary>
        /// Returns MELRADEXExceptionData, whereas the callback twin
        /// CallbackMELRADEXSerializedWithReply returns a MELRADEXSerialized.
        /// </summary>
        [OperationContract(IsOneWay = false)]
        MELRADEXExceptionData SendSPISerializedWithReply(MELRADEXSerialized MELRADEXSerialized);
    }

    /// <summary>
    /// Has no ServiceContract attribute of its own; WCF takes it as a contract through the
    /// CallbackContract setting above. Each member still needs OperationContract to be callable.
    /// </summary>
    public interface ISPIFileJrnlCallback
    {
        [OperationContract(IsOneWay = false)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        bool CallbackMonitorEvents(ResponseMonitorEvents ResponseMon);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackQueryJournal(ResponseQueryJournal ResponseQuery);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string CallbackQueryJournalWithReply(ResponseQueryJournal ResponseQuery);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackResponse(ResponseToRequest ResponseReq);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string CallbackResponseWithReply(ResponseToRequest ResponseReq);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackLockList(LockList LockList);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        string CallbackLockListWithReply(LockList LockList);

        /// <summary>
        /// Lets the service call QueueRequest, ExchangeLockLists, ExecuteRequest and
        /// GetServiceStatus on the client, with the same signatures as the service-side operations.
        /// </summary>
        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData CallbackQueueRequest(RequestMonitor Request);

        [OperationContract(IsOneWay = true)]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        void CallbackExchangeLockLists(LockList LockList);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        String CallbackExchangeLockListsWithReply(LockList LockList);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        MELRADEXExceptionData CallbackExecuteRequest(RequestTrace Request);

        [OperationContract]
        [ProtoBuf.ServiceModel.ProtoBehavior]
        JrnlServiceStatus CallbackGetServiceStatus(
            Guid JobId,
            Int32 ProgramType,
            string RequestorMachine,
            string ClientVersionString,
            int ClientFlags);

        [OperationContract(IsOneWay = true)]
        void CallbackMELRADEXSerialized(MELRADEXSerialized MELRADEXSerialized);

        [OperationContract(IsOneWay = false)]
        MELRADEXSerialized CallbackMELRADEXSerializedWithReply(MELRADEXSerialized MELRADEXSerialized);
    }
}
