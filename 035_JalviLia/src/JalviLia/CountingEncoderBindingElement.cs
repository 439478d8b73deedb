/*
 * Wraps another WCF message encoding binding element so that encoders built from it go through
 * CountingEncoderFactory, while message version and properties come from the wrapped element. The
 * constructor publishes the given MELRADEXBase object through the static
 * MELRADEXBaseSource.cMELRADEX, which every other member here reads. It also sets up the client
 * throttle and classifies the service by its name. Factory creation and cloning swap the shared
 * LogTaskId to the one captured at construction and then put the old value back, as does endpoint
 * logging when the log is active, so log lines written in between carry this element's task.
 */
using System;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using LandaRia;
using ElvaVo;
using ZendaTec;

namespace JalviLia
{
   public class CountingEncoderBindingElement : MessageEncodingBindingElement
   {
      /// <summary>
      /// The wrapped encoding element; Clone gives each copy its own instance of it.
      /// </summary>
      MessageEncodingBindingElement m_InnerBindingElement;
      EndpointAddress m_EndPoint;
      private String m_EndpointAddress;
      String _ServiceName;
      private int _MaxMessageSize;
      internal ServiceTypes ServiceType { get; set; }

      public String EndpointAddress { get { return m_EndpointAddress; } }
      public String ServiceName { get { return _ServiceName; } }
      public int MaxMessageSize { get { return _MaxMessageSize; } }
      /// <summary>
      /// Captured once from the shared object at construction, so later log output is tagged with
      /// this task even if the shared task id has changed since.
      /// </summary>
      internal String LogTaskId { get; }
      internal enum ServiceTypes
      {
         FileIOService,
         JournalService,
         StatusService,
         HubService
      }

      public CountingEncoderBindingElement(MELRADEXBase clsMELRADEX, MessageEncodingBindingElement innerBindingElement, String EndpointAddress, String ServiceName, int MaxMessageSize)
      {
         // Overwrites the static shared instance, so a later construction replaces the object that
         // the members here read.
         MELRADEXBaseSource.cMELRADEX = clsMELRADEX;
         m_EndpointAddress = EndpointAddress;
         _ServiceName = ServiceName;
         LogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
         _MaxMessageSize = MaxMessageSize;
         m_InnerBindingElement = innerBindingElement;

         // Names are tested in this order and the first match wins: a name containing both
         // MELRADEXFileJrnl and MELRADEXHub becomes JournalService, and a name matching none
         // becomes FileIOService. A null ServiceName throws a NullReferenceException here.
         if (ServiceName.Contains("MELRADEXFileJrnl"))
         {
            ServiceType = ServiceTypes.JournalService;
         }
         else
         {
            if (ServiceName.Contains("MELRADEXStatus"))
            {
               ServiceType = ServiceTypes.StatusService;
            }
            else
            {
               if (ServiceName.Contains("MELRADEXHub"))
               {
                  ServiceType = ServiceTypes.HubService;
               }
               else
               {
                  ServiceType = ServiceTypes.FileIOService;
               }
            }
         }

         // The throttle is given the shared object, so this step must come after the static
         // assignment above.
         SPIThrottle.CreateThrottleClass(MELRADEXBaseSource.cMELRADEX);
         SPIThrottle.cSPIThrottle.InitForClient();

         if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CountingEncoderBindingElement created for Service={0}, EndpointAddress={1}, innerBindingElement={2}",
                                  ServiceName, EndpointAddress, innerBindingElement.GetType().ToString()));

      }

      public override MessageVersion MessageVersion
      {
         get
         {
            return m_InnerBindingElement.MessageVersion;
         }
         set
         {
            m_InnerBindingElement.MessageVersion = value;
         }
      }

      public override IChannelFactory<TChannel> BuildChannelFactory<TChannel>(BindingContext context)
      {
         // Registering itself in the binding parameters lets the transport element below find this
         // encoding element and use its encoder factory.
         context.BindingParameters.Add(this);
         return base.BuildChannelFactory<TChannel>(context);
      }

      public override IChannelListener<TChannel> BuildChannelListener<TChannel>(BindingContext context)
      {
         context.BindingParameters.Add(this);
         return base.BuildChannelListener<TChannel>(context);
      }

      public override MessageEncoderFactory CreateMessageEncoderFactory()
      {
         string OldTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
         MELRADEXBaseSource.cMELRADEX.LogTaskId = this.LogTaskId;
         // The inner element's factory is created first and wrapped, so the counting encoder has
         // an inner encoder to delegate the actual encoding to.
         var factory = new CountingEncoderFactory(this, m_InnerBindingElement.CreateMessageEncoderFactory());
         MELRADEXBaseSource.cMELRADEX.LogTaskId = OldTaskId;
         return factory;
      }

      public override BindingElement Clone()
      {
         BindingElement element = null;

         string OldTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId; ;
         MELRADEXBaseSource.cMELRADEX.LogTaskId = this.LogTaskId;
         // MemberwiseClone shares every field with the original; the inner element is cloned
         // separately so that setting MessageVersion on the copy does not change the original's
         // wrapped element.
         var newElement = (CountingEncoderBindingElement)this.MemberwiseClone();
         element = newElement;
         newElement.m_InnerBindingElement = (MessageEncodingBindingElement)this.m_InnerBindingElement.Clone();
         MELRADEXBaseSource.cMELRADEX.LogTaskId = OldTaskId;
         return element;
      }

      public override T GetProperty<T>(BindingContext context)
      {
         T rc;
         rc = default(T);
         // The wrapped element is asked first; when it gives null the request goes on down the
         // binding stack. For a value type T the boxed result is never null, so the wrapped
         // element's answer is always returned.
         if (Equals(m_InnerBindingElement.GetProperty<T>(context), null))
         {
            rc = context.GetInnerProperty<T>();
         }
         else
         {
            rc = m_InnerBindingElement.GetProperty<T>(context);
         }

         return rc;

      }

      public EndpointAddress Endpoint
      {
         get { return m_EndPoint; }
         set
         {
            // Setting the same address again changes nothing and logs nothing; a null address is
            // accepted and logged as Nothing.
            if (value != this.m_EndPoint)
            {
               m_EndPoint = value;
               if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
               {
                  String OldTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId; ;
                  MELRADEXBaseSource.cMELRADEX.LogTaskId = this.LogTaskId;
                  if (m_EndPoint == null)
                  {
                     MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EndPoint=Nothing for EndPointAddress={0}", EndpointAddress));

                  }
                  else
                  {
                     MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EndPoint URI={0} for EndPointAddress={1}",
                        m_EndPoint.Uri, EndpointAddress));
                  }
                  MELRADEXBaseSource.cMELRADEX.LogTaskId = OldTaskId;
               }
            }
         }
      }

   }

}
