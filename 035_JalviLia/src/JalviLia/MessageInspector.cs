/*
 * Dispatch message inspector that leaves requests and replies untouched; the null returned on
 * receive is the correlation state that the dispatcher later passes to BeforeSendReply.
 */
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Dispatcher;

namespace JalviLia
{
  public class MessageInspector : IDispatchMessageInspector
   {
      public object AfterReceiveRequest(ref Message request, IClientChannel channel, InstanceContext instanceContext)
      {
         return null;
      }

      public void BeforeSendReply(ref Message reply, object correlationState)
      {

      }
   }
}
