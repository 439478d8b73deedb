/*
 * Wraps an inner encoder factory: it builds one CountingEncoder around the inner factory's encoder
 * at construction and hands out that single instance for both plain and session requests, while
 * the message version comes from the inner factory.
 */
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace JalviLia
{

   public class CountingEncoderFactory : MessageEncoderFactory
   {
      CountingEncoder m_encoder;
      MessageEncoderFactory m_InnerFactory;
      private CountingEncoderBindingElement m_BindingElement;

      public CountingEncoderFactory(CountingEncoderBindingElement bindingElement,
                                    MessageEncoderFactory innerFactory)
      {
         m_InnerFactory = innerFactory;
         m_encoder = new CountingEncoder(bindingElement, innerFactory.Encoder);
         m_BindingElement = bindingElement;
      }

      /// <summary>
      /// No new encoder is made per session; all sessions share the one built in the constructor.
      /// </summary>
      public override MessageEncoder CreateSessionEncoder()
      {
         return m_encoder;
      }

      public override MessageEncoder Encoder
      {
         get
         {
            return m_encoder;
         }
      }

      public override MessageVersion MessageVersion
      {
         get
         {
            return m_InnerFactory.MessageVersion;
         }
      }
   }
}
